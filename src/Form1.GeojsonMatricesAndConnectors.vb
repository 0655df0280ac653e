' Loads the current scenario's origin-destination trip matrices, one per trip mode, from GeoJSON
' files into the shared matrices_type_veh_input array. It then checks the link input data for
' missing or out-of-range values, and records for each zone a link leaving it and a link arriving
' at it. The matrix loader needs the node table (Nodes, row_noeud_du_id_noeud), the zone openings
' per sub parent mode and the CRS lines of the links, zones and correspondance files to be filled
' first. It leaves per-matrix totals before and after zone filtering and per-origin sums for
' scenario_i in shared arrays. Associe_troncon_connecteur_aux_zones needs the link endpoint arrays
' noeud_row_depart_du_row_link and noeud_row_arrivee_du_row_link to be built before it runs.
Option Strict Off
Option Explicit On
Partial Public Class Form1
	Inherits System.Windows.Forms.Form
	
	
    Sub Charge_les_matrices_geojson_du_scenario_i_en_cours()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        ' Clears the file-found flags so that a matrix read for an earlier scenario does not count
        ' as present when its file is now absent.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            le_fichier_matrice_existe(row_veh_matrice_trips_i) = False
        Next row_veh_matrice_trips_i

        ' Zeroes every cell, because later passes only write positive flows between distinct
        ' zones, so any OD pair missing from the file must read as 0.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    matrices_type_veh_input(row_veh_matrice_trips_i, row_i_zone, row_j_zone) = 0
                Next row_j_zone
            Next row_i_zone
        Next row_veh_matrice_trips_i
        '-
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            ' Only matrices flagged as existing in the mode settings are read; the others stay all
            ' zero and are left out of the sums below.
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Matrix n° " & CStr(row_veh_matrice_trips_i) & " de " & nom_horizon_mat_as_string(scenario_i) & " - " _
                                                               & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & " (" & prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i) & "_" _
                                                               & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & ".geojson)")
                ' The path is folder\prefix_horizon_mode_period plus the GeoJSON extension, so the
                ' name logged above must match it piece for piece.
                file_name_avec_extension_matrix_geojson = adresse_complete_trip_matrices_folder & "\" & prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i) & "_" _
                                                      & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & extension_geojson

                ' The buffer holds the full zone square plus a margin. For example, row_max_zone
                ' 10 and taille_supp_de_fichier_matrice 2 give 12*12+5 = 149 rows of 15 columns.
                ' This call also sets le_fichier_existe and ligne_crs_du_file_geojson, which are
                ' read just after.
                Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_geojson_en_cours_avec_decimal_delimiter_dot((row_max_zone + taille_supp_de_fichier_matrice) * (row_max_zone + taille_supp_de_fichier_matrice) + 5, 15, file_name_avec_extension_matrix_geojson)
                If le_fichier_existe Then
                    le_fichier_matrice_existe(row_veh_matrice_trips_i) = True
                End If

                'lecture du epsg !!!
                ligne_4_matrix_geojson_crs = "" ' indispensable
                ' Takes the CRS line captured by the reader; when it is empty, none of the
                ' comparisons below is made.
                ligne_4_matrix_geojson_crs = ligne_crs_du_file_geojson
                ' Each comparison is skipped when either side is empty, and a mismatch only raises
                ' a warning, so loading goes on with the coordinates as they are.
                If ligne_4_matrix_geojson_crs <> "" And ligne_4_links_geojson_crs <> "" Then
                    If ligne_4_matrix_geojson_crs <> ligne_4_links_geojson_crs Then
                        Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
                    End If
                End If
                If ligne_4_matrix_geojson_crs <> "" And ligne_4_zones_geojson_crs <> "" Then
                    If ligne_4_matrix_geojson_crs <> ligne_4_zones_geojson_crs Then
                        Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
                    End If
                End If
                If ligne_4_matrix_geojson_crs <> "" And ligne_4_correspondance_geojson_crs <> "" Then
                    If ligne_4_matrix_geojson_crs <> ligne_4_correspondance_geojson_crs Then
                        Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
                    End If
                End If
                If ligne_4_matrix_geojson_crs <> "" And ligne_4_matrix_geojson_crs <> "" Then
                    If ligne_4_matrix_geojson_crs <> ligne_4_matrix_geojson_crs Then
                        Proc_warning_non_critical_without_termination("The ESPG CRS for matrix, links, zones and P+R, in the geojson files, must be the same")
                    End If
                End If

                ' When the file was not found, this matrix stays all zero even though
                ' la_matrice_existe is True.
                If le_fichier_matrice_existe(row_veh_matrice_trips_i) Then
                    ' Membership flags are reset for each matrix, so a zone accepted in one mode's
                    ' file is not carried into the next.
                    For id_noeud = 1 To num_id_noeud_max
                        noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud) = False
                    Next id_noeud
                    '--------------------------------------
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "    Matrix Zone(s) missing from the network : Origin(s) : ")
                    ' First pass: validates IDs. For ligne 0 to N*N it reads buffer rows 1 to
                    ' N*N+1, with column 2 as the origin ID and column 4 as the destination ID.
                    ' Each non-empty origin cell adds one to the OD count.
                    nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i) = 0
                    For ligne = 0 To (row_max_zone + taille_supp_de_fichier_matrice) * (row_max_zone + taille_supp_de_fichier_matrice)
                        If Cell_pas_vide(array_du_fichier_txt_data_input(1 + ligne, 2)) Then 'origine
                            nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i) = nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i) + 1
                            id_noeud_depart = CInt(array_du_fichier_txt_data_input(1 + ligne, 2))
                            ' IDs above num_id_noeud_max are logged without being looked up in
                            ' Nodes, which keeps the index inside row_noeud_du_id_noeud.
                            If id_noeud_depart <= num_id_noeud_max Then
                                ' An ID is accepted only if it maps to an existing node marked as
                                ' a zone; rejected IDs are appended to the same log line,
                                ' separated by spaces.
                                If Nodes(row_noeud_du_id_noeud(id_noeud_depart)).noeud_existe = True And Nodes(row_noeud_du_id_noeud(id_noeud_depart)).est_une_zone = True Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_depart) & " ")
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_depart) & " ")
                            End If
                        End If
                        If Cell_pas_vide(array_du_fichier_txt_data_input(1 + ligne, 4)) Then 'destination
                            id_noeud_arrivee = CInt(array_du_fichier_txt_data_input(1 + ligne, 4))
                            If id_noeud_arrivee <= num_id_noeud_max Then
                                If Nodes(row_noeud_du_id_noeud(id_noeud_arrivee)).noeud_existe = True And Nodes(row_noeud_du_id_noeud(id_noeud_arrivee)).est_une_zone = True Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_arrivee) & " ")
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_arrivee) & " ")
                            End If
                        End If
                    Next ligne
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Number of OD in the file matrice geojson : " & CStr(nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i)))
                    '--------------------------------------
                    For ligne = 0 To (row_max_zone + taille_supp_de_fichier_matrice) * (row_max_zone + taille_supp_de_fichier_matrice)
                        ' Second pass: only rows that have a flow in column 6 and whose origin and
                        ' destination both passed the first pass are loaded.
                        If Cell_pas_vide(array_du_fichier_txt_data_input(1 + ligne, 6)) AndAlso Cell_pas_vide(array_du_fichier_txt_data_input(1 + ligne, 2)) Then
                            id_noeud_depart = CInt(array_du_fichier_txt_data_input(1 + ligne, 2))
                            If id_noeud_depart <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) Then
                                ' Converts the node into its zone row, which is the index used in
                                ' the matrix arrays.
                                row_zone_depart = Nodes(row_noeud_du_id_noeud(id_noeud_depart)).row_zone
                                If Cell_pas_vide(array_du_fichier_txt_data_input(1 + ligne, 4)) Then
                                    id_noeud_arrivee = CInt(array_du_fichier_txt_data_input(1 + ligne, 4))
                                    If id_noeud_arrivee <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) Then
                                        row_zone_arrivee = Nodes(row_noeud_du_id_noeud(id_noeud_arrivee)).row_zone
                                        ' Flows from a zone to itself are skipped and keep their
                                        ' reset value of 0.
                                        If row_zone_depart <> row_zone_arrivee Then
                                            cell_string = array_du_fichier_txt_data_input(1 + ligne, 6)
                                            If Cell_pas_vide(cell_string) Then
                                                pipo_double_0 = Recupere_un_double_decimal_a_partir_d_une_cell_string(cell_string)
                                                ' coeff_mult_matrix is a percentage. For example,
                                                ' 250 trips with a coefficient of 40 give 250*40/100
                                                ' = 100.
                                                pipo_double_0 = pipo_double_0 * type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix / 100
                                                ' Only positive values are stored. Zero and negative
                                                ' values leave the cell unchanged, and a negative
                                                ' value also raises a warning. If an OD pair appears
                                                ' twice, a later positive value replaces the earlier
                                                ' one.
                                                If pipo_double_0 > 0 Then
                                                    matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = pipo_double_0
                                                End If
                                                If pipo_double_0 < 0 Then
                                                    Proc_warning_non_critical_without_termination("OD flux negative in Matrix n° " & row_veh_matrice_trips_i & " " & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "! (replaced by 0)")
                                                End If
                                            Else
                                                matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If '6
                    Next ligne
                End If
            End If 'trips_input_modes_i).la_matrice_existe = True
        Next row_veh_matrice_trips_i
        '--- vertification sous modes autorises
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            ' Counts the sub parent modes allowed for this matrix. A count above 2 is only logged,
            ' and such a matrix then skips the zone filtering below, which handles counts of 1 and
            ' 2 only.
            nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 0
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) Then
                    nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) + 1
                End If
            Next type_sub_parent_i
            If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) > 2 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "ERROR : More than 2 modes autorized in the matrix " & row_veh_matrice_trips_i)
            End If
        Next row_veh_matrice_trips_i
        '--- calcul de la matrice des somme des vehicules entrant dans le reseau
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                    If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                        somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i) = somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i) + matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    End If
                Next row_veh_matrice_trips_i
            Next row_zone_arrivee
        Next row_zone_depart
        ' Zone filtering: cells whose origin or destination zone is closed to the matrix's allowed
        ' modes are set to 0.
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                    If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                        ' Matrices with a coefficient of 0 or less are not filtered; their cells
                        ' are already 0, since only positive products were stored.
                        If type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix > 0 Then
                            ' With a single allowed mode, the cell is cleared when either the
                            ' origin or the destination is closed to that mode.
                            If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 1 Then
                                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) Then
                                        If zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_i) = False Then
                                            matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                        End If
                                        If zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_i) = False Then
                                            matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                        End If
                                    End If
                                Next type_sub_parent_i
                            End If
                            ' With two allowed modes, an end clears the cell only when it is
                            ' closed to both. For modes A and B, an origin open to B alone keeps
                            ' its flow, and an origin closed to both clears it. Each pair is
                            ' visited as (i,j) and (j,i) with the same result.
                            If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 2 Then
                                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) Then
                                        For type_sub_parent_j = 1 To row_max_of_sub_parent_modes
                                            If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_j) Then
                                                If type_sub_parent_j <> type_sub_parent_i Then
                                                    If zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_i) = False And zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_j) = False Then
                                                        matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                                    End If
                                                    If zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_i) = False And zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_j) = False Then
                                                        matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                                    End If
                                                End If
                                            End If '//de pas parent_i
                                        Next type_sub_parent_j
                                    End If
                                Next type_sub_parent_i
                            End If
                        End If
                    End If
                Next row_veh_matrice_trips_i
            Next row_zone_arrivee
        Next row_zone_depart
        '--- calcul de la matrice des somme des vehicules entrant entrant dans le reseau
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                For row_zone_depart = 1 To row_max_zone
                    For row_zone_arrivee = 1 To row_max_zone
                        somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i) = somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i) + matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    Next row_zone_arrivee
                Next row_zone_depart
            End If
        Next row_veh_matrice_trips_i
        '---
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                For row_zone_depart = 1 To row_max_zone
                    ' Each origin's sum is reset before accumulating, so re-running gives the row
                    ' total rather than a running sum.
                    matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) = matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) + matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    Next row_zone_arrivee
                Next row_zone_depart
            End If
        Next row_veh_matrice_trips_i
        '---
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        ' The summary is printed only for matrices whose file was actually found; the two
        ' percentages shown are the same coefficient used in the scaling above.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                If le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Matrix n° " & CStr(row_veh_matrice_trips_i) _
                                                               & "  -  " & prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i))
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "_" & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & ".csv   -   ")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " TOTAL (" & CStr(type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix) & "%) : " & somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i))
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - Autorized (" & CStr(type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix) & "%) : " & somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i))
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " " & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string)
                End If
            End If
        Next row_veh_matrice_trips_i
        ' Releases the large read buffer once all matrices are stored.
        ReDim array_du_fichier_txt_data_input(0, 0)
    End Sub

    ''' <summary>
    ''' Scans every link, connectors included, and logs a numbered warning for a missing start or
    ''' end node row, a length outside 0 to 700000 m, a category row of 0, or a category whose id is
    ''' 0. Nothing is corrected. The checks sit inside the scenario and row_arbo_i loops, so each
    ''' warning repeats once per scenario and per row_arbo_i value.
    ''' </summary>
    Sub Verifications_des_valeurs_des_parametres_troncons_manquants()
        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link_dont_connecteurs
                For row_arbo_i = 0 To nombre_d_arbo
                    If noeud_row_depart_du_row_link(row_link_i) = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 1 Arghhh !!")
                    End If
                    If noeud_row_arrivee_du_row_link(row_link_i) = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 2 Arghhh !!")
                    End If
                    If link_1_fixe(row_link_i).longueur_en_m < 0 Or link_1_fixe(row_link_i).longueur_en_m > 700000 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 3 Arghhh !!")
                    End If
                    If link_1_fixe(row_link_i).row_category = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 44 Arghhh !!")
                    End If
                    ' When row_category is 0, this reads entry 0 of categorie_troncons, so
                    ' warnings 44 and 4 can both appear for the same link.
                    If categorie_troncons(link_1_fixe(row_link_i).row_category).id = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "WARNING - 4 Arghhh !! - Link row : ")
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(row_link_i))
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " category s row of link : " & CStr(link_1_fixe(row_link_i).row_category))
                    End If
                Next row_arbo_i
            Next row_link_i
        Next scenario_i
    End Sub
    ''' <summary>
    ''' Stores, for each zone, the row of a link whose start node row or end node row equals that
    ''' zone's row number.
    ''' </summary>
    Sub Associe_troncon_connecteur_aux_zones()
        For row_i_zone = 1 To row_max_zone
            ' Resets both fields so a zone with no matching link ends up with 0.
            zone(row_i_zone).row_troncon_partant = 0
            zone(row_i_zone).row_troncon_arrivant = 0
        Next row_i_zone
        For row_zone_depart = 1 To row_max_zone '1 car le 0 est eventuellement pris pour l entree d'une matrice
            For row_link_i = 1 To row_max_link_dont_connecteurs
                ' The zone row is compared directly with the link's start node row. When several
                ' links match, the one with the highest row is kept, since later matches overwrite
                ' earlier ones.
                If noeud_row_depart_du_row_link(row_link_i) = row_zone_depart Then
                    zone(row_zone_depart).row_troncon_partant = row_link_i
                End If
            Next row_link_i
        Next row_zone_depart
        ' Same search on end node rows, giving the link arriving at each zone; the highest
        ' matching link row is kept.
        For row_zone_arrivee = 1 To row_max_zone '1 car le 0 est eventuellement pris pour l entree d'une matrice
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If noeud_row_arrivee_du_row_link(row_link_i) = row_zone_arrivee Then
                    zone(row_zone_arrivee).row_troncon_arrivant = row_link_i
                End If
            Next row_link_i
        Next row_zone_arrivee
    End Sub
End Class
