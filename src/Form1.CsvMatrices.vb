' Loads one CSV origin-destination trip matrix per matrix slot of the current scenario into
' matrices_type_veh_input, scaled by each slot's percentage coefficient. Each file is read into
' the shared string grid array_du_fichier_txt_data_input. Its zone ids are checked against Nodes,
' its cells are validated and converted, and then flows are zeroed wherever an end zone is closed
' to the matrix's allowed sub-parent modes. All state is held in Form1 fields shared with other
' partial files: scenario_i, the node and zone tables and the mode flags are read here, and the
' scenario totals are added to without being reset first. Missing zones and per-matrix totals are
' logged, and the grid is shrunk at the end.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Math
Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Reads scenario_i, Nodes, row_noeud_du_id_noeud, zone_ouverte_au_sub_parent and
    ''' sub_mode_parent_autorise_dans_la_matrice, so these must already be filled for the current
    ''' scenario when this runs.
    ''' </summary>
    Sub Charge_les_matrices_csv_du_scenario_i_en_cours()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

        ' Found-file flags are cleared so that a file loaded for an earlier scenario does not
        ' count as present for this one.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            le_fichier_matrice_existe(row_veh_matrice_trips_i) = False
        Next

        ' Every cell starts at 0 because later steps only write positive values; diagonal cells,
        ' missing files, unknown zones and negative flows therefore stay at 0.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    matrices_type_veh_input(row_veh_matrice_trips_i, row_i_zone, row_j_zone) = 0
                Next
            Next
        Next

        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees

            ' Slots not flagged as existing skip loading entirely, so their matrix stays all zero
            ' and they are left out of every later sum and filter.
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then

                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Matrix n° " & row_veh_matrice_trips_i & " de " & nom_horizon_mat_as_string(scenario_i) & " - " & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string _
                                                               & " (" & prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & ".csv)")

                ' The path is the folder plus prefix_horizon_mode_period and extension_csv; for
                ' example prefix X, horizon Y, mode Z and period W give folder\X_Y_Z_W followed by
                ' the extension.
                adresse_complete_du_fichier_csv = adresse_complete_trip_matrices_folder _
                                                  & "\" _
                                                  & prefixe_nom_fichier_matrice _
                                                  & "_" _
                                                  & nom_horizon_mat_as_string(scenario_i) _
                                                  & "_" _
                                                  & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string _
                                                  & "_" _
                                                  & periode_hpm_hps_jo_as_string _
                                                  & extension_csv

                ' Each grid dimension is row_max_zone plus taille_supp_de_fichier_matrice. The
                ' code below expects destination ids in row 1 from column 4 onward, origin ids in
                ' column 1 from row 4 onward, and the value for an origin/destination pair at (4 +
                ' ligne, 4 + colonne).
                Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours_avec_choix_delimiter(row_max_zone + taille_supp_de_fichier_matrice, row_max_zone + taille_supp_de_fichier_matrice, adresse_complete_du_fichier_csv)
                ' le_fichier_existe is read straight after the load call and is the only sign that
                ' the file was found; a missing file leaves the matrix at zero without stopping
                ' the run.
                If le_fichier_existe = True Then
                    le_fichier_matrice_existe(row_veh_matrice_trips_i) = True
                End If

                If le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then

                    ' The presence table is indexed by node id and shared by origins and
                    ' destinations. It is cleared for each matrix, so only ids that appear in this
                    ' file's headers and are existing zones get marked.
                    For id_noeud = 1 To num_id_noeud_max
                        noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud) = False
                    Next

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Matrix Zones missing from the network :")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "  Origin(s) : ")
                    ' This counts every non-empty id cell in column 1, including ids that are then
                    ' reported as missing from the network.
                    nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i) = 0
                    ' With row_max_zone + taille_supp_de_fichier_matrice = 110, ligne runs from 0
                    ' to 105, so grid rows 4 to 109 are scanned.
                    For ligne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(array_du_fichier_txt_data_input(4 + ligne, 1)) = True Then
                            nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i) = nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i) + 1
                            id_noeud_depart = array_du_fichier_txt_data_input(4 + ligne, 1)
                            ' Ids above num_id_noeud_max cannot index row_noeud_du_id_noeud, so
                            ' they are reported as missing without a lookup. The inner test uses
                            ' And, so both node properties are always evaluated.
                            If id_noeud_depart <= num_id_noeud_max Then
                                If Nodes(row_noeud_du_id_noeud(id_noeud_depart)).noeud_existe And Nodes(row_noeud_du_id_noeud(id_noeud_depart)).est_une_zone Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) = True
                                Else
                                    ' The log call is made without a line break, so the missing
                                    ' ids build a space-separated list on the "Origin(s) :" line.
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_depart & " ")
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_depart & " ")
                            End If
                        End If
                    Next

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "  Destination(s) : ")
                    ' Destination ids come from header row 1 and are checked against the same
                    ' bound and zone test as origins.
                    For colonne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(array_du_fichier_txt_data_input(1, 4 + colonne)) = True Then
                            id_noeud_arrivee = array_du_fichier_txt_data_input(1, 4 + colonne)
                            If id_noeud_arrivee <= num_id_noeud_max Then
                                If Nodes(row_noeud_du_id_noeud(id_noeud_arrivee)).noeud_existe And Nodes(row_noeud_du_id_noeud(id_noeud_arrivee)).est_une_zone Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_arrivee & " ")
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_arrivee & " ")
                            End If
                        End If
                    Next

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Number of OD in the file matrice csv : " & nombre_de_destinations_de_la_matrice_csv(row_veh_matrice_trips_i))

                    ' This second pass fills the matrix and uses only ids marked in the presence
                    ' table, so rows and columns whose id is unknown or not a zone are skipped
                    ' entirely.
                    For ligne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(array_du_fichier_txt_data_input(4 + ligne, 1)) = True Then
                            id_noeud_depart = array_du_fichier_txt_data_input(4 + ligne, 1)
                            ' AndAlso keeps an id above num_id_noeud_max from indexing the
                            ' presence table.
                            If id_noeud_depart <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) = True Then
                                row_zone_depart = Nodes(row_noeud_du_id_noeud(id_noeud_depart)).row_zone
                                For colonne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                                    If Cell_pas_vide(array_du_fichier_txt_data_input(1, 4 + colonne)) = True Then
                                        id_noeud_arrivee = array_du_fichier_txt_data_input(1, 4 + colonne)
                                        If id_noeud_arrivee <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) = True Then
                                            row_zone_arrivee = Nodes(row_noeud_du_id_noeud(id_noeud_arrivee)).row_zone

                                            ' Intra-zone pairs are never written and stay 0 from
                                            ' the reset, which is why the summary log says the
                                            ' totals exclude the diagonal.
                                            If row_zone_depart <> row_zone_arrivee Then

                                                cell_string = array_du_fichier_txt_data_input(4 + ligne, 4 + colonne)
                                                If Cell_pas_vide(cell_string) = True Then
                                                    ' Any non-empty cell that is neither a non-zero
                                                    ' decimal (point or comma) nor an integer ends the
                                                    ' run through the critical procedure. Empty cells
                                                    ' never reach this test because Cell_pas_vide was
                                                    ' checked just above.
                                                    If (Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string)) Or (cell_string = "") Or (Cell_non_vide_est_un_integer(cell_string)) Then
                                                    Else
                                                        Proc_warning_critical_and_termination("Number format of : " & Chr(34) & cell_string & Chr(34) & " from zone " & row_zone_depart & " to zone " & row_zone_arrivee _
                                                                                              & " in the matrix " & Chr(34) & prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & ".csv" & Chr(34) & " is invalid")
                                                    End If
                                                    pipo_double_0 = Recupere_un_double_decimal_a_partir_d_une_cell_string(cell_string)
                                                    ' coeff_mult_matrix is a percentage: a cell of 250
                                                    ' with a coefficient of 80 gives 250 * 80 / 100 =
                                                    ' 200.
                                                    pipo_double_0 = pipo_double_0 * type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix / 100
                                                    ' Only positive results are assigned. Zero or
                                                    ' negative results leave the cell as it was, which
                                                    ' is 0 unless an earlier duplicate id pair already
                                                    ' wrote a value there.
                                                    If pipo_double_0 > 0 Then
                                                        matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = pipo_double_0
                                                    End If
                                                    ' A negative flow only raises a warning and
                                                    ' processing goes on; the cell keeps its existing
                                                    ' value.
                                                    If pipo_double_0 < 0 Then
                                                        Proc_warning_non_critical_without_termination("OD flux negative in Matrix n° " & row_veh_matrice_trips_i & " " & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "! (replaced by 0)")
                                                    End If
                                                Else
                                                    ' An empty cell explicitly writes 0, which also
                                                    ' clears any value written earlier by a duplicate id
                                                    ' pair.
                                                    matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0

                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' Allowed sub-parent modes are counted per matrix because the zone filter below handles
        ' only one or two modes.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 0
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                    nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) + 1
                End If
            Next
            ' More than two modes is only logged. Processing continues, and such a matrix matches
            ' neither filter branch below, so it keeps all its flows.
            If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) > 2 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "ERROR : More than 2 modes autorized in the matrix " & row_veh_matrice_trips_i)
            End If
        Next


        ' This raw total is taken before the zone filter. It adds onto somme_matrice_input_total,
        ' which is not reset here, so repeated calls for the same scenario accumulate.
        For row_zone_depart = 1 To row_max_zone

            For row_zone_arrivee = 1 To row_max_zone

                For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees

                    If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then

                        somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i) = somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i) _
                                                                                         + matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    End If

                Next
            Next
        Next

        For row_zone_depart = 1 To row_max_zone

            For row_zone_arrivee = 1 To row_max_zone

                For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees

                    If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then

                        ' Matrices with a coefficient of 0 or less skip the filter; after scaling
                        ' they hold only zeros anyway, since only positive products were stored.
                        If type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix > 0 Then

                            ' With one allowed mode, a flow is dropped when either its origin or
                            ' its destination is closed to that mode.
                            If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 1 Then

                                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes

                                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                                        If zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_i) = False Then
                                            matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                        End If
                                        If zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_i) = False Then
                                            matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                        End If
                                    End If
                                Next
                            End If

                            ' With two allowed modes, a flow is dropped only when an end zone is
                            ' closed to both. For example, an origin open to mode j alone keeps
                            ' its flows. Each ordered pair (i, j) is visited in both orders, but
                            ' the test is symmetric, so the result is the same.
                            If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 2 Then

                                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                                        For type_sub_parent_j = 1 To row_max_of_sub_parent_modes
                                            If (sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_j) = True) AndAlso (type_sub_parent_j <> type_sub_parent_i) Then
                                                If zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_i) = False And zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_j) = False Then
                                                    matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                                End If
                                                If zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_i) = False And zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_j) = False Then
                                                    matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    End If

                Next
            Next
        Next


        ' This is the total after the zone filter. Comparing it with the raw total shows how much
        ' demand touched closed zones, and like the raw total it accumulates without a reset.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                For row_zone_depart = 1 To row_max_zone
                    For row_zone_arrivee = 1 To row_max_zone
                        somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i) = somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i) _
                                                                                                    + matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    Next
                Next
            End If
        Next

        ' Per-origin row sums are reset for each origin, so unlike the scenario totals they are
        ' fully recomputed on every call.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                For row_zone_depart = 1 To row_max_zone
                    matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) = matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) _
                                                                                                   + matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    Next
                Next
            End If
        Next

        ' Only matrices whose file was actually found are listed. Both totals shown are already
        ' scaled by the coefficient.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                If le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Matrix n° " & row_veh_matrice_trips_i & "  -  " & prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i))
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "_" & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & extension_csv)
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "           TOTAL (" & type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix _
                                                                   & "%) : " & somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i))
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - Autorized (" & type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix _
                                                                   & "%) : " & somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i))

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string)
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "  (whithout the diagonal)")
                End If
            End If
        Next

        ' The string grid is shrunk once the values are converted, so no later code can read the
        ' CSV contents from it after this call.
        ReDim array_du_fichier_txt_data_input(0, 0)

    End Sub

End Class
