' Loads the network links from the CSV file, checks them, adds two virtual connector links per
' zone, builds the node list from link end coordinates, and fills the link, node and per-scenario
' arrays held in Form1 fields. Charge_le_fichier_troncons works in passes over the shared table
' contenu_du_fichier_txt_csv_en_tableau: it validates and counts, sizes arrays from the counts,
' writes connector rows into the table, imports every row into link_1_fixe and link_2_suite, then
' derives nodes, connector geometry and calibration points. It reads zone and category arrays that
' are filled elsewhere (zone, row_max_zone, categorie_troncons, row_de_la_id_category,
' zone_ouverte_au_sub_parent), so those must be set before the call. Zone rows become the first
' node rows, so node row r up to row_max_zone is zone r. Loop counters are shared fields too, so
' the passes must keep their order.
Imports System.Math
Imports System.IO
Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' A failed critical check calls Proc_warning_critical_and_termination. A non-critical one only
    ''' logs, and the row keeps its defaults: a link with id_qgis_link 0, row_du_link 0 and
    ''' row_category 0 can therefore remain after loading.
    ''' </summary>
    Sub Charge_le_fichier_troncons()
        '******************************************************
        '            Lit les links du fichier reseau
        '******************************************************

        '*********************************************************************
        '   Vérifie la présence du fichier reseau,
        '   Vérifie le contenu

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & repertoire_donnees_reseau_csv & file_name_reseau_csv

        ' The existence check adds extension_csv to the name, but the reading call below gets the
        ' name without the extension.
        If File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) = False Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "----------- (NETWORK) LINKS --------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' Link data is read from table row 2 on; row 1 is never treated as a link. The table is
        ' kept after this call, because connector rows are written into it later and read back by
        ' the import pass.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbre_max_troncons + 5, 340, nom_du_fichier_csv_sans_l_extension)

        ' A column-1 cell that contains the text EMPTY anywhere stops the run, not only a cell
        ' equal to it. Blank cells are skipped first.
        For ligne_en_cours = 2 To nbre_max_troncons + 5 - 1
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)) Then
                If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1).Contains("EMPTY") Then
                    Proc_warning_critical_and_termination("La ligne " & ligne_en_cours & " du fichier contient un troncon EMPTY")
                End If
            End If
        Next

        '*****************************************************************************
        '   Determine : 	- le nombre de links du fichier reseau hors connecteur
        '					- le "id_row_qgis_link" le plus elevé parmi tous les links réseau
        '									(idem CSV du réseau, sans compter les connecteurs)
        row_max_des_links_hors_connecteurs = 0
        ' Both the count and the highest ID cover network links only. Connectors are added after
        ' them with IDs above this maximum.
        id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv = 0
        nombre_d_arbo = 0

        i = 0
        ' The loop ends when i reaches nbre_max_troncons, when the count reaches
        ' nbre_max_troncons, or when pipo_int_1 is not positive. pipo_int_1 keeps its last value
        ' on rows where it is not assigned.
        Do
            i = i + 1
            ligne_en_cours = i + 1
            ' The category in column 6 decides whether a row is a link at all. A row with an empty
            ' category is skipped without any other check, even if it has no WKT.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 6)) Then 'link non vide
                ' A link row without WKT geometry stops the run, because the node pass later
                ' parses column 1 for the end coordinates.
                If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1) = "" Then
                    Proc_warning_critical_and_termination("The line " & ligne_en_cours & " of the file " &
                            nom_du_fichier_csv_sans_l_extension & " ne contient pas de coordonnees WKT")
                Else
                    ' recuperation id_row_qgis_link
                    If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2) = "" Then
                        ' A missing or invalid ID only logs a warning. The row is not counted, but
                        ' its arbo cell below is still checked.
                        Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " ne contient pas d ID de link")
                    Else
                        If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) = False Then
                            Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " contient un ID of the link is not an integer")
                        Else
                            If CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) < 0 Then
                                Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " contient un ID de link negatif")
                            Else
                                ' Only a parsed ID above 0 is counted, and pipo_int_1 also feeds
                                ' the loop's stop condition.
                                pipo_int_1 = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2))
                                If pipo_int_1 > 0 Then
                                    ' For example, rows with IDs 4, 9 and 7 give a count of 3 and
                                    ' a maximum of 9. The count is later used as the number of
                                    ' leading table rows, from row 2 on, that hold network links.
                                    row_max_des_links_hors_connecteurs = row_max_des_links_hors_connecteurs + 1
                                    If pipo_int_1 > id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv Then
                                        id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv = pipo_int_1
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The arbo column must be empty or exactly 1. Any other number or any text
                    ' stops the run, and each 1 adds one to nombre_d_arbo.
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo)
                    If Cell_pas_vide(cell_string) Then
                        If Cell_est_integer_strictement_positif(cell_string) = False Then
                            Proc_warning_critical_and_termination("The line " & ligne_en_cours & " column arbo of the network file " & nom_du_fichier_csv_sans_l_extension & " is not numeric")
                        Else
                            If CInt(cell_string) = 1 Then
                                nombre_d_arbo = nombre_d_arbo + 1
                            Else
                                Proc_warning_critical_and_termination("The value in the line " & ligne_en_cours & " column arbo of network file " & nom_du_fichier_csv_sans_l_extension & " is not 1 or nothing")
                            End If
                        End If
                    End If
                End If
            End If
        Loop While i < nbre_max_troncons And row_max_des_links_hors_connecteurs < nbre_max_troncons And pipo_int_1 > 0

        ' The network links fill rows 1 to row_max_des_links_hors_connecteurs of every link array.
        ' The connectors follow them up to row_max_link.
        row_max_link = row_max_des_links_hors_connecteurs + nombre_de_troncons_connecteurs

        ' On verifie que l'id_row_qgis_link des links réseau est plus grand que celui du nombre de links hors connecteurs (si le réseau a été construit de zéro on peut avoir des ID réseaux plus petit que le nombre de links)
        If id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv < row_max_des_links_hors_connecteurs Then
            ' For example, rows with IDs 1, 1 and 2 give a maximum of 2 and a count of 3, so the
            ' maximum is raised to 3. Connector IDs, which start at maximum + 1, then begin above
            ' the count of network links.
            id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv = row_max_des_links_hors_connecteurs
        End If


        ' l'arbo à vol d'oiseau n'est pas traité, ni le time time : on remet le nombre d'arbo à 0
        If creer_les_fichiers_arbo_0_1_2 = 0 Then
            ' Mode 0 keeps no arbo entries, so the arbo dimension of the flow arrays below has
            ' only index 0.
            nombre_d_arbo = 0
        End If


        ' Toute l'arbo est utilisée
        If creer_les_fichiers_arbo_0_1_2 = 2 Then
            ' Mode 2 treats every link as arbo, so the arbo dimension gets one slot per link row.
            ' Mode 1 keeps the count of cells equal to 1.
            nombre_d_arbo = row_max_link
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
                        "Number of links in the network (without connectors) : " & row_max_des_links_hors_connecteurs)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
                        "Number of links and connectors : " & row_max_link &
                        " (autorized : " & nbre_max_troncons & ")")

        ' ReDim gives indexes 0 to n, and the code uses 1 to n. These sizes depend on
        ' nombre_d_arbo, so the mode adjustments above must come first.
        ReDim link_1_fixe(row_max_link)
        ReDim link_2_suite(nbre_de_scenarios, row_max_link)
        ReDim link_ouvert_au_sub_parent(nbre_de_scenarios, row_max_link, nbr_of_sub_parent_modes)
        ' Flows are kept per sub-parent mode, scenario, arbo entry and link row. nombre_d_arbo
        ' directly sets how much memory these arrays take.
        ReDim debits_mode_veh_output_link(nbr_of_sub_parent_modes, nbre_de_scenarios, nombre_d_arbo, row_max_link)
        ReDim debits_tv_link(nbre_de_scenarios, nombre_d_arbo, row_max_link)
        ReDim debits_uvp_link(nbre_de_scenarios, nombre_d_arbo, row_max_link)
        ' The iteration arrays use Nbre_d_iterations_max_each_step in place of the scenario
        ' dimension.
        ReDim debits_step1_iteration_mode_veh_output_link(Nbre_d_iterations_max_each_step, nbr_of_sub_parent_modes, nombre_d_arbo, row_max_link)
        ReDim debits_step1_iteration_tv_link(Nbre_d_iterations_max_each_step, nombre_d_arbo, row_max_link)
        ReDim debits_step1_iteration_uvp_link(Nbre_d_iterations_max_each_step, nombre_d_arbo, row_max_link)
        ReDim troncon_a_utilise(row_max_link)
        ReDim Tps_parcours_en_charge_des_troncons_en_s(row_max_link)
        ReDim cout_generalise_troncon_ds_trafic(row_max_link)
        ReDim cout_generalise_troncon_TC_site_propre(row_max_link)
        ReDim cout_generalise_troncon_marche_a_pied(row_max_link)
        ReDim row_link_de_l_arbo(nombre_d_arbo)

        For row_link_i = 1 To row_max_link
            ' Every link starts with zero values. Rows that the import pass skips keep these
            ' values.
            link_1_fixe(row_link_i).capacity = 0
            link_1_fixe(row_link_i).row_category = 0
            link_1_fixe(row_link_i).cost_factor_x100_troncon_VL = 0
            link_1_fixe(row_link_i).cost_factor_x100_troncon_PL = 0
            link_1_fixe(row_link_i).cost_factor_x100_troncon_TC = 0
            link_1_fixe(row_link_i).link_wkt_troncon_str = ""
            link_1_fixe(row_link_i).row_du_link = 0
            link_1_fixe(row_link_i).id_qgis_link = 0
            link_1_fixe(row_link_i).est_connecteur_virtuel = False
            link_1_fixe(row_link_i).id_zone_connectee = 0
            link_1_fixe(row_link_i).row_zone_connectee = 0
            link_1_fixe(row_link_i).longueur_reelle_en_m = 0
            link_1_fixe(row_link_i).longueur_a_vol_d_oiseau_en_m = 0
            link_1_fixe(row_link_i).est_autoroute_ou_denivele = False
            link_1_fixe(row_link_i).est_arbo = 0
            link_1_fixe(row_link_i).largeur_dm = 0
            ' The free-flow time starts at cout_gen_trajet_max, so a link whose category speed is
            ' 0, or that is never imported, keeps the largest cost.
            link_1_fixe(row_link_i).tps_s_parcours_a_vide = cout_gen_trajet_max
            link_1_fixe(row_link_i).vitesse_en_ms_a_vide = 0
            link_1_fixe(row_link_i).nombre_de_links_sens_unique_partant = 0
            link_1_fixe(row_link_i).angle_absolu_sens_trigo_en_deg = 0
        Next

        ' Enleve tout par defaut
        For scenario_i = 1 To nbre_de_scenarios
            ' Every link starts closed to every sub-parent mode in every scenario. Connectors are
            ' opened later from their zone's access.
            For row_link_i = 1 To row_max_link
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) = False
                Next
            Next
        Next

        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                ' Per-scenario defaults: closed to VL/PL traffic, priority 0 and no counts. The
                ' import fills scenario 1 only, and the values are then spread to the other
                ' scenarios.
                link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = False
                link_2_suite(scenario_i, row_link_i).priority = 0
                link_2_suite(scenario_i, row_link_i).comptages_a_utiliser = 0
                link_2_suite(scenario_i, row_link_i).comptages_hpm = 0
                link_2_suite(scenario_i, row_link_i).comptages_jo = 0
                link_2_suite(scenario_i, row_link_i).comptages_hps = 0
            Next
        Next

        '************************************************************************************
        ' calcul du "id_row_qgis_link" le plus elevé parmi tous les links réseau avec connecteurs

        id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv

        ' For example, with 3 sub-parent modes the string is "123". It is written into every
        ' connector row as its permission for each scenario network.
        chaine_sub_modes_autorises = ""
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            chaine_sub_modes_autorises = chaine_sub_modes_autorises & CStr(type_sub_parent_i)
        Next

        ' The table row of link row r is r + 1. Starting from the last network link's row, each
        ' zone takes the next two rows. For example, with 10 network links (rows 2 to 11), zone 1
        ' uses rows 12 and 13 and zone 2 uses rows 14 and 15.
        ligne_en_cours = row_max_des_links_hors_connecteurs + 1   ' on se place à la fin des links
        For row_i_zone = 1 To row_max_zone
            '    Inscrit le connecteur pour aller de la zone au link le plus proche deja existant
            ligne_en_cours = ligne_en_cours + 1
            ' Connector IDs go on one by one from the network maximum, two per zone. The connector
            ' pass further down rebuilds the same sequence, so the IDs match what the import
            ' stores.
            id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_avec_les_connecteurs + 1
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1) = "" ' Pas de coord. du link en wkt
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2) = CStr(id_qgis_max_des_links_avec_les_connecteurs)
            ' Connectors get fixed values: length 100, category ID 10, and 100 for each of the
            ' three cost factors. The import pass reads them like any other row, so category 10
            ' must exist in the category table, or the run stops.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 5) = "100" ' longueur reelle
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 6) = "10" ' category
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 7) = "100" ' cost_factor_x100_troncon_VL
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 8) = "100" ' cost_factor_x100_troncon_PL
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 9) = "100" ' cost_factor_x100_troncon_TC
            ' An empty arbo cell leaves connectors out of the arbo list in mode 1. In mode 2, the
            ' import still marks them as arbo.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo) = "" ' L'arbo n'est pas definit   ATTENTION A TOUS LES LINKS PRIS D UN COUP EN TEMPS ARBO !!!!!!!!!!!!
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hpm) = "" ' Sens double sur le connecteur, donc comptage nul
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps) = "" ' Sens double sur le connecteur, donc comptage nul
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15) = "" ' par defaut pas de comptage et donc pas de calage possible
            For scenario_i = 1 To nbre_de_scenarios
                ' The permission column for a scenario is
                ' num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario).
                ' For example, a first network column of 20 and reseau_num 3 give column 22.
                contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i)) = chaine_sub_modes_autorises ' Permission de rouler
            Next
            ' The second row of the pair is the connector in the other direction. Its values are
            ' the same except for the ID.
            ligne_en_cours = ligne_en_cours + 1  ' on passe à la ligne suivante
            id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_avec_les_connecteurs + 1
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1) = "" ' Pas de coord. du link en wkt
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2) = CStr(id_qgis_max_des_links_avec_les_connecteurs)
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 5) = "100" ' longueur reelle
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 6) = "10" ' category
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 7) = "100" ' cost_factor_x100_troncon_VL
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 8) = "100" ' cost_factor_x100_troncon_PL
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 9) = "100" ' cost_factor_x100_troncon_TC
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo) = "" ' L'arbo n'est pas definit
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hpm) = "" ' pas de comptage associé au tronçon
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps) = "" ' pas de comptage associé au tronçon
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15) = "" ' jour ouvre
            For scenario_i = 1 To nbre_de_scenarios
                contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i)) = chaine_sub_modes_autorises
            Next
        Next

        numero_de_row_ordre_du_link = 0


        ' Importe la totalite des links, dans l'ordre du fichier
        ligne_en_cours = 1
        ' This pass imports network links and connectors alike, in table order, so row_du_link
        ' equals the row index for every imported link.
        For numero_de_row_ordre_du_link = 1 To row_max_link
            ligne_en_cours = numero_de_row_ordre_du_link + 1
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) Then
                ' Only rows with a strictly positive integer ID are imported. Other rows keep the
                ' defaults, including row_du_link 0, which later steps use to tell them apart.
                If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) AndAlso CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)) > 0 Then   ' on ne garde que les positifs
                    link_1_fixe(numero_de_row_ordre_du_link).row_du_link = numero_de_row_ordre_du_link
                    link_1_fixe(numero_de_row_ordre_du_link).id_qgis_link = Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, 2)
                    link_1_fixe(numero_de_row_ordre_du_link).link_wkt_troncon_str = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 5)
                    ' A length cell that is invalid or zero falls back to the corrected
                    ' straight-line length. That length is still 0 at this point, so the result is
                    ' 0 until the fix-up pass after the nodes are built.
                    If Cell_est_valide_et_non_nul(cell_string) Then ' On lit la longueur
                        link_1_fixe(numero_de_row_ordre_du_link).longueur_reelle_en_m = CInt(cell_string)
                    Else
                        link_1_fixe(numero_de_row_ordre_du_link).longueur_reelle_en_m = coeff_correcteur_longueur_link_a_vol_d_oiseau * link_1_fixe(numero_de_row_ordre_du_link).longueur_a_vol_d_oiseau_en_m
                        Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " is not a valid data")
                    End If
                    ' The category ID must be above 0, below id_max_categories, and mapped by
                    ' row_de_la_id_category. Each failure stops the run with its own message.
                    If Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, 6) > 0 Then
                        If Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, 6) < id_max_categories Then
                            If row_de_la_id_category(Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, 6)) > 0 Then
                                link_1_fixe(numero_de_row_ordre_du_link).row_category = row_de_la_id_category(Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, 6))
                                link_1_fixe(numero_de_row_ordre_du_link).est_autoroute_ou_denivele = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).autoroute_ou_denivele
                                ' Period codes 1 and 2 use the hourly capacity, and any code of 3
                                ' or more uses the daily capacity.
                                If choix_periode_jour_as_byte < 3 Then
                                    link_1_fixe(numero_de_row_ordre_du_link).capacity = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).capacity_heure
                                Else
                                    link_1_fixe(numero_de_row_ordre_du_link).capacity = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).capacity_jour
                                End If
                                link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).vitesse_en_ms_a_vide

                                ' Free-flow time is length / speed, raised to the minimum. For
                                ' example, 500 m at 12.5 m/s gives 40 s, and 50 m at 12.5 m/s
                                ' gives 4 s, which is then raised to
                                ' tps_en_s_de_parcours_min_d_un_troncon_a_vide if that is larger.
                                If link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide > 0 Then
                                    pipo_double_1 = link_1_fixe(numero_de_row_ordre_du_link).longueur_reelle_en_m
                                    pipo_double_1 = pipo_double_1 / link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide
                                    link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide = pipo_double_1
                                    If link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide < tps_en_s_de_parcours_min_d_un_troncon_a_vide Then
                                        link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide = tps_en_s_de_parcours_min_d_un_troncon_a_vide
                                    End If
                                Else
                                    link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide = cout_gen_trajet_max
                                End If
                                link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_VL = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).category_cost_factor_x100_VL
                                link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_PL = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).category_cost_factor_x100_PL
                                link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_TC = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).category_cost_factor_x100_TC
                                ' Columns 7, 8 and 9 override the category's VL, PL and TC cost
                                ' factors link by link. An empty cell keeps the category value.
                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 7)) Then
                                    link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_VL = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 7)) ' Correction du cout des troncons pris un à un par mode VL
                                End If
                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 8)) Then
                                    link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_PL = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 8)) ' Correction du cout des troncons pris un à un par mode PL
                                End If
                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 9)) Then
                                    link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_TC = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 9)) ' Correction du cout des troncons pris un à un par mode TC
                                End If
                            Else
                                Proc_warning_critical_and_termination("numero_de_row_ordre_du_link : " & numero_de_row_ordre_du_link & " - Id Link category not valid")
                            End If
                        Else
                            Proc_warning_critical_and_termination("numero_de_row_ordre_du_link : " & numero_de_row_ordre_du_link & " - Link category Valeur trop elevee")
                        End If
                    Else
                        Proc_warning_critical_and_termination("numero_de_row_ordre_du_link : " & numero_de_row_ordre_du_link & "Link category not positive")
                    End If
                    ' In mode 2, every imported row is marked as arbo, connectors included.
                    ' Otherwise the cell must be empty or 1, as in the counting pass.
                    If creer_les_fichiers_arbo_0_1_2 = 2 Then
                        link_1_fixe(numero_de_row_ordre_du_link).est_arbo = 1
                    Else
                        ' ARBO
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo)
                        If Cell_pas_vide(cell_string) Then
                            If Cell_est_integer_strictement_positif(cell_string) = False Then
                                Proc_warning_critical_and_termination("The line " & ligne_en_cours & " column arbo of network file " & nom_du_fichier_csv_sans_l_extension & " is not 1 or nothing")
                            Else
                                If CInt(cell_string) = 1 Then
                                    link_1_fixe(numero_de_row_ordre_du_link).est_arbo = 1
                                Else
                                    Proc_warning_critical_and_termination("The value in the line " & ligne_en_cours & " column arbo of network file " & nom_du_fichier_csv_sans_l_extension & " is not 1 or nothing")
                                End If
                            End If
                        End If
                    End If
                    ' HPM
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hpm)
                    If Cell_pas_vide(cell_string) Then
                        ' Counts are stored in scenario 1 only. They are copied to every other
                        ' scenario right after this loop.
                        link_2_suite(1, numero_de_row_ordre_du_link).comptages_hpm = CInt(cell_string)
                    End If
                    ' HPS
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps)
                    If Cell_pas_vide(cell_string) Then
                        link_2_suite(1, numero_de_row_ordre_du_link).comptages_hps = CInt(cell_string)
                    End If
                    ' JO
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15)
                    If Cell_pas_vide(cell_string) Then
                        link_2_suite(1, numero_de_row_ordre_du_link).comptages_jo = CInt(cell_string)
                    End If
                    ' The count used depends on the period. Code 1 takes the HPM count, or column
                    ' 12 when that count is not positive. Code 2 takes HPS, or column 14. Code 3
                    ' takes JO, or column 16. Any other code leaves comptages_a_utiliser at 0, so
                    ' the link is never a calibration point.
                    If choix_periode_jour_as_byte = 1 Then
                        If link_2_suite(1, numero_de_row_ordre_du_link).comptages_hpm > 0 Then
                            link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = link_2_suite(1, numero_de_row_ordre_du_link).comptages_hpm
                        Else
                            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 12)) Then
                                link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 12))
                            End If
                        End If
                    End If
                    If choix_periode_jour_as_byte = 2 Then
                        If link_2_suite(1, numero_de_row_ordre_du_link).comptages_hps > 0 Then
                            link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = link_2_suite(1, numero_de_row_ordre_du_link).comptages_hps
                        Else
                            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 14)) Then
                                link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 14))
                            End If
                        End If
                    End If
                    If choix_periode_jour_as_byte = 3 Then
                        If link_2_suite(1, numero_de_row_ordre_du_link).comptages_jo > 0 Then
                            link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = link_2_suite(1, numero_de_row_ordre_du_link).comptages_jo
                        Else
                            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16)) Then
                                link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16))
                            End If
                        End If
                    End If
                End If
            Else
                ' A row with an empty ID only logs a warning. A row whose ID is present but not
                ' positive is skipped silently.
                Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " ne contient pas d ID de link")
            End If
        Next

        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                ' Every scenario takes scenario 1's entry, so the counts read above reach all
                ' scenarios. Priority and access are set per scenario only after this copy, so the
                ' copy does not overwrite them.
                link_2_suite(scenario_i, row_link_i) = link_2_suite(1, row_link_i)
            Next
        Next


        For scenario_i = 1 To nbre_de_scenarios
            For numero_de_row_ordre_du_link = 1 To row_max_link
                ligne_en_cours = numero_de_row_ordre_du_link + 1
                ' Priority comes from the link's category. A row that was not imported has
                ' row_category 0 and reads entry 0 of categorie_troncons.
                link_2_suite(scenario_i, numero_de_row_ordre_du_link).priority = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).priority
            Next
        Next

        For scenario_i = 1 To nbre_de_scenarios
            For numero_de_row_ordre_du_link = 1 To row_max_des_links_hors_connecteurs
                ligne_en_cours = numero_de_row_ordre_du_link + 1
                ' Only network links are read here. Connector rows lie beyond
                ' row_max_des_links_hors_connecteurs and get their access from their zone further
                ' down.
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    link_ouvert_au_sub_parent(scenario_i, numero_de_row_ordre_du_link, type_sub_parent_i) = False
                Next
                ' An empty permission cell leaves the link closed to every mode in that scenario.
                ' A cell that is not a strictly positive integer stops the run.
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i))) Then
                    If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i))) Then
                        mystring = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i))
                        ' on scanne chaque caractère de la string
                        For oulipoupo = 0 To mystring.Length - 1
                            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                                If CInt(mystring(oulipoupo).ToString()) = type_sub_parent_i Then
                                    link_ouvert_au_sub_parent(scenario_i, numero_de_row_ordre_du_link, type_sub_parent_i) = True
                                End If
                            Next
                        Next
                    Else
                        Proc_warning_critical_and_termination("Line " & ligne_en_cours & " in " & nom_du_fichier_csv_sans_l_extension & " - Required a positive integer value")
                    End If
                End If
                ' A link counts as open to VL/PL traffic if at least one of its open modes has
                ' parent_VL or parent_PL.
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, numero_de_row_ordre_du_link, type_sub_parent_i) = True Then
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                            link_2_suite(scenario_i, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                            link_2_suite(scenario_i, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True
                        End If
                    End If
                Next
            Next
        Next

        ' Si toute l'arborescence est prise, on vide toutes les arbo (pour ne pas avoir de doubles)
        For row_arbo_i = 0 To nombre_d_arbo
            ' Slot 0 is cleared too, although the list is filled from index 1.
            row_link_de_l_arbo(row_arbo_i) = 0
        Next

        row_arbo_i = 0
        ' The arbo link rows are listed in link order. In mode 2, entries past the last imported
        ' link stay 0.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then

            For row_link_i = 1 To row_max_link
                If link_1_fixe(row_link_i).est_arbo = 1 Then
                    row_arbo_i = row_arbo_i + 1
                    row_link_de_l_arbo(row_arbo_i) = row_link_i
                End If
            Next
        End If
        '****************************************************************************************
        ' Cas des scenarios dérivés (sauf les généraux)
        For row_arbo_i = 0 To nombre_d_arbo
            For scenario_i = 1 To nbre_de_scenarios
                For row_link_i = 1 To row_max_link
                    If row_arbo_i > 0 Then
                        If row_arbo_i = 1 Then link_1_fixe(row_link_i).est_arbo = 0
                        If row_link_de_l_arbo(row_arbo_i) = row_link_i Then
                            link_1_fixe(row_link_i).est_arbo = 1
                        End If
                    End If
                Next
            Next
        Next

        ' Until the node count is known, the node data is gathered in provisional arrays. These
        ' are sized for the maximum number of nodes, with the link ends indexed by network link
        ' ID.
        ReDim est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_max_link, nbr_of_sub_parent_modes)
        ReDim provisoire_row_noeud_depart_du_link_id_qgis(id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv)
        ReDim provisoire_row_noeud_arrivee_du_link_id_qgis(id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv)
        ReDim provisoire_row_noeud_x_qgis(nbre_max_de_noeuds)
        ReDim provisoire_row_noeud_y_qgis(nbre_max_de_noeuds)
        ReDim provisoire_row_noeud_id_noeud(nbre_max_de_noeuds)
        For id_qgis_link_i = 1 To id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv
            provisoire_row_noeud_depart_du_link_id_qgis(id_qgis_link_i) = 0
            provisoire_row_noeud_arrivee_du_link_id_qgis(id_qgis_link_i) = 0
        Next
        For row_i_noeud = 1 To nbre_max_de_noeuds
            provisoire_row_noeud_x_qgis(row_i_noeud) = 0
            provisoire_row_noeud_y_qgis(row_i_noeud) = 0
            provisoire_row_noeud_id_noeud(row_i_noeud) = 0
        Next
        ' Lit les zones puis les links (recherche si elle n'est pas déjà dans la liste, et l'ajoute le cas échéant)
        For row_i_noeud = 1 To row_max_zone
            ' Zone r becomes node row r and keeps its zone ID, so zone nodes come first.
            provisoire_row_noeud_x_qgis(row_i_noeud) = zone(row_i_noeud).x_qgis
            provisoire_row_noeud_y_qgis(row_i_noeud) = zone(row_i_noeud).y_qgis
            provisoire_row_noeud_id_noeud(row_i_noeud) = zone(row_i_noeud).id_zone
        Next
        ' Network nodes are numbered after the zone rows. No node is made for connectors, since
        ' their ends are zone nodes and nodes that already exist.
        row_i_en_cours_noeud = row_max_zone + 0
        id_noeud = 0
        For row_link_i = 1 To row_max_des_links_hors_connecteurs
            ligne_en_cours = row_link_i + 1

            ' Only rows with a category and WKT give nodes. The cleaning helpers are applied
            ' before parsing, so the string handed to the parsing steps comes from them.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 6)) Then
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)) Then
                    coordonnees_du_troncon_en_cours_as_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
                    coordonnees_du_troncon_en_cours_as_string = Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(coordonnees_du_troncon_en_cours_as_string)
                    coordonnees_du_troncon_en_cours_as_string = Supprime_les_decimales_de_la_coordonnee_en_chaine(coordonnees_du_troncon_en_cours_as_string)
                    ' Only the first and last points are kept. X1 is the first space-separated
                    ' token and Y1 the second; Y2 is the last token and X2 the one before it. For
                    ' example, "651000 6862000 651500 6862400 652000 6863000" gives X1 651000, Y1
                    ' 6862000, X2 652000 and Y2 6863000.
                    coord_du_link_X1 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(0, coordonnees_du_troncon_en_cours_as_string.IndexOf(" "c, 0)))
                    coordonnees_du_troncon_en_cours_as_string = coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.IndexOf(" "c, 0) + 1)
                    coord_du_link_Y1 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(0, coordonnees_du_troncon_en_cours_as_string.IndexOf(" "c, 0)))
                    coordonnees_du_troncon_en_cours_as_string = coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.IndexOf(" "c, 0) + 1)
                    coord_du_link_Y2 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.LastIndexOf(" "c) + 1))
                    coordonnees_du_troncon_en_cours_as_string = coordonnees_du_troncon_en_cours_as_string.Substring(0, coordonnees_du_troncon_en_cours_as_string.LastIndexOf(" "c))
                    ' When what is left after Y2 is removed has 12 characters or fewer, all of it
                    ' is taken as X2. For example, "100 200 300 400" leaves "300", so X2 is 300.
                    If coordonnees_du_troncon_en_cours_as_string.Length > 12 Then
                        coord_du_link_X2 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.LastIndexOf(" "c) + 1))
                    Else
                        coord_du_link_X2 = CInt(coordonnees_du_troncon_en_cours_as_string)
                    End If

                    ' Lecture des noeuds
                    ' Le premier link
                    ' Le premier link = proclamation des deux extrémités nouveaux noeuds
                    If row_link_i = 1 Then
                        row_i_en_cours_noeud = row_i_en_cours_noeud + 1 ' on passe à la ligne suivante
                        provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X1
                        provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y1
                        ' A new node's ID is the previous node row's ID + 1. The first network
                        ' node follows the last zone row's ID: if that zone has ID 50, it gets 51,
                        ' and with no zones it gets 1.
                        provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                        provisoire_row_noeud_depart_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                        ' When both ends of the first link have the same coordinates, only one
                        ' node is made, and the link's end entry stays 0.
                        If coord_du_link_X1 <> coord_du_link_X2 Or
                            coord_du_link_Y1 <> coord_du_link_Y2 Then
                            row_i_en_cours_noeud = row_i_en_cours_noeud + 1 ' on passe à la ligne suivante
                            provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X2
                            provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y2
                            provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                            provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                        End If
                    End If
                    ' Les linking
                    If row_link_i > 1 Then
                        ' Ends are matched only by exact equality of integer coordinates, and only
                        ' against network nodes, so a link end never merges with a zone node. The
                        ' scan does not stop at a match, so the last matching row wins.
                        nouveau_noeud_a_creer = True
                        For row_i_noeud = row_max_zone + 1 To row_i_en_cours_noeud
                            If coord_du_link_X1 = provisoire_row_noeud_x_qgis(row_i_noeud) And
                                coord_du_link_Y1 = provisoire_row_noeud_y_qgis(row_i_noeud) Then
                                nouveau_noeud_a_creer = False
                                provisoire_row_noeud_depart_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_noeud
                            End If
                        Next
                        ' An end with no matching node gets a new node row, and the count of rows
                        ' grows by one.
                        If nouveau_noeud_a_creer = True Then
                            row_i_en_cours_noeud = row_i_en_cours_noeud + 1 ' on passe à la ligne suivante
                            provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X1
                            provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y1
                            provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                            provisoire_row_noeud_depart_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                        End If
                        nouveau_noeud_a_creer = True
                        For row_i_noeud = row_max_zone + 1 To row_i_en_cours_noeud
                            If coord_du_link_X2 = provisoire_row_noeud_x_qgis(row_i_noeud) And
                                coord_du_link_Y2 = provisoire_row_noeud_y_qgis(row_i_noeud) Then
                                nouveau_noeud_a_creer = False
                                provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_noeud
                            End If
                        Next
                        If nouveau_noeud_a_creer = True Then
                            row_i_en_cours_noeud = row_i_en_cours_noeud + 1 ' on passe à la ligne suivante
                            provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X2
                            provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y2
                            provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                            provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                        End If
                    End If
                End If
            End If
        Next
        ' The node count includes the zone rows. The node log below subtracts them.
        row_max_noeud = row_i_en_cours_noeud

        ReDim noeud(row_max_noeud)
        ReDim potentiel_du_row_noeud_depuis_O(row_max_noeud, nbr_of_sub_parent_modes)
        ReDim noeud_a_deja_ete_atteint(row_max_noeud)
        ReDim noeud_deja_atteint(row_max_noeud)
        ReDim cout_tps_pour_isochrone_atteinte_du_row_noeud(row_max_noeud)
        ReDim charge_row_noeud(row_max_noeud, nbre_de_scenarios)
        ReDim noeud_row_xx_atteint(row_max_noeud)
        ' These two maps are indexed by link ID and cover the connector IDs as well, unlike the
        ' provisional maps, which stop at the network maximum.
        ReDim noeud_row_depart_du_id_link(id_qgis_max_des_links_avec_les_connecteurs)
        ReDim noeud_row_arrivee_du_id_link(id_qgis_max_des_links_avec_les_connecteurs)
        ReDim noeud_est_correspondance_VP_TC_ou_TC_VP(row_max_noeud, nbre_de_scenarios)
        ReDim noeud_est_correspondance_TC_TC(row_max_noeud, nbre_de_scenarios)
        For row_i_noeud = 1 To row_max_noeud
            noeud(row_i_noeud).noeud_existe = False
            noeud(row_i_noeud).wkt_noeud = ""
            noeud(row_i_noeud).id_noeud = 0
            noeud(row_i_noeud).x_qgis = 0
            noeud(row_i_noeud).y_qgis = 0
            noeud(row_i_noeud).x_pour_affichage = 0
            noeud(row_i_noeud).y_pour_affichage = 0
            noeud(row_i_noeud).est_une_zone = False
            noeud(row_i_noeud).row_zone = 0
            noeud(row_i_noeud).id_zone = 0
            noeud(row_i_noeud).type_intersection = ""
            noeud(row_i_noeud).de_construction = False
            noeud(row_i_noeud).est_impasse = False
            noeud(row_i_noeud).nbre_de_troncons = 0
        Next
        For id_qgis_link_i = 1 To id_qgis_max_des_links_avec_les_connecteurs
            noeud_row_depart_du_id_link(id_qgis_link_i) = 0
            noeud_row_arrivee_du_id_link(id_qgis_link_i) = 0
        Next
        For row_i_noeud = 1 To row_max_noeud
            For j = 1 To nbre_de_scenarios
                charge_row_noeud(row_i_noeud, j) = 0
            Next
        Next

        For row_i_noeud = 1 To row_max_noeud
            For scenario_i = 1 To nbre_de_scenarios
                noeud_est_correspondance_VP_TC_ou_TC_VP(row_i_noeud, scenario_i) = False
                noeud_est_correspondance_TC_TC(row_i_noeud, scenario_i) = False
            Next
        Next
        ' Network nodes are copied from the provisional arrays and marked as existing and not
        ' zones.
        For row_i_noeud = row_max_zone + 1 To row_max_noeud
            noeud(row_i_noeud).id_noeud = provisoire_row_noeud_id_noeud(row_i_noeud)
            noeud(row_i_noeud).noeud_existe = True
            noeud(row_i_noeud).x_qgis = provisoire_row_noeud_x_qgis(row_i_noeud)
            noeud(row_i_noeud).y_qgis = provisoire_row_noeud_y_qgis(row_i_noeud)
            noeud(row_i_noeud).est_une_zone = False
            noeud(row_i_noeud).id_zone = 0
            noeud(row_i_noeud).row_zone = 0
        Next

        ' Connector IDs keep 0 here. The connector pass below fills them.
        For id_qgis_link_i = 1 To id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv
            noeud_row_depart_du_id_link(id_qgis_link_i) = provisoire_row_noeud_depart_du_link_id_qgis(id_qgis_link_i)
            noeud_row_arrivee_du_id_link(id_qgis_link_i) = provisoire_row_noeud_arrivee_du_link_id_qgis(id_qgis_link_i)
        Next

        For row_i_noeud = 1 To row_max_zone
            noeud(row_i_noeud).id_noeud = zone(row_i_noeud).id_zone
            noeud(row_i_noeud).noeud_existe = True
            noeud(row_i_noeud).x_qgis = zone(row_i_noeud).x_qgis
            noeud(row_i_noeud).y_qgis = zone(row_i_noeud).y_qgis
            noeud(row_i_noeud).est_une_zone = True
            ' id_zone of a zone node comes from noeud_id_de_la_zone_row_zone, while id_noeud takes
            ' the zone's own id_zone.
            noeud(row_i_noeud).id_zone = noeud_id_de_la_zone_row_zone(row_i_noeud)
            noeud(row_i_noeud).row_zone = row_i_noeud
        Next

        ' Connecteurs
        id_qgis_du_link_en_cours = id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv
        ' The connector rows follow the network links, two per zone, in the same order the rows
        ' were written into the table earlier.
        row_troncon_en_cours = row_max_des_links_hors_connecteurs
        For row_i_zone = 1 To row_max_zone
            ' Table row = link row + 1. For example, with 10 network links, zone 1's first
            ' connector is link row 11 on table row 12, and its second is link row 12 on table row
            ' 13.
            ligne_en_cours = row_max_des_links_hors_connecteurs + 2 * row_i_zone
            id_qgis_du_link_en_cours = id_qgis_du_link_en_cours + 1
            row_troncon_en_cours = row_troncon_en_cours + 1
            ' The connector's geometry is a two-point line from the zone to the network node that
            ' Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone returns. It replaces
            ' the empty WKT stored by the import, both in the table and in link_1_fixe.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1) = "MULTILINESTRING ((" & zone(row_i_zone).x_qgis & " " _
            & Str(zone(row_i_zone).y_qgis) & "," _
            & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis _
            & " " & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis _
            & "))"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2) = CStr(id_qgis_du_link_en_cours)
            link_1_fixe(row_troncon_en_cours).link_wkt_troncon_str = "MULTILINESTRING ((" & zone(row_i_zone).x_qgis & " " _
            & Str(zone(row_i_zone).y_qgis) & "," _
            & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis _
            & " " & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis _
            & "))"
            link_1_fixe(row_troncon_en_cours).est_connecteur_virtuel = True
            link_1_fixe(row_troncon_en_cours).id_zone_connectee = zone(row_i_zone).id_zone
            link_1_fixe(row_troncon_en_cours).row_zone_connectee = row_i_zone
            ' The first connector runs from the zone node (node row = zone row) to the chosen
            ' network node.
            noeud_row_depart_du_id_link(id_qgis_du_link_en_cours) = row_i_zone
            noeud_row_arrivee_du_id_link(id_qgis_du_link_en_cours) = Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)
            For scenario_i = 1 To nbre_de_scenarios 'Ouverture complete de ces connecteurs (mais ils ne seront utilisables que si les zones sont ouvertes)
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    ' A connector is open to a mode, and to VL/PL traffic, only when its zone is
                    ' open to it in that scenario.
                    link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) = zone_ouverte_au_sub_parent(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee, type_sub_parent_i)
                Next
                link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee)
            Next
            ' The second connector is the same link in the other direction, from the network node
            ' back to the zone.
            ligne_en_cours = row_max_des_links_hors_connecteurs + 2 * row_i_zone + 1
            id_qgis_du_link_en_cours = id_qgis_du_link_en_cours + 1
            row_troncon_en_cours = row_troncon_en_cours + 1
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1) = "MULTILINESTRING ((" & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis _
            & " " & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis _
            & "," & zone(row_i_zone).x_qgis & " " _
            & zone(row_i_zone).y_qgis _
            & "))"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2) = CStr(id_qgis_du_link_en_cours)
            link_1_fixe(row_troncon_en_cours).link_wkt_troncon_str = "MULTILINESTRING ((" & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis _
            & " " & noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis _
            & "," & zone(row_i_zone).x_qgis & " " _
            & zone(row_i_zone).y_qgis _
            & "))"
            link_1_fixe(row_troncon_en_cours).est_connecteur_virtuel = True
            link_1_fixe(row_troncon_en_cours).id_zone_connectee = zone(row_i_zone).id_zone
            link_1_fixe(row_troncon_en_cours).row_zone_connectee = row_i_zone
            ' The start and end are swapped compared with the first connector of the pair.
            noeud_row_depart_du_id_link(id_qgis_du_link_en_cours) = Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)
            noeud_row_arrivee_du_id_link(id_qgis_du_link_en_cours) = row_i_zone
            For scenario_i = 1 To nbre_de_scenarios 'Ouverture complete de ces connecteurs (mais ils ne seront utilisables que si les zones sont ouvertes)
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) = zone_ouverte_au_sub_parent(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee, type_sub_parent_i)
                Next
                link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee)
            Next
        Next

        For row_i_pole_correspondance = 1 To row_max_pole_correspondance
            For scenario_i = 1 To nbre_de_scenarios
                ' Each interchange pole flags its chosen network node for each scenario. When two
                ' poles give the same node, the later pole's value is kept.
                noeud_est_correspondance_VP_TC_ou_TC_VP(Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance(row_i_pole_correspondance), scenario_i) = point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i)
            Next
        Next


        ' Calcul de l'id_noeud max
        num_id_noeud_max = 0
        ' Node IDs can exceed the number of node rows, for example when zone IDs are large, so the
        ' arrays by ID are sized from the highest ID.
        For row_i_noeud = 1 To row_max_noeud
            If num_id_noeud_max < noeud(row_i_noeud).id_noeud Then
                num_id_noeud_max = noeud(row_i_noeud).id_noeud
            End If
        Next

        ReDim nombre_de_branches_du_carrefour(num_id_noeud_max, nbre_de_scenarios)
        ReDim row_noeud_du_id_noeud(num_id_noeud_max)
        ReDim noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(num_id_noeud_max)

        For id = 1 To num_id_noeud_max
            row_noeud_du_id_noeud(id) = 0
        Next
        For row_i_noeud = 1 To row_max_noeud
            ' This builds the reverse map from ID to row. If two rows share an ID, the later row
            ' wins.
            row_noeud_du_id_noeud(noeud(row_i_noeud).id_noeud) = row_i_noeud
        Next

        '********************************************************************************
        '    Preparation de la matrice de parcours / calculs spécifiques
        '********************************************************************************

        ' Le row_max_noeud peut etre tres inferieur au noeud_id_max

        ReDim noeud_id_depart_du_row_link(row_max_link)
        ReDim noeud_id_arrivee_du_row_link(row_max_link)
        ReDim noeud_row_depart_du_row_link(row_max_link)
        ReDim noeud_row_arrivee_du_row_link(row_max_link)
        ' These arrays are indexed by link row, unlike noeud_row_depart_du_id_link, which is
        ' indexed by link ID.
        For row_link_i = 1 To row_max_link
            noeud_id_depart_du_row_link(row_link_i) = 0
            noeud_id_arrivee_du_row_link(row_link_i) = 0
            noeud_row_depart_du_row_link(row_link_i) = 0
            noeud_row_arrivee_du_row_link(row_link_i) = 0
        Next
        For row_link_i = 1 To row_max_link
            ' A link whose ID is 0, or whose end was never set, maps to node row 0. Row 0 of noeud
            ' is never filled, so its ID reads as 0; the check below logs those links.
            noeud_id_depart_du_row_link(row_link_i) = noeud(noeud_row_depart_du_id_link(link_1_fixe(row_link_i).id_qgis_link)).id_noeud
            noeud_id_arrivee_du_row_link(row_link_i) = noeud(noeud_row_arrivee_du_id_link(link_1_fixe(row_link_i).id_qgis_link)).id_noeud
            noeud_row_depart_du_row_link(row_link_i) = noeud_row_depart_du_id_link(link_1_fixe(row_link_i).id_qgis_link)
            noeud_row_arrivee_du_row_link(row_link_i) = noeud_row_arrivee_du_id_link(link_1_fixe(row_link_i).id_qgis_link)
        Next

        For row_link_i = 1 To row_max_link
            ' The end coordinates are copied from the nodes, so connectors get their zone and
            ' network node positions.
            link_1_fixe(row_link_i).noeud_debut_X =
                    noeud(noeud_row_depart_du_row_link(row_link_i)).x_qgis
            link_1_fixe(row_link_i).noeud_debut_Y =
                    noeud(noeud_row_depart_du_row_link(row_link_i)).y_qgis
            link_1_fixe(row_link_i).noeud_fin_X =
                    noeud(noeud_row_arrivee_du_row_link(row_link_i)).x_qgis
            link_1_fixe(row_link_i).noeud_fin_Y =
                    noeud(noeud_row_arrivee_du_row_link(row_link_i)).y_qgis
        Next

        For row_link_i = 1 To row_max_link
            ' The departure check looks at the node ID and the arrival check at the node row. Both
            ' only log and never stop the run.
            If noeud_id_depart_du_row_link(row_link_i) = 0 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "noeud_id_depart_du_row_link(" & row_link_i & ") = 0")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - depart id_row_qgis_link : " & link_1_fixe(row_link_i).id_qgis_link)
            End If
            If noeud_row_arrivee_du_row_link(row_link_i) = 0 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "noeud_row_arrivee_du_row_link(" & row_link_i & ") = 0")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - arrivee id_row_qgis_link : " & link_1_fixe(row_link_i).id_qgis_link)
            End If
        Next
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " ------------- NODES ------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of nodes in the network (Links ends - Without zones) : " & row_max_noeud - row_max_zone & " (autorised : " & nbre_max_de_noeuds & ")")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - Id node max : " & num_id_noeud_max & " (autorised : " & num_id_noeud_max_limite & ")")


        For row_link_i = 1 To row_max_link
            ' The straight-line length is known only now that every link has its end nodes, which
            ' is why imported links with a length of 0 are filled here.
            link_1_fixe(row_link_i).longueur_a_vol_d_oiseau_en_m = Fonction_distance_en_m_entre_deux_row_noeuds(noeud_row_depart_du_row_link(row_link_i), noeud_row_arrivee_du_row_link(row_link_i))
            ' A link whose length cell was not valid takes the corrected straight-line length, and
            ' its free-flow time is computed again from it.
            If link_1_fixe(row_link_i).longueur_reelle_en_m = 0 And link_1_fixe(row_link_i).row_du_link > 0 Then
                ' For example, a straight-line length of 200 m and a coefficient of 1.2 give 240
                ' m. At 10 m/s that is 24 s, raised to the minimum time if lower. At speed 0, the
                ' link keeps cout_gen_trajet_max.
                link_1_fixe(row_link_i).longueur_reelle_en_m = coeff_correcteur_longueur_link_a_vol_d_oiseau * link_1_fixe(row_link_i).longueur_a_vol_d_oiseau_en_m
                If link_1_fixe(row_link_i).vitesse_en_ms_a_vide > 0 Then
                    pipo_double_1 = link_1_fixe(row_link_i).longueur_reelle_en_m
                    pipo_double_1 = pipo_double_1 / link_1_fixe(row_link_i).vitesse_en_ms_a_vide
                    link_1_fixe(row_link_i).tps_s_parcours_a_vide = pipo_double_1
                    If link_1_fixe(row_link_i).tps_s_parcours_a_vide < tps_en_s_de_parcours_min_d_un_troncon_a_vide Then
                        link_1_fixe(row_link_i).tps_s_parcours_a_vide = tps_en_s_de_parcours_min_d_un_troncon_a_vide
                    End If
                End If
            End If
        Next

        ' Cherche les noeuds superposes
        For row_link_i = 1 To row_max_link
            ' Every link's start node is compared with every link's end node, so the work grows as
            ' row_max_link squared: 1000 links give a million pairs.
            For row_link_k = 1 To row_max_link
                If noeud_row_depart_du_row_link(row_link_i) <> noeud_row_arrivee_du_row_link(row_link_k) Then
                    pipotage_double_1 = noeud(noeud_row_arrivee_du_row_link(row_link_k)).x_qgis _
                                        - noeud(noeud_row_depart_du_row_link(row_link_i)).x_qgis
                    pipotage_double_1 = pipotage_double_1 * pipotage_double_1
                    pipotage_double_2 = noeud(noeud_row_arrivee_du_row_link(row_link_k)).y_qgis _
                                        - noeud(noeud_row_depart_du_row_link(row_link_i)).y_qgis
                    pipotage_double_2 = pipotage_double_2 * pipotage_double_2
                    pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                    pipotage_double_4 = Math.Sqrt(pipotage_double_4)
                    ' The coordinate distance is compared directly with a threshold in metres.
                    ' Ends at the same position, or sharing a node row, are not reported, and a
                    ' pair can be logged more than once.
                    If pipotage_double_4 > 0 And pipotage_double_4 < distance_min_entre_2_noeuds_en_metre Then
                        ' Il y a un problème
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Links ends not connected - Less than " & distance_min_entre_2_noeuds_en_metre & " meters gap - Links row  " & link_1_fixe(row_link_i).id_qgis_link & " and " & link_1_fixe(row_link_k).id_qgis_link)
                    End If
                End If
            Next
        Next

        nombre_de_points_de_calage = 0
        ' Remplissage des points de comptages
        nombre_total_de_points_de_calage = 0
        ' Calibration points are the links whose scenario-1 count to use is positive. A first pass
        ' counts them so the list can be sized, and a second pass stores their link rows from
        ' index 1 on.
        If avec_recalage Then
            nombre_total_de_points_de_calage = 0
            For row_link_i = 1 To row_max_link
                If link_2_suite(1, row_link_i).comptages_a_utiliser > 0 Then
                    nombre_total_de_points_de_calage = nombre_total_de_points_de_calage + 1
                End If
            Next
            ReDim row_link_du_point_de_calage(nombre_total_de_points_de_calage)
            row_link_de_calage = 0
            For row_link_i = 1 To row_max_link
                If link_2_suite(1, row_link_i).comptages_a_utiliser > 0 Then
                    row_link_de_calage = row_link_de_calage + 1
                    row_link_du_point_de_calage(row_link_de_calage) = row_link_i
                End If
            Next
        Else
            ' Without calibration, the list has only index 0, and no point is stored.
            ReDim row_link_du_point_de_calage(0)
        End If

        ' The provisional arrays are cut to a single element once their contents have been copied
        ' into the node and link maps.
        ReDim provisoire_row_noeud_depart_du_link_id_qgis(0)
        ReDim provisoire_row_noeud_arrivee_du_link_id_qgis(0)
        ReDim provisoire_row_noeud_x_qgis(0)
        ReDim provisoire_row_noeud_y_qgis(0)
        ReDim provisoire_row_noeud_id_noeud(0)

    End Sub


End Class
