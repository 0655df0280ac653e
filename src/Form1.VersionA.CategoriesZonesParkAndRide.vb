' Loads three CSV input tables into the form's shared arrays: link categories, zone nodes, and
' park-and-ride interchange nodes. Each loader builds its path from the shared folder fields and
' calls Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours. It then
' reads rows from contenu_du_fichier_txt_csv_en_tableau, treating row 1 as a header. A first pass
' counts the usable rows to size the target arrays, and a second pass fills them. The categories
' and zones loaders finish by building an index from file id to array row (row_de_la_id_category,
' row_zone_du_id_zone). All three share the scratch fields ligne_en_cours, cell_string and id, and
' the zones and park-and-ride loaders need nbre_de_scenarios, reseau_num and the sub-parent mode
' tables set beforehand.
Imports System.Math
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ' tableaux de travail du modele

#End Region


    ''' <summary>
    ''' Reads the link-category CSV into categorie_troncons, one entry per row whose column-1 id is
    ''' above 9, then indexes them by id. Columns used: 1 id, 2 flag, 3 speed in km/h, 5 and 6
    ''' hourly and daily capacity, col_hps priority label, 15 to 17 cost factors; column 4 is not
    ''' read here.
    ''' </summary>
    Public Sub Charge_le_fichier_categories_troncons()

        ' lecture en ligne de commande
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & column_folder_text(5) & "\" & file_name_categories_troncons

        ' test existence fichier
        '--------------------------------
        If Not System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            ' The name is held without extension, so extension_csv is appended both for the
            ' existence test and for the messages.
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- Links categories -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' lecture du fichier d entree : reseau de transports sous forme de tableau de lignes de texte d'entree
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(340, 340, nom_du_fichier_csv_sans_l_extension)

        ' First pass only counts categories to size the array; row 1 is the header, so data row i
        ' sits at table row i + 1, and only column 1 is read.
        nbre_categories = 0
        i = 0
        ' A Do...Loop While runs at least once. Since id is a shared field, a blank column-1 cell
        ' leaves its previous value, so blank rows neither count nor stop the scan; it ends after
        ' nbre_max_category rows or at the first filled id that is zero or negative.
        Do
            i = i + 1
            ligne_en_cours = i + 1
            cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
            If Cell_pas_vide(cell_string) Then
                id = CInt(cell_string)
                ' Ids 1 to 9 are passed over without stopping the scan. Example: column-1 ids 1,
                ' 5, 10, 20, 0 give nbre_categories = 2, and the scan stops at the 0.
                If id > 9 Then
                    nbre_categories = nbre_categories + 1
                End If
            End If
        Loop While i < nbre_max_category And id > 0

        row_max_category = nbre_categories
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of links categories : " & nbre_categories)

        ' ReDim without Preserve discards earlier contents; index 0 stays unused because every
        ' loop starts at 1.
        ReDim categorie_troncons(row_max_category)
        ' This index is sized by id_max_categories, not by the count, so every loaded id must be
        ' at most id_max_categories for the indexing loop at the end to stay in range.
        ReDim row_de_la_id_category(id_max_categories)

        ' Sets every field to its empty value, so a blank optional cell below leaves zero or
        ' False; the three cost factors are always set again during loading.
        For row_category = 1 To row_max_category
            categorie_troncons(row_category).id = 0
            categorie_troncons(row_category).autoroute_ou_denivele = False
            categorie_troncons(row_category).capacity_heure = 0
            categorie_troncons(row_category).capacity_jour = 0
            categorie_troncons(row_category).priority = 0
            categorie_troncons(row_category).vitesse_en_ms_a_vide = 0
            categorie_troncons(row_category).category_cost_factor_x100_VL = 0
            categorie_troncons(row_category).category_cost_factor_x100_PL = 0
            categorie_troncons(row_category).category_cost_factor_x100_TC = 0
            categorie_troncons(row_category).type_function_q_v = 0
        Next


        ' A zero in row_de_la_id_category marks an id with no loaded category.
        For i = 1 To id_max_categories
            row_de_la_id_category(i) = 0
        Next

        '   Chargement des categories de troncons utilises
        '---------------------------------------------------
        row_category = 0
        ' The second pass reads all nbre_max_category rows, without stopping at a zero id, and
        ' applies the same id > 9 filter; the number of rows it accepts has to match the
        ' first-pass count for categorie_troncons to hold them.
        For i = 1 To nbre_max_category
            ligne_en_cours = i + 1
            cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)

            If Cell_pas_vide(cell_string) Then
                id = CInt(cell_string)
                If id > 0 Then
                    If id > 9 Then
                        row_category = row_category + 1
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
                        categorie_troncons(row_category).id = CInt(cell_string)

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)
                        If Cell_pas_vide(cell_string) Then
                            ' Only the exact integer 1 in column 2 sets autoroute_ou_denivele; any
                            ' other number leaves it False.
                            If CInt(cell_string) = 1 Then
                                categorie_troncons(row_category).autoroute_ou_denivele = True
                            End If
                        End If
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 3)
                        If Cell_pas_vide(cell_string) Then
                            ' Column 3 is a speed in km/h; it is converted to metres per second
                            ' further down, after the capacities.
                            categorie_troncons(row_category).vitesse_en_ms_a_vide = CInt(cell_string)
                        End If

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 5)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).capacity_heure = CInt(cell_string)
                        End If
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 6)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).capacity_jour = CInt(cell_string)
                        End If

                        ' Multiplying by 1000/3600 turns km/h into m/s, e.g. 90 km/h gives 25 and
                        ' 36 km/h gives 10; a blank speed stays 0.
                        categorie_troncons(row_category).vitesse_en_ms_a_vide = categorie_troncons(row_category).vitesse_en_ms_a_vide * (1000 / 3600)

                        ' The label must be exactly "major" or "minor", case included; any other
                        ' text leaves priority at 0, so the three values are 2, 1 and 0.
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps)
                        If Cell_pas_vide(cell_string) Then
                            If cell_string = "major" Then
                                categorie_troncons(row_category).priority = 2
                            End If
                            If cell_string = "minor" Then
                                categorie_troncons(row_category).priority = 1
                            End If
                        End If

                        ' Each of the VL, PL and TC cost factors defaults to 100 when its cell is
                        ' blank; a filled cell is taken as written, e.g. 150.
                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15)) Then
                            categorie_troncons(row_category).category_cost_factor_x100_VL = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15))
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_VL = 100
                        End If

                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16)) Then
                            categorie_troncons(row_category).category_cost_factor_x100_PL = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16))
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_PL = 100
                        End If

                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 17)) Then
                            categorie_troncons(row_category).category_cost_factor_x100_TC = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 17))
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_TC = 100
                        End If
                    End If
                End If
            End If
        Next

        ' Builds the id-to-row index: with ids 10 and 20 in rows 1 and 2,
        ' row_de_la_id_category(20) = 2. If an id appears twice, the later row wins.
        For row_category = 1 To row_max_category
            row_de_la_id_category(categorie_troncons(row_category).id) = row_category
        Next

    End Sub


    ''' <summary>
    ''' Reads the zones CSV into zone(), one entry per row with a filled column 2 (the zone id),
    ''' taking its point from the WKT text in column 1. For each scenario it also records which
    ''' sub-parent modes are open at the zone. It sizes the per-scenario origin-destination arrays
    ''' by the zone count and finishes by building row_zone_du_id_zone from id to row.
    ''' </summary>
    Public Sub Charge_le_fichier_zones_noeuds()

        ' lecture en ligne de commande
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & column_folder_text(4) & "\" & file_name_zones_csv

        ' test existence fichier
        '--------------------------------
        If Not System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- ZONES -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        '   Read the zones csv file
        ' lecture du fichier d entree : reseau de transports sous forme de tableau de lignes de texte d'entree
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbre_max_de_noeuds, 340, nom_du_fichier_csv_sans_l_extension)

        '--------------------------------------------------------------
        '   Compte le nombre de zones max = row_max_zone dans le acc file
        '--------------------------------------------------------------
        row_max_zone = 0

        '
        ' test la presence de chaine EMPTY
        '
        For ligne_en_cours = 2 To nbre_max_de_noeuds
            ' The EMPTY check only warns; such a row is still loaded as a zone if its column 2 is
            ' filled.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)) Then
                If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1).Contains("EMPTY") Then
                    Proc_warning_non_critical_without_termination("La ligne " & ligne_en_cours & " du fichier contient un noeud zone EMPTY")
                End If
            End If
        Next


        ' decompte du nombre de lignes avec des points de zones ouvertes a la circulation
        For ligne_en_cours = 2 To nbre_max_de_noeuds
            ' The zone count is the number of rows from 2 to nbre_max_de_noeuds with a filled
            ' column 2, wherever they lie, so blank rows in between are allowed.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) Then
                row_max_zone = row_max_zone + 1
            End If
        Next

        '--------------------------------------------------------------
        '   Charge toutes les zones susceptibles d etre utilisees
        '--------------------------------------------------------------

        '   Dimensionnement du tableau des zones
        '--------------------------------------------------------------
        '   les zones sont repertoriees dans un tableau zone
        '   zone() : structure definie par le type Zones
        '   indice du tableau zone() = row_zone_du_id_zone(id) = row de la zone de id donne 
        '   (valeur 0 si la zone associee à id n est pas active ds la simulation)
        '   row = row du tableau zone()
        ReDim zone(row_max_zone)

        '   Chargement des ids des zones utilises
        '--------------------------------------------------------------
        ReDim zone_existe_row(row_max_zone)

        ' These two arrays map a zone row to its node id and node row; as loaded here, the node
        ' row is the zone row itself.
        ReDim noeud_id_de_la_zone_row_zone(row_max_zone)
        ReDim noeud_row_de_la_zone_row_zone(row_max_zone)

        ' These arrays are only sized here, by scenario, origin zone row and destination zone row,
        ' so memory grows with the square of the zone count: ReDim(3, 1000, 1000) holds 4 x 1001 x
        ' 1001, about 4 million cells per array.
        ReDim existence_chemin_od(nbre_de_scenarios, row_max_zone, row_max_zone)
        ReDim longueur_min_chemin_od_a_vide(nbre_de_scenarios, row_max_zone, row_max_zone)

        ' Open flags are kept per scenario, zone row and sub-parent mode; the VL/PL flag on the
        ' next line summarises them per scenario and zone.
        ReDim zone_ouverte_au_sub_parent(nbre_de_scenarios, row_max_zone, nbr_of_sub_parent_modes)
        ReDim zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(nbre_de_scenarios, row_max_zone)


        ' Every zone starts with id 0, position (0, 0) and not existing, and every scenario flag
        ' starts False; the reading loop below sets the values it finds.
        For row_i_zone = 1 To row_max_zone

            '   initialisation
            '-----------------
            zone_existe_row(row_i_zone) = False
            noeud_id_de_la_zone_row_zone(row_i_zone) = 0
            noeud_row_de_la_zone_row_zone(row_i_zone) = 0

            zone(row_i_zone).x_qgis = 0
            zone(row_i_zone).y_qgis = 0
            zone(row_i_zone).id_zone = 0

        Next

        For scenario_i = 1 To nbre_de_scenarios
            For row_i_zone = 1 To row_max_zone

                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = False

                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) = False
                Next

            Next
        Next

        '   Lecture des ids utilises de tous les noeuds
        '   id_max_zone achieve for all scenarios
        '--------------------------------------------------------------------
        id_max_zone = 0

        ' Zones are read from the filled column-2 rows in file order, the same rows the count
        ' above takes up to nbre_max_de_noeuds, so blank rows between zone rows are skipped.
        ligne_en_cours = 1
        For row_i_zone = 1 To row_max_zone

            ' Steps to the next row with a filled column 2. The count used the same test over the
            ' same rows, so the loop meets exactly row_max_zone such rows in file order.
            Do
                ligne_en_cours = ligne_en_cours + 1
            Loop Until Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2))

            ' Column 2 must be numeric: CInt raises an exception on text, and a decimal is rounded
            ' to an integer.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) Then           ' zone existante
                '   conversion de la chaine de caractere de la cellule chargee depuis le tableau au format point integer
                zone(row_i_zone).id_zone = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2))
                ' id_max_zone below is the largest id over all zones and sizes the id index at the
                ' end, whatever order the ids come in.
                noeud_id_de_la_zone_row_zone(row_i_zone) = zone(row_i_zone).id_zone
                noeud_row_de_la_zone_row_zone(row_i_zone) = row_i_zone

                '   id_max_zone trace l'id max utilisee sur tous les scenarios
                '----------------------------------------------------------------------------------------------
                If zone(row_i_zone).id_zone > id_max_zone Then
                    id_max_zone = zone(row_i_zone).id_zone
                End If
                zone_existe_row(row_i_zone) = True

                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)) Then        ' cell not empty
                    ' Column 1 holds the point as WKT text.
                    coordonnees_du_point_en_cours_as_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)

                    ' Cleaning and decimal removal come first so that the remaining text can be
                    ' split at spaces into x and y.
                    coordonnees_du_point_en_cours_as_string = Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(coordonnees_du_point_en_cours_as_string)


                    '   conversion de la chaine de caractere de la cellule chargee depuis le tableau au format point integer
                    coordonnees_du_point_en_cours_as_string = Supprime_les_decimales_de_la_coordonnee_en_chaine(coordonnees_du_point_en_cours_as_string)

                    ' x is the integer before the first space; for "652345 6862123" that gives x =
                    ' 652345 and leaves "6862123".
                    zone(row_i_zone).x_qgis = CInt(coordonnees_du_point_en_cours_as_string.Substring(0, coordonnees_du_point_en_cours_as_string.IndexOf(" ", 0)))
                    coordonnees_du_point_en_cours_as_string = coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.IndexOf(" ", 0) + 1)
                    ' A remainder longer than 12 characters is split again and y is the token
                    ' after its last space; otherwise the whole remainder is y, as with the 7
                    ' characters of "6862123".
                    If coordonnees_du_point_en_cours_as_string.Length > 12 Then
                        zone(row_i_zone).y_qgis = CInt(coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.LastIndexOf(" ") + 1))
                    Else
                        zone(row_i_zone).y_qgis = CInt(coordonnees_du_point_en_cours_as_string)
                    End If
                Else
                    ' Without column-1 text the zone keeps x_qgis and y_qgis at 0 and only a
                    ' non-critical warning is logged.
                    Proc_warning_non_critical_without_termination("Zone sans coordonnees WKT" & coordonnees_du_point_en_cours_as_string.Length & " - line " & ligne_en_cours)
                End If


                ' The scenario's column is num_colonne_du_premier_reseau_dans_fichier_zone - 1 +
                ' reseau_num(scenario_i): if the first network column is 8 and reseau_num is 3,
                ' column 10 is read.
                For scenario_i = 1 To nbre_de_scenarios
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) = False
                    Next

                    If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))) Then
                        mystring = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))

                        ' Each character is one mode digit: "13" opens modes 1 and 3. Digits
                        ' outside 1 to nbr_of_sub_parent_modes open nothing, and any non-digit
                        ' character, a space or comma included, makes CInt raise an exception.
                        For oulipoupo = 0 To mystring.Length - 1
                            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                                If CInt(mystring.Chars(oulipoupo).ToString) = type_sub_parent_i Then
                                    zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) = True
                                End If
                            Next
                        Next
                    End If
                    '   Update zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL
                    '                    (scenario_i, row_i_zone)
                    '   Cette fonction a pour objectif d identifier les noeuds zones non ouvert a la 
                    '   circulation des veh VL et PL en vue d optimiser les listes d open et closed nodes
                    '   d eviter la creation d actions de mouvement ( particules ) pour ces zones non ouverts
                    '------------------------------------------------------------------------------------------

                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        ' The zone is open to VL/PL traffic in the scenario as soon as one of its
                        ' open modes allows VL or PL in type_sub_parent_link_autorization_veh;
                        ' nothing here sets the flag back to False.
                        If zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) Then
                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = True
                            End If
                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = True
                            End If
                        End If
                    Next
                Next

            End If
        Next

        ' le tableau row_zone_du_id_zone est dimensionné sur la base de l'id de zone le plus élevé de l'ensemble des scénarios : id_max_zone
        ' row_zone_du_id_zone( id_zone ) : pointe sur la ligne du tableau de zone
        '--------------------------------------------------------------------------------------------------------------------
        ReDim row_zone_du_id_zone(id_max_zone)
        ' Ids between 1 and id_max_zone that no row uses stay at 0, meaning no zone.
        For id = 1 To id_max_zone
            row_zone_du_id_zone(id) = 0
        Next
        For row_i_zone = 1 To row_max_zone
            ' If two rows share an id, the later row wins and the earlier one cannot be reached
            ' through the index.
            row_zone_du_id_zone(zone(row_i_zone).id_zone) = row_i_zone
        Next

        ' Twice the zone count, e.g. 150 zones give 300.
        nombre_de_troncons_connecteurs = 2 * row_max_zone

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of zones : " & row_max_zone)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - id_max_zone : " & id_max_zone)
        ' This shows the row limit nbre_max_de_noeuds used to read the table, not a count of
        ' zones.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (Number of zones autorized : " & nbre_max_de_noeuds)

    End Sub



    ''' <summary>
    ''' Reads the park-and-ride CSV into pole_d_echange, one entry per row whose column 2 is a
    ''' strictly positive integer id, taking its point from column 1. For each scenario it fills
    ''' point_de_correspondance_a_utiliser_dans_scenario. It reads from the same folder as the zones
    ''' file and uses the same num_colonne_du_premier_reseau_dans_fichier_zone offset for scenario
    ''' columns.
    ''' </summary>
    Public Sub Charge_le_fichier_noeuds_de_correspondance()

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & column_folder_text(4) & "\" & file_name_noeuds_de_correspondance_csv

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- PARK & RIDE --------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' lecture du fichier d entree : reseau de transports sous forme de tableau de lignes de texte d'entree
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbre_max_de_noeuds, 340, nom_du_fichier_csv_sans_l_extension)

        '--------------------------------------------------------------------------------------------------------
        '   Compte le nombre de lignes dans le acc file
        '--------------------------------------------------------------------------------------------------------
        row_max_pole_correspondance = 0

        '----------------------------------------------------------
        '   test la presence de chaine EMPTY
        '----------------------------------------------------------
        For ligne_en_cours = 2 To nbre_max_de_noeuds
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)) Then
                If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1).Contains("EMPTY") Then
                    Proc_warning_non_critical_without_termination("La ligne " & ligne_en_cours & " du fichier contient un noeud pole d echange EMPTY")
                End If
            End If
        Next

        '----------------------------------------------------------
        '   decompte du nombre de lignes avec des pole
        '----------------------------------------------------------
        For ligne_en_cours = 2 To nbre_max_de_noeuds
            ' Unlike the zone count, a filled column 2 counts only if
            ' Cell_est_integer_strictement_positif accepts it, so rows with 0, negative or text
            ' ids are left out.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) Then
                If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) Then
                    row_max_pole_correspondance = row_max_pole_correspondance + 1
                End If
            End If
        Next

        '--------------------------------------------------------------
        '   Charge tous les Park & Ride susceptibles
        '   d etre utilisees pendant les analyses
        '--------------------------------------------------------------

        '   Dimensionnement du tableau des pole_d_echange
        '--------------------------------------------------------------
        ReDim pole_d_echange(row_max_pole_correspondance)
        ' Indexed by pole row first and then scenario, the reverse of the order used by the zone
        ' flag arrays.
        ReDim point_de_correspondance_a_utiliser_dans_scenario(row_max_pole_correspondance, nbre_de_scenarios)

        '   Chargement des pole_d_echange utilisables pendant au moins un scenario
        '-------------------------------------------------------------------------
        For row_i_pole_correspondance = 1 To row_max_pole_correspondance

            '   initialisation
            '-----------------
            pole_d_echange(row_i_pole_correspondance).id_pole_d_echange = 0
            pole_d_echange(row_i_pole_correspondance).x_qgis = 0
            pole_d_echange(row_i_pole_correspondance).y_qgis = 0
            For scenario_i = 1 To nbre_de_scenarios
                point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i) = False
            Next

        Next

        '   Lecture des ids utilises de tous les Points de correspondance
        '----------------------------------------------------------------
        id_max_pole_d_echange = 0
        ' Only the rows taken by the count are read: a filled column 2 holding a strictly
        ' positive integer id, in file order.
        ligne_en_cours = 1
        ' The Do loop applies the same two tests as the count, so the rows read here are exactly
        ' the counted rows, in file order.
        For row_i_pole_correspondance = 1 To row_max_pole_correspondance

            Do
                ligne_en_cours = ligne_en_cours + 1
            Loop Until Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) AndAlso Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2))

            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) Then          ' cellule remplie sur la colonne de Id of Pole d echange
                pole_d_echange(row_i_pole_correspondance).id_pole_d_echange = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2))

                If pole_d_echange(row_i_pole_correspondance).id_pole_d_echange > id_max_pole_d_echange Then
                    id_max_pole_d_echange = pole_d_echange(row_i_pole_correspondance).id_pole_d_echange
                End If

                ' Without column-1 text no warning is given and the pole keeps its coordinates at
                ' 0.
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)) Then
                    coordonnees_du_point_en_cours_as_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)

                    coordonnees_du_point_en_cours_as_string = Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(coordonnees_du_point_en_cours_as_string)


                    '   conversion de la chaine de caractere de la cellule chargee depuis le tableau au format point integer
                    coordonnees_du_point_en_cours_as_string = Supprime_les_decimales_de_la_coordonnee_en_chaine(coordonnees_du_point_en_cours_as_string)

                    ' Same parsing as for zones: x before the first space, then y as the rest, or
                    ' its last token when the rest exceeds 12 characters.
                    pole_d_echange(row_i_pole_correspondance).x_qgis = CInt(coordonnees_du_point_en_cours_as_string.Substring(0, coordonnees_du_point_en_cours_as_string.IndexOf(" ", 0)))
                    coordonnees_du_point_en_cours_as_string = coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.IndexOf(" ", 0) + 1)
                    If coordonnees_du_point_en_cours_as_string.Length > 12 Then
                        pole_d_echange(row_i_pole_correspondance).y_qgis = CInt(coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.LastIndexOf(" ") + 1))
                    Else
                        pole_d_echange(row_i_pole_correspondance).y_qgis = CInt(coordonnees_du_point_en_cours_as_string)
                    End If
                End If

                ' A blank scenario cell leaves the point unused. A strictly positive integer is
                ' accepted, but only 1 marks the point as used, so 2 leaves it unused; 0, negative
                ' or text values go to the critical warning with the cell text and line.
                For scenario_i = 1 To nbre_de_scenarios
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))
                    If Cell_pas_vide(cell_string) Then
                        If Cell_est_integer_strictement_positif(cell_string) Then
                            If CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))) = 1 Then
                                point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i) = True
                            End If
                        Else
                            Proc_warning_critical_and_termination("Zone with invalid data : " & cell_string & " - line " & ligne_en_cours)
                        End If
                    End If
                Next

            End If


        Next

        ' id_max_pole_d_echange is only logged here; this method builds no id-to-row index for the
        ' poles.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of P&R : " & row_max_pole_correspondance)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - id_max_Park_&_Ride : " & id_max_pole_d_echange)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

    End Sub

End Class
