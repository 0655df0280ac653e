Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the links layer (one Feature per line, as the zone and P+R loaders require) and builds
    ''' the network: network links in rows 1 to row_max_des_links_hors_connecteurs in file order,
    ''' then two connectors per zone. Zone nodes take node rows 1 to row_max_zone, and the first and
    ''' last vertices of the links, cut to the metre, become the other nodes. The zones, the P+R
    ''' points and the categories must be loaded first.
    ''' </summary>
    Public Sub Charge_le_fichier_troncons_geojson()
        ' "Length" has no nom_col_ constant, so its column is kept here.
        Dim num_col_longueur As Integer
        ' Row of the reader table for each network link row, and vertex count of each table row.
        Dim ligne_source_du_row_link(), nbre_de_sommets_de_la_ligne() As Integer
        Dim nbre_de_features_sans_coordonnees As Integer = 0, nbre_de_features_sans_id As Integer = 0
        Dim features_sans_coordonnees_as_string As String = "", features_sans_id_as_string As String = ""
        ' Network node row of each metre-cut "x y" already met.
        Dim row_du_noeud_de_la_coord As New Dictionary(Of String, Integer)
        Dim cle_coord_as_string As String, x_str As String = "", y_str As String = ""
        Dim x_dble, y_dble, x_precedent_dble, y_precedent_dble, longueur_polyligne_dble, valeur_dble As Double
        Dim row_du_noeud_trouve, extremite_i, x_noeud_int, y_noeud_int, id_categorie_int, row_category_connecteur, sens_du_connecteur, col_du_reseau, row_noeud_du_pole As Integer

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- (NETWORK) LINKS --------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, adresse_complete_reseau_geojson)

        ' The reader only logs a missing file, so the stop is made here, as version A did.
        If Not File.Exists(adresse_complete_reseau_geojson) Then
            Proc_warning_critical_and_termination("There is no file " & adresse_complete_reseau_geojson)
        End If

        ' The 5 extra rows are the 5 header lines of the file, which the reader counts as lines
        ' read. So at most nbre_max_troncons features are seen.
        ligne_crs_du_file_geojson = ""
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_geojson_en_cours_avec_decimal_delimiter_dot(nbre_max_troncons + 5, nombre_de_colonnes_max_des_fichiers_reseaux_links_geojson, adresse_complete_reseau_geojson)

        If nombre_de_lignes_data_du_fichier_geojson = 0 Then
            Proc_warning_critical_and_termination("File ""Links"" without any feature : " & adresse_complete_reseau_geojson)
        End If
        ' colonne_coordinates is searched in row 1 only, so the first feature must have a geometry.
        If array_du_fichier_txt_data_input(1, colonne_coordinates) <> "coordinates" Then
            Proc_warning_critical_and_termination("File ""Links"" : the first feature has no coordinates - Delete it in QGIS before")
        End If

        ligne_4_links_geojson_crs = ligne_crs_du_file_geojson

        ' Zones and P+R are read before the links, so their own comparison with the links CRS
        ' never fires; it is made here. A mismatch only warns.
        If ligne_4_links_geojson_crs <> "" And ligne_4_zones_geojson_crs <> "" AndAlso ligne_4_links_geojson_crs <> ligne_4_zones_geojson_crs Then
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If
        If ligne_4_links_geojson_crs <> "" And ligne_4_correspondance_geojson_crs <> "" AndAlso ligne_4_links_geojson_crs <> ligne_4_correspondance_geojson_crs Then
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If

        '*********************************************************************
        '   Colonnes des fields (lues sur la ligne 1)
        ' A column number of 0 means the field was not found.
        num_col_id_link = 0 : num_col_category = 0 : num_col_longueur = 0 : num_col_arbo = 0
        num_col_cost_factor_x100_VL = 0 : num_col_cost_factor_x100_PL = 0 : num_col_cost_factor_x100_BUS = 0
        num_col_hpm_count = 0 : num_col_hpm_est = 0 : num_col_hps_count = 0 : num_col_hps_est = 0 : num_col_jo_count = 0 : num_col_jo_est = 0
        ReDim num_col_des_reseaux_ds_le_fichier_links_geojson(nombre_max_de_reseaux_const)

        ' Names sit in the odd columns and their values in the next column, hence the + 1. Only odd
        ' columns are compared, so a text value equal to a field name cannot be taken for it.
        For colonne = 1 To colonne_coordinates - 1 Step 2
            cell_string = array_du_fichier_txt_data_input(1, colonne)
            If cell_string = nom_col_id_link Then num_col_id_link = colonne + 1
            If cell_string = nom_col_category Then num_col_category = colonne + 1
            If cell_string = "Length" Then num_col_longueur = colonne + 1
            If cell_string = nom_col_cost_factor_x100_VL Then num_col_cost_factor_x100_VL = colonne + 1
            If cell_string = nom_col_cost_factor_x100_PL Then num_col_cost_factor_x100_PL = colonne + 1
            If cell_string = nom_col_cost_factor_x100_BUS Then num_col_cost_factor_x100_BUS = colonne + 1
            If cell_string = nom_col_arbo Then num_col_arbo = colonne + 1
            If cell_string = nom_col_hpm_count Then num_col_hpm_count = colonne + 1
            If cell_string = nom_col_hpm_est Then num_col_hpm_est = colonne + 1
            If cell_string = nom_col_hps_count Then num_col_hps_count = colonne + 1
            If cell_string = nom_col_hps_est Then num_col_hps_est = colonne + 1
            If cell_string = nom_col_jo_count Then num_col_jo_count = colonne + 1
            If cell_string = nom_col_jo_est Then num_col_jo_est = colonne + 1
            For scenario_i = 1 To nbre_de_scenarios
                If nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) = cell_string Then
                    num_col_des_reseaux_ds_le_fichier_links_geojson(reseau_num(scenario_i)) = colonne + 1
                End If
            Next
        Next

        ' Without an id or a category no link can be built, so the run stops here.
        If num_col_id_link = 0 Then
            Proc_warning_critical_and_termination("File ""Links"" without """ & nom_col_id_link & """ field")
        End If
        If num_col_category = 0 Then
            Proc_warning_critical_and_termination("File ""Links"" without """ & nom_col_category & """ field")
        End If

        ' A missing network field only warns: the links stay closed in that scenario.
        For scenario_i = 1 To nbre_de_scenarios
            If num_col_des_reseaux_ds_le_fichier_links_geojson(reseau_num(scenario_i)) = 0 Then
                Proc_warning_non_critical_without_termination("File ""Links"" without """ & nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) & """ field")
            End If
        Next

        '*********************************************************************
        '   Links retenus : au moins 2 sommets et un id entier > 0
        ReDim ligne_source_du_row_link(nombre_de_lignes_data_du_fichier_geojson)
        ReDim nbre_de_sommets_de_la_ligne(nombre_de_lignes_data_du_fichier_geojson)
        row_max_des_links_hors_connecteurs = 0
        id_max_des_links_du_fichier_reseau_ss_connecteurs_csv = 0
        nombre_d_arbo = 0
        nbre_de_sommets_max = 0
        row_link_avec_max_sommets = 0

        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson
            ' Vertex k has X in column colonne_coordinates + 2k - 1 and Y in the next one. Vertices
            ' cut off by the column limit of the table are lost.
            sommet_i = 0
            Do While colonne_coordinates + 2 * sommet_i + 2 <= nombre_de_colonnes_max_des_fichiers_reseaux_links_geojson _
                AndAlso Cell_pas_vide(array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 2 * sommet_i + 1)) _
                AndAlso Cell_pas_vide(array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 2 * sommet_i + 2))
                sommet_i = sommet_i + 1
            Loop
            nbre_de_sommets_de_la_ligne(ligne_en_cours) = sommet_i

            If sommet_i < 2 Then
                nbre_de_features_sans_coordonnees = nbre_de_features_sans_coordonnees + 1
                If nbre_de_features_sans_coordonnees <= 10 Then features_sans_coordonnees_as_string &= " " & ligne_en_cours
            ElseIf Not Cell_est_integer_strictement_positif(array_du_fichier_txt_data_input(ligne_en_cours, num_col_id_link)) Then
                nbre_de_features_sans_id = nbre_de_features_sans_id + 1
                If nbre_de_features_sans_id <= 10 Then features_sans_id_as_string &= " " & ligne_en_cours
            Else
                row_max_des_links_hors_connecteurs = row_max_des_links_hors_connecteurs + 1
                ligne_source_du_row_link(row_max_des_links_hors_connecteurs) = ligne_en_cours
                pipo_int_1 = CInt(array_du_fichier_txt_data_input(ligne_en_cours, num_col_id_link))
                If pipo_int_1 > id_max_des_links_du_fichier_reseau_ss_connecteurs_csv Then
                    id_max_des_links_du_fichier_reseau_ss_connecteurs_csv = pipo_int_1
                End If
                ' Booleans arrive as "1" from the reader, so "1" and true both count.
                If num_col_arbo > 0 AndAlso array_du_fichier_txt_data_input(ligne_en_cours, num_col_arbo) = "1" Then
                    nombre_d_arbo = nombre_d_arbo + 1
                End If
                If sommet_i > nbre_de_sommets_max Then
                    nbre_de_sommets_max = sommet_i
                    row_link_avec_max_sommets = row_max_des_links_hors_connecteurs
                End If
            End If
        Next

        ' One warning per kind of problem; the first feature numbers (1 = first feature of the
        ' file) go to the log.
        If nbre_de_features_sans_coordonnees > 0 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Links without coordinates (ignored) : " & nbre_de_features_sans_coordonnees & " - features n°" & features_sans_coordonnees_as_string)
            Proc_warning_non_critical_without_termination("There are " & nbre_de_features_sans_coordonnees & " ""ghost"" links without coordinates (or with less than 2 vertices) - These links will be ignored (probably features/elements that have been deleted in QGIS but whose line still exists) - Delete these lines in the geojson file")
        End If
        If nbre_de_features_sans_id > 0 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Links without valid """ & nom_col_id_link & """ (ignored) : " & nbre_de_features_sans_id & " - features n°" & features_sans_id_as_string)
            Proc_warning_non_critical_without_termination("There are " & nbre_de_features_sans_id & " links without a positive integer """ & nom_col_id_link & """ - These links will be ignored - Correct them in QGIS before")
        End If
        If row_max_des_links_hors_connecteurs = 0 Then
            Proc_warning_critical_and_termination("File ""Links"" without any valid link : " & adresse_complete_reseau_geojson)
        End If

        ' Each zone adds two connectors after the network links.
        row_max_link_dont_connecteurs = row_max_des_links_hors_connecteurs + nombre_de_troncons_connecteurs

        ' Connector ids follow the largest network id, which is raised to at least the link count.
        ' For example 120 links whose largest id is 95 give a first connector id of 121.
        If id_max_des_links_du_fichier_reseau_ss_connecteurs_csv < row_max_des_links_hors_connecteurs Then
            id_max_des_links_du_fichier_reseau_ss_connecteurs_csv = row_max_des_links_hors_connecteurs
        End If

        ' Mode 0 makes no arbo, and mode 2 takes every link, connectors included.
        If creer_les_fichiers_arbo_0_1_2 = 0 Then
            nombre_d_arbo = 0
        End If
        If creer_les_fichiers_arbo_0_1_2 = 2 Then
            nombre_d_arbo = row_max_link_dont_connecteurs
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of links in the network (without connectors) : " & row_max_des_links_hors_connecteurs)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of links and connectors : " & row_max_link_dont_connecteurs & " (autorized : " & nbre_max_troncons & ")")

        '*********************************************************************
        '   Dimensionnement des tableaux des links
        ReDim link_1_fixe(row_max_link_dont_connecteurs)
        ReDim link_2_suite(nbre_de_scenarios, row_max_link_dont_connecteurs)
        ReDim link_ouvert_au_sub_parent(nbre_de_scenarios, row_max_link_dont_connecteurs, row_max_of_sub_parent_modes)
        ReDim noeud_row_depart_du_row_link(row_max_link_dont_connecteurs)
        ReDim noeud_row_arrivee_du_row_link(row_max_link_dont_connecteurs)
        ' These grow with the product of their bounds. In mode 2, nombre_d_arbo equals the link
        ' count, so the size grows with the square of the link count.
        ReDim debits_mode_veh_output_link(row_max_of_sub_parent_modes, nbre_de_scenarios, nombre_d_arbo, row_max_link_dont_connecteurs)
        ReDim debits_tv_link(nbre_de_scenarios, nombre_d_arbo, row_max_link_dont_connecteurs)
        ReDim debits_uvp_link(nbre_de_scenarios, nombre_d_arbo, row_max_link_dont_connecteurs)
        ReDim debits_iteration_tv_link(Nbre_d_iterations_max, nombre_d_arbo, row_max_link_dont_connecteurs)
        ReDim debits_iteration_uvp_link(Nbre_d_iterations_max, nombre_d_arbo, row_max_link_dont_connecteurs)
        ReDim troncon_a_utilise(row_max_link_dont_connecteurs)
        ReDim Tps_parcours_en_charge_des_troncons_en_s(row_max_link_dont_connecteurs)
        ReDim cout_generalise_troncon_ds_trafic(row_max_link_dont_connecteurs)
        ReDim cout_generalise_troncon_TC_site_propre(row_max_link_dont_connecteurs)
        ReDim est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_max_link_dont_connecteurs, row_max_of_sub_parent_modes)
        ReDim row_link_de_l_arbo(nombre_d_arbo)

        ' ReDim clears numbers and Booleans, so every link starts closed to every mode; only the
        ' strings and the free-flow time need a value.
        For row_link_i = 1 To row_max_link_dont_connecteurs
            link_1_fixe(row_link_i).link_wkt_troncon_str_sans_data = ""
            link_1_fixe(row_link_i).string_coord_geojson = ""
            link_1_fixe(row_link_i).tps_s_parcours_a_vide = cout_gen_trajet_max
        Next

        ' Provisional node table: zones in rows 1 to row_max_zone, then at most two new nodes per
        ' network link.
        ReDim provisoire_row_noeud_x_qgis(row_max_zone + 2 * row_max_des_links_hors_connecteurs)
        ReDim provisoire_row_noeud_y_qgis(row_max_zone + 2 * row_max_des_links_hors_connecteurs)
        ReDim provisoire_id_noeud_du_noeud_row(row_max_zone + 2 * row_max_des_links_hors_connecteurs)
        For row_i_zone = 1 To row_max_zone
            provisoire_row_noeud_x_qgis(row_i_zone) = zone(row_i_zone).x_qgis
            provisoire_row_noeud_y_qgis(row_i_zone) = zone(row_i_zone).y_qgis
            provisoire_id_noeud_du_noeud_row(row_i_zone) = zone(row_i_zone).id_zone
        Next
        row_i_en_cours_noeud = row_max_zone

        '*********************************************************************
        '   Links du réseau, dans l'ordre du fichier
        For row_link_i = 1 To row_max_des_links_hors_connecteurs
            ligne_en_cours = ligne_source_du_row_link(row_link_i)
            link_1_fixe(row_link_i).row_du_link = row_link_i
            link_1_fixe(row_link_i).id_link = CInt(array_du_fichier_txt_data_input(ligne_en_cours, num_col_id_link))
            link_1_fixe(row_link_i).est_connecteur_virtuel = False
            link_1_fixe(row_link_i).vertices_count = nbre_de_sommets_de_la_ligne(ligne_en_cours)

            ' The raw coordinate strings (with "." decimals) go into the WKT and the geojson
            ' string; the polyline length is summed from their values.
            coordonnees_du_troncon_en_cours_as_string = ""
            my_string_coordonnees_line_geojson = ""
            longueur_polyligne_dble = 0
            For sommet_i = 1 To link_1_fixe(row_link_i).vertices_count
                x_str = array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 2 * sommet_i - 1)
                y_str = array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 2 * sommet_i)
                x_dble = Recupere_un_double_decimal_a_partir_d_une_cell_string(x_str)
                y_dble = Recupere_un_double_decimal_a_partir_d_une_cell_string(y_str)
                If sommet_i = 1 Then
                    coordonnees_du_troncon_en_cours_as_string = x_str & " " & y_str
                    my_string_coordonnees_line_geojson = "[ " & x_str & ", " & y_str & " ]"
                    coord_du_link_X1 = Tronque_au_metre_une_coordonnee_string(x_str)
                    coord_du_link_Y1 = Tronque_au_metre_une_coordonnee_string(y_str)
                Else
                    coordonnees_du_troncon_en_cours_as_string &= ", " & x_str & " " & y_str
                    my_string_coordonnees_line_geojson &= ", [ " & x_str & ", " & y_str & " ]"
                    longueur_polyligne_dble = longueur_polyligne_dble + Sqrt((x_dble - x_precedent_dble) ^ 2 + (y_dble - y_precedent_dble) ^ 2)
                End If
                x_precedent_dble = x_dble
                y_precedent_dble = y_dble
            Next
            ' The last vertex read is the end of the link; intermediate vertices never become
            ' nodes.
            coord_du_link_X2 = Tronque_au_metre_une_coordonnee_string(x_str)
            coord_du_link_Y2 = Tronque_au_metre_une_coordonnee_string(y_str)
            link_1_fixe(row_link_i).debut_X = coord_du_link_X1
            link_1_fixe(row_link_i).debut_Y = coord_du_link_Y1
            link_1_fixe(row_link_i).fin_X = coord_du_link_X2
            link_1_fixe(row_link_i).fin_Y = coord_du_link_Y2
            ' Writers wrap this string in the "coordinates" of a MultiLineString. The WKT is
            ' quoted so that a "," CSV separator does not split it.
            link_1_fixe(row_link_i).string_coord_geojson = "[ " & my_string_coordonnees_line_geojson & " ]"
            link_1_fixe(row_link_i).link_wkt_troncon_str_sans_data = car_guillemet & "MULTILINESTRING ((" & coordonnees_du_troncon_en_cours_as_string & "))" & car_guillemet

            ' The "Length" field is used when it is above 0, otherwise the polyline length.
            link_1_fixe(row_link_i).longueur_en_m = 0
            If num_col_longueur > 0 Then
                cell_string = array_du_fichier_txt_data_input(ligne_en_cours, num_col_longueur)
                If Cell_pas_vide(cell_string) Then
                    valeur_dble = Recupere_un_double_decimal_a_partir_d_une_cell_string(cell_string)
                    If valeur_dble > 0 Then link_1_fixe(row_link_i).longueur_en_m = CInt(Round(valeur_dble))
                End If
            End If
            If link_1_fixe(row_link_i).longueur_en_m <= 0 Then
                link_1_fixe(row_link_i).longueur_en_m = CInt(Round(longueur_polyligne_dble))
            End If

            ' The category must be a positive integer id, at most id_max_categories, defined in
            ' the parameters. Anything else stops the run, as in version A.
            cell_string = array_du_fichier_txt_data_input(ligne_en_cours, num_col_category)
            If Not Cell_est_integer_strictement_positif(cell_string) Then
                Proc_warning_critical_and_termination("Link " & link_1_fixe(row_link_i).id_link & " - Link category not positive : " & cell_string)
            End If
            id_categorie_int = CInt(cell_string)
            If id_categorie_int > id_max_categories Then
                Proc_warning_critical_and_termination("Link " & link_1_fixe(row_link_i).id_link & " - Link category too high : " & cell_string)
            End If
            If row_de_la_id_category(id_categorie_int) = 0 Then
                Proc_warning_critical_and_termination("Link " & link_1_fixe(row_link_i).id_link & " - Id Link category not valid : " & cell_string)
            End If
            link_1_fixe(row_link_i).row_category = row_de_la_id_category(id_categorie_int)

            ' A filled PEN field overrides the category's cost factor for that link and mode.
            link_1_fixe(row_link_i).cost_factor_x100_troncon_VL = categorie_troncons(link_1_fixe(row_link_i).row_category).category_cost_factor_x100_VL
            link_1_fixe(row_link_i).cost_factor_x100_troncon_PL = categorie_troncons(link_1_fixe(row_link_i).row_category).category_cost_factor_x100_PL
            link_1_fixe(row_link_i).cost_factor_x100_troncon_TC = categorie_troncons(link_1_fixe(row_link_i).row_category).category_cost_factor_x100_TC
            If num_col_cost_factor_x100_VL > 0 AndAlso Cell_pas_vide(array_du_fichier_txt_data_input(ligne_en_cours, num_col_cost_factor_x100_VL)) Then
                link_1_fixe(row_link_i).cost_factor_x100_troncon_VL = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_cost_factor_x100_VL)
            End If
            If num_col_cost_factor_x100_PL > 0 AndAlso Cell_pas_vide(array_du_fichier_txt_data_input(ligne_en_cours, num_col_cost_factor_x100_PL)) Then
                link_1_fixe(row_link_i).cost_factor_x100_troncon_PL = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_cost_factor_x100_PL)
            End If
            If num_col_cost_factor_x100_BUS > 0 AndAlso Cell_pas_vide(array_du_fichier_txt_data_input(ligne_en_cours, num_col_cost_factor_x100_BUS)) Then
                link_1_fixe(row_link_i).cost_factor_x100_troncon_TC = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_cost_factor_x100_BUS)
            End If

            ' ARBO : every link in mode 2, otherwise the links whose With_arbo is 1.
            If creer_les_fichiers_arbo_0_1_2 = 2 Then
                link_1_fixe(row_link_i).est_arbo = 1
            ElseIf num_col_arbo > 0 AndAlso array_du_fichier_txt_data_input(ligne_en_cours, num_col_arbo) = "1" Then
                link_1_fixe(row_link_i).est_arbo = 1
            End If

            ' Counts go to scenario 1 only and are copied to the other scenarios further down.
            link_2_suite(1, row_link_i).comptages_hpm_reel = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_hpm_count)
            link_2_suite(1, row_link_i).comptages_hpm_est = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_hpm_est)
            link_2_suite(1, row_link_i).comptages_hps_reel = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_hps_count)
            link_2_suite(1, row_link_i).comptages_hps_est = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_hps_est)
            link_2_suite(1, row_link_i).comptages_jo_reel = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_jo_count)
            link_2_suite(1, row_link_i).comptages_jo_est = Entier_arrondi_d_une_cell_du_fichier_links(ligne_en_cours, num_col_jo_est)

            ' The count of the period is used when it is above 0, otherwise its estimate. Period 4
            ' (AADT) has no count, so no link of it becomes a calibration point.
            With link_2_suite(1, row_link_i)
                If choix_periode_jour_as_byte = 1 Then .comptages_a_utiliser = If(.comptages_hpm_reel > 0, .comptages_hpm_reel, .comptages_hpm_est)
                If choix_periode_jour_as_byte = 2 Then .comptages_a_utiliser = If(.comptages_hps_reel > 0, .comptages_hps_reel, .comptages_hps_est)
                If choix_periode_jour_as_byte = 3 Then .comptages_a_utiliser = If(.comptages_jo_reel > 0, .comptages_jo_reel, .comptages_jo_est)
            End With

            ' Noeuds : ends with equal metre-cut coordinates share a node. Only network nodes are
            ' searched, so an end lying on a zone point still gets its own network node. New
            ' nodes take the ids id_max_zone + 1, + 2, ...
            For extremite_i = 1 To 2
                x_noeud_int = If(extremite_i = 1, coord_du_link_X1, coord_du_link_X2)
                y_noeud_int = If(extremite_i = 1, coord_du_link_Y1, coord_du_link_Y2)
                cle_coord_as_string = x_noeud_int & " " & y_noeud_int
                If Not row_du_noeud_de_la_coord.TryGetValue(cle_coord_as_string, row_du_noeud_trouve) Then
                    row_i_en_cours_noeud = row_i_en_cours_noeud + 1
                    provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = x_noeud_int
                    provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = y_noeud_int
                    provisoire_id_noeud_du_noeud_row(row_i_en_cours_noeud) = id_max_zone + row_i_en_cours_noeud - row_max_zone
                    row_du_noeud_de_la_coord.Add(cle_coord_as_string, row_i_en_cours_noeud)
                    row_du_noeud_trouve = row_i_en_cours_noeud
                End If
                If extremite_i = 1 Then
                    noeud_row_depart_du_row_link(row_link_i) = row_du_noeud_trouve
                Else
                    noeud_row_arrivee_du_row_link(row_link_i) = row_du_noeud_trouve
                End If
            Next
        Next

        ' Counts must be present in every scenario. This runs before the access loops below,
        ' which set the per-scenario fields.
        For scenario_i = 2 To nbre_de_scenarios
            For row_link_i = 1 To row_max_des_links_hors_connecteurs
                link_2_suite(scenario_i, row_link_i) = link_2_suite(1, row_link_i)
            Next
        Next

        '*********************************************************************
        '   Noeuds : zones (rows 1 à row_max_zone) puis extrémités des links
        row_max_noeud = row_i_en_cours_noeud
        ReDim Nodes(row_max_noeud)
        ' Row 0 keeps its defaults (noeud_existe False): unused ids point to it.
        For row_i_noeud = 1 To row_max_noeud
            Nodes(row_i_noeud).noeud_existe = True
            Nodes(row_i_noeud).id_noeud = provisoire_id_noeud_du_noeud_row(row_i_noeud)
            Nodes(row_i_noeud).x_qgis = provisoire_row_noeud_x_qgis(row_i_noeud)
            Nodes(row_i_noeud).y_qgis = provisoire_row_noeud_y_qgis(row_i_noeud)
            Nodes(row_i_noeud).wkt_noeud = "POINT (" & Nodes(row_i_noeud).x_qgis & " " & Nodes(row_i_noeud).y_qgis & ")"
            Nodes(row_i_noeud).type_intersection = ""
            If row_i_noeud <= row_max_zone Then
                Nodes(row_i_noeud).est_une_zone = True
                Nodes(row_i_noeud).row_zone = row_i_noeud
                Nodes(row_i_noeud).id_zone = zone(row_i_noeud).id_zone
            End If
        Next

        ReDim potentiel_du_row_noeud_depuis_O(row_max_noeud, row_max_of_sub_parent_modes)
        ReDim noeud_a_deja_ete_atteint(row_max_noeud)
        ReDim noeud_deja_atteint(row_max_noeud)
        ReDim noeud_row_xx_atteint(row_max_noeud)
        ReDim cout_tps_pour_isochrone_atteinte_du_row_noeud(row_max_noeud)
        ReDim charge_row_noeud(row_max_noeud, nbre_de_scenarios)
        ReDim noeud_est_correspondance_VP_TC_ou_TC_VP(row_max_noeud, nbre_de_scenarios)

        '*********************************************************************
        '   Connecteurs : pour chaque zone, zone -> noeud le plus proche, puis le retour
        ' Every connector has category 10, so it must be defined, as it had to be in version A.
        If nombre_de_troncons_connecteurs > 0 Then
            If 10 > id_max_categories OrElse row_de_la_id_category(10) = 0 Then
                Proc_warning_critical_and_termination("Link category 10 (connectors) is not defined in the parameters")
            End If
            row_category_connecteur = row_de_la_id_category(10)
        End If

        id_qgis_max_des_links_avec_les_connecteurs = id_max_des_links_du_fichier_reseau_ss_connecteurs_csv
        row_troncon_en_cours = row_max_des_links_hors_connecteurs
        For row_i_zone = 1 To row_max_zone
            ' The nearest node is searched among network nodes only; the node may be closed to
            ' some modes, as in version A.
            noeud_du_reseau_le_plus_proche_de_la_zone = Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)
            For sens_du_connecteur = 1 To 2
                row_troncon_en_cours = row_troncon_en_cours + 1
                id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_avec_les_connecteurs + 1
                link_1_fixe(row_troncon_en_cours).row_du_link = row_troncon_en_cours
                link_1_fixe(row_troncon_en_cours).id_link = id_qgis_max_des_links_avec_les_connecteurs
                link_1_fixe(row_troncon_en_cours).est_connecteur_virtuel = True
                link_1_fixe(row_troncon_en_cours).id_zone_connectee = zone(row_i_zone).id_zone
                link_1_fixe(row_troncon_en_cours).row_zone_connectee = row_i_zone
                link_1_fixe(row_troncon_en_cours).longueur_en_m = 100
                link_1_fixe(row_troncon_en_cours).row_category = row_category_connecteur
                link_1_fixe(row_troncon_en_cours).cost_factor_x100_troncon_VL = 100
                link_1_fixe(row_troncon_en_cours).cost_factor_x100_troncon_PL = 100
                link_1_fixe(row_troncon_en_cours).cost_factor_x100_troncon_TC = 100
                link_1_fixe(row_troncon_en_cours).vertices_count = 2
                If creer_les_fichiers_arbo_0_1_2 = 2 Then
                    link_1_fixe(row_troncon_en_cours).est_arbo = 1
                End If

                ' The first connector leaves the zone and the second arrives at it. Associe_troncon_
                ' connecteur_aux_zones relies on this order.
                If sens_du_connecteur = 1 Then
                    noeud_row_depart_du_row_link(row_troncon_en_cours) = row_i_zone
                    noeud_row_arrivee_du_row_link(row_troncon_en_cours) = noeud_du_reseau_le_plus_proche_de_la_zone
                Else
                    noeud_row_depart_du_row_link(row_troncon_en_cours) = noeud_du_reseau_le_plus_proche_de_la_zone
                    noeud_row_arrivee_du_row_link(row_troncon_en_cours) = row_i_zone
                End If
                link_1_fixe(row_troncon_en_cours).debut_X = Nodes(noeud_row_depart_du_row_link(row_troncon_en_cours)).x_qgis
                link_1_fixe(row_troncon_en_cours).debut_Y = Nodes(noeud_row_depart_du_row_link(row_troncon_en_cours)).y_qgis
                link_1_fixe(row_troncon_en_cours).fin_X = Nodes(noeud_row_arrivee_du_row_link(row_troncon_en_cours)).x_qgis
                link_1_fixe(row_troncon_en_cours).fin_Y = Nodes(noeud_row_arrivee_du_row_link(row_troncon_en_cours)).y_qgis
                link_1_fixe(row_troncon_en_cours).string_coord_geojson = "[ [ " & link_1_fixe(row_troncon_en_cours).debut_X & ", " & link_1_fixe(row_troncon_en_cours).debut_Y &
                    " ], [ " & link_1_fixe(row_troncon_en_cours).fin_X & ", " & link_1_fixe(row_troncon_en_cours).fin_Y & " ] ]"
                link_1_fixe(row_troncon_en_cours).link_wkt_troncon_str_sans_data = car_guillemet & "MULTILINESTRING ((" & link_1_fixe(row_troncon_en_cours).debut_X & " " & link_1_fixe(row_troncon_en_cours).debut_Y &
                    ", " & link_1_fixe(row_troncon_en_cours).fin_X & " " & link_1_fixe(row_troncon_en_cours).fin_Y & "))" & car_guillemet

                ' A connector is open to a mode, or to vehicles, exactly when its zone is.
                For scenario_i = 1 To nbre_de_scenarios
                    For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                        link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) = zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i)
                    Next
                    link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone)
                Next
            Next
        Next

        '*********************************************************************
        '   Valeurs de la catégorie et temps de parcours à vide (links et connecteurs)
        For row_link_i = 1 To row_max_link_dont_connecteurs
            ' Periods 1 and 2 use the hourly capacity, periods 3 and 4 the daily one.
            If choix_periode_jour_as_byte < 3 Then
                link_1_fixe(row_link_i).capacity = categorie_troncons(link_1_fixe(row_link_i).row_category).capacity_heure
            Else
                link_1_fixe(row_link_i).capacity = categorie_troncons(link_1_fixe(row_link_i).row_category).capacity_jour
            End If
            link_1_fixe(row_link_i).vitesse_en_ms_a_vide = categorie_troncons(link_1_fixe(row_link_i).row_category).vitesse_en_ms_a_vide
            link_1_fixe(row_link_i).id_curve = categorie_troncons(link_1_fixe(row_link_i).row_category).id_curve
            ' Length over speed, floored at tps_en_s_de_parcours_min_d_un_troncon_a_vide, so 500 m
            ' at 25 m/s gives 20 s. A speed of 0 keeps cout_gen_trajet_max.
            If link_1_fixe(row_link_i).vitesse_en_ms_a_vide > 0 Then
                link_1_fixe(row_link_i).tps_s_parcours_a_vide = link_1_fixe(row_link_i).longueur_en_m / link_1_fixe(row_link_i).vitesse_en_ms_a_vide
                If link_1_fixe(row_link_i).tps_s_parcours_a_vide < tps_en_s_de_parcours_min_d_un_troncon_a_vide Then
                    link_1_fixe(row_link_i).tps_s_parcours_a_vide = tps_en_s_de_parcours_min_d_un_troncon_a_vide
                End If
            Else
                link_1_fixe(row_link_i).tps_s_parcours_a_vide = cout_gen_trajet_max
            End If
        Next

        '*********************************************************************
        '   Par scénario : priorité et modes autorisés des links du réseau
        For scenario_i = 1 To nbre_de_scenarios
            ' Priority comes from the category alone and is the same in every scenario.
            For row_link_i = 1 To row_max_link_dont_connecteurs
                link_2_suite(scenario_i, row_link_i).priority = categorie_troncons(link_1_fixe(row_link_i).row_category).priority
            Next

            ' Without the scenario's network field (already warned), its links stay closed.
            col_du_reseau = num_col_des_reseaux_ds_le_fichier_links_geojson(reseau_num(scenario_i))
            If col_du_reseau > 0 Then
                For row_link_i = 1 To row_max_des_links_hors_connecteurs
                    ligne_en_cours = ligne_source_du_row_link(row_link_i)
                    cell_string = array_du_fichier_txt_data_input(ligne_en_cours, col_du_reseau)
                    If Cell_pas_vide(cell_string) Then
                        ' Each digit opens one mode, so "13" opens modes 1 and 3. "0" (or a digit 0)
                        ' opens nothing, and a cell that is not made of digits stops the run.
                        If cell_string <> "0" AndAlso Not Cell_est_integer_strictement_positif(cell_string) Then
                            Proc_warning_critical_and_termination("Link " & link_1_fixe(row_link_i).id_link & " - field """ & nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) & """ : " & cell_string & " - Required a positive integer value")
                        End If
                        mystring = cell_string
                        For oulipoupo = 0 To mystring.Length - 1
                            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                                If CInt(mystring(oulipoupo).ToString()) = type_sub_parent_i Then
                                    link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) = True
                                End If
                            Next
                        Next
                    End If
                    ' Open to vehicle traffic when one of its open modes has a VL or PL parent.
                    For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                        If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then
                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                                link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True
                            End If
                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                                link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True
                            End If
                        End If
                    Next
                Next
            End If
        Next

        '*********************************************************************
        '   P+R : le noeud réseau le plus proche de chaque point
        If avec_pole_d_echange Then
            For row_i_pole_correspondance = 1 To row_max_pole_correspondance
                row_noeud_du_pole = Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance(row_i_pole_correspondance)
                ' When two points share a node, the later point's value wins, as in version A.
                For scenario_i = 1 To nbre_de_scenarios
                    noeud_est_correspondance_VP_TC_ou_TC_VP(row_noeud_du_pole, scenario_i) = point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i)
                Next
            Next
        End If

        '*********************************************************************
        '   Tableaux indexés par id de noeud
        num_id_noeud_max = 0
        For row_i_noeud = 1 To row_max_noeud
            If num_id_noeud_max < Nodes(row_i_noeud).id_noeud Then
                num_id_noeud_max = Nodes(row_i_noeud).id_noeud
            End If
        Next

        ' An id with no node keeps row 0. nombre_de_branches_du_carrefour stays 0: nothing in this
        ' version fills it.
        ReDim row_noeud_du_id_noeud(num_id_noeud_max)
        ReDim nombre_de_branches_du_carrefour(num_id_noeud_max, nbre_de_scenarios)
        ReDim noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(num_id_noeud_max)
        For row_i_noeud = 1 To row_max_noeud
            row_noeud_du_id_noeud(Nodes(row_i_noeud).id_noeud) = row_i_noeud
        Next

        '*********************************************************************
        '   Liste des arbos et des links de calage
        ' Arbo links in row order from index 1; index 0 stays 0.
        row_arbo_i = 0
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If link_1_fixe(row_link_i).est_arbo = 1 Then
                    row_arbo_i = row_arbo_i + 1
                    row_link_de_l_arbo(row_arbo_i) = row_link_i
                End If
            Next
        End If

        ' Two passes: the first counts the links with a count to use, the second fills the list in
        ' row order. Without calibration the list holds only index 0.
        nombre_total_de_links_de_calage = 0
        If avec_recalage Then
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If link_2_suite(1, row_link_i).comptages_a_utiliser > 0 Then
                    nombre_total_de_links_de_calage = nombre_total_de_links_de_calage + 1
                End If
            Next
            ReDim row_link_du_point_de_calage(nombre_total_de_links_de_calage)
            row_point_de_calage = 0
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If link_2_suite(1, row_link_i).comptages_a_utiliser > 0 Then
                    row_point_de_calage = row_point_de_calage + 1
                    row_link_du_point_de_calage(row_point_de_calage) = row_link_i
                End If
            Next
        Else
            ReDim row_link_du_point_de_calage(0)
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " ------------- NODES ------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of nodes in the network (Links ends - Without zones) : " & (row_max_noeud - row_max_zone))
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - Id node max : " & num_id_noeud_max)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Max count of vertices of a link : " & nbre_de_sommets_max)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - link " & link_1_fixe(row_link_avec_max_sommets).id_link)

        ' Releases the provisional node table and the raw file table.
        ReDim provisoire_row_noeud_x_qgis(0)
        ReDim provisoire_row_noeud_y_qgis(0)
        ReDim provisoire_id_noeud_du_noeud_row(0)
        ReDim array_du_fichier_txt_data_input(0, 0)
    End Sub

    ''' <summary>
    ''' Returns the cell of the links table rounded to an integer, or 0 when the column was not
    ''' found (0) or the cell is empty. Real fields such as "850.0" are accepted.
    ''' </summary>
    Private Function Entier_arrondi_d_une_cell_du_fichier_links(ByVal ligne_locale As Integer, ByVal colonne_locale As Integer) As Integer
        Entier_arrondi_d_une_cell_du_fichier_links = 0
        If colonne_locale > 0 Then
            If Cell_pas_vide(array_du_fichier_txt_data_input(ligne_locale, colonne_locale)) Then
                Entier_arrondi_d_une_cell_du_fichier_links = CInt(Round(Recupere_un_double_decimal_a_partir_d_une_cell_string(array_du_fichier_txt_data_input(ligne_locale, colonne_locale))))
            End If
        End If
    End Function

End Class
