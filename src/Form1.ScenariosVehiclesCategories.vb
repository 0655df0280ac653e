' Loads scenario, vehicle-type, trip-type and link-category settings from the string grid
' var_array_parameters_string into shared Form1 arrays. Each block is read at rows offset from
' ligne_0_du_tab, and multiple_col is set to the column before every read. Most loaders make two
' passes over the same rows: the first counts rows that pass a test, the arrays are ReDim'd to
' that count with index 0 left unused, and the second pass applies the same test to fill entries
' 1..count in row order. The trip-type loader indexes arrays built by the parent-type and
' sub-parent-type loaders and sizes its flag tables by their counts, so those two must run first.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.FileIO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the scenario block with base row 26: the chosen period at row 31, two options at rows
    ''' 40 and 41, and per-scenario rows from 130 onward (26 - 7 + 110 + m). In those rows column 2
    ''' is the active flag, 3 the delta-comparison flag, 4 the network number and 5 the matrix
    ''' number.
    ''' </summary>
    Public Sub Charge_les_variables_des_scenarios_csv_fait()
        '##### tab scenarios simu files

        ligne_0_du_tab = 26

        multiple_col = 2
        ' When this cell is blank, choix_periode_jour_as_byte and the period name keep their
        ' previous values; CByte raises an overflow for numbers outside 0..255.
        cell_string = var_array_parameters_string(ligne_0_du_tab + 5, multiple_col) ' scenario selectionne B31
        If Cell_pas_vide(cell_string) Then
            choix_periode_jour_as_byte = CByte(cell_string) ' scenario qui calé en ligne 31
            Affectation_et_actualisation_du_nom_de_la_periode_retenue_lang()
        End If

        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 14, multiple_col)
        ' Reset before reading row 40 so a blank cell yields 0 rather than a value left from an
        ' earlier load.
        creer_les_fichiers_arbo_0_1_2 = 0
        If Cell_pas_vide(cell_string) Then creer_les_fichiers_arbo_0_1_2 = CInt(cell_string)

        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 15, multiple_col)
        ' Row 41: only a value of exactly 1 turns recalage on; blank, "0" or any other integer
        ' leaves it False.
        avec_recalage = False
        If Cell_pas_vide(cell_string) And cell_string <> "0" Then
            If CInt(cell_string) = 1 Then avec_recalage = True
        End If

        ' First pass counts scenarios whose column 2 equals 1, so the four per-scenario arrays can
        ' be sized before filling. The second pass must use the same test, or scenario_i could run
        ' past the arrays' upper bound.
        nbre_de_scenarios = 0
        For m = 1 To nombre_max_de_scenarios_const
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) Then
                multiple_col = 2
                If CInt(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) = 1 Then nbre_de_scenarios += 1
            End If
        Next

        ' Index 0 is never filled; entries 1..nbre_de_scenarios follow sheet order. With no active
        ' scenario the arrays hold only element 0 and the later loops do nothing.
        ReDim reseau_num(nbre_de_scenarios)
        ReDim reseau_nom(nbre_de_scenarios)
        ReDim matrice_numero_du_scenar(nbre_de_scenarios)
        ReDim nom_horizon_mat_as_string(nbre_de_scenarios)

        ' 0 means no comparison scenario. If several active rows have 1 in column 3, the last one
        ' wins, stored as its compacted index, and a flag on an inactive row is ignored. Example:
        ' active rows m = 2, 5, 7 with the flag on m = 5 give scenario_de_comparaison_pour_delta =
        ' 2.
        scenario_de_comparaison_pour_delta = 0
        scenario_i = 0
        For m = 1 To nombre_max_de_scenarios_const
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) Then
                multiple_col = 2
                If CInt(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) = 1 Then
                    scenario_i += 1
                    multiple_col = 4
                    reseau_num(scenario_i) = CInt(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) ' num du reseau du scenario
                    multiple_col = 5
                    matrice_numero_du_scenar(scenario_i) = CInt(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) ' num de la mat mis par l'utilisateur (horizon)

                    multiple_col = 3
                    If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) Then
                        multiple_col = 3
                        If CInt(var_array_parameters_string(ligne_0_du_tab - 7 + 110 + m, multiple_col)) = 1 Then
                            scenario_de_comparaison_pour_delta = scenario_i
                        End If
                    End If

                End If
            End If
        Next

        multiple_col = 2
        ' Row 26 - 7 + 59 = 78, column 2, taken as text without a blank check.
        prefixe_nom_fichier_matrice = var_array_parameters_string(ligne_0_du_tab - 7 + 59, multiple_col)

        ' Each scenario's matrix number selects a row from 81 onward: matrix 1 reads row 81,
        ' matrix 3 reads row 83. This needs matrice_numero_du_scenar filled by the loop above.
        For scenario_i = 1 To nbre_de_scenarios
            multiple_col = 2
            nom_horizon_mat_as_string(scenario_i) = var_array_parameters_string(ligne_0_du_tab - 7 + 61 + matrice_numero_du_scenar(scenario_i), multiple_col)
        Next

        ' Network names follow the same pattern from row 48: network 2 reads row 26 - 7 + 28 + 2 =
        ' 49.
        For scenario_i = 1 To nbre_de_scenarios
            multiple_col = 2
            reseau_nom(scenario_i) = var_array_parameters_string(ligne_0_du_tab - 7 + 28 + reseau_num(scenario_i), multiple_col)
        Next

    End Sub


    ''' <summary>
    ''' Builds type_parent_mode from up to six rows, 177 to 182 (171 - 152 + 157 + 1..6). A row is
    ''' kept when its column 2 name is non-blank, and its id is read from column 1.
    ''' </summary>
    Public Sub Charge_les_variables_veh_1_parent_types_csv_fait()
        ligne_0_du_tab = 171

        ReDim type_parent_mode(6)
        For type_parent_mode_i = 1 To 6
            type_parent_mode(type_parent_mode_i).id = 0
            type_parent_mode(type_parent_mode_i).row = 0
            type_parent_mode(type_parent_mode_i).name_x = ""
        Next

        row_max_parent_type_modes = 0
        For type_parent_mode_i = 1 To 6
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 152 + 157 + type_parent_mode_i, multiple_col)) Then
                row_max_parent_type_modes += 1
            End If
        Next

        ' ReDim without Preserve discards the six entries reset above and creates
        ' row_max_parent_type_modes + 1 entries with default field values; only 1..count are
        ' filled below.
        ReDim type_parent_mode(row_max_parent_type_modes)

        row_parent_type_veh = 0
        For type_parent_mode_i = 1 To 6
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 152 + 157 + type_parent_mode_i, multiple_col)) Then
                ' row is the compacted position, not the sheet row: names on block rows 1, 2 and 4
                ' become entries 1, 2 and 3, and row_max_parent_type_modes is 3.
                row_parent_type_veh += 1
                type_parent_mode(row_parent_type_veh).row = row_parent_type_veh
                multiple_col = 2
                type_parent_mode(row_parent_type_veh).name_x = var_array_parameters_string(ligne_0_du_tab - 152 + 157 + type_parent_mode_i, multiple_col)
                multiple_col = 1
                type_parent_mode(row_parent_type_veh).id = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 152 + 157 + type_parent_mode_i, multiple_col)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Loads up to nine vehicle sub-parent types from rows ligne_0_du_tab + 8 to + 16, with the
    ''' base taken from premiere_ligne_du_sub_tab_sub_class. Columns are 1 id, 2 name, 3 parent row,
    ''' and 5 and 6 the coeff_tv and coeff_uvp coefficients.
    ''' </summary>
    Public Sub Charge_les_variables_veh_2_sub_parent_types_link_autorization_csv_fait()
        '##### tab sub_parent_types_and_link_autorization files
        ligne_0_du_tab = premiere_ligne_du_sub_tab_sub_class

        ' A row counts only when both its name (column 2) and its parent (column 3) are non-blank.
        ' The fill pass repeats this exact test, which keeps row_sub_parent_veh within the array.
        row_max_of_sub_parent_modes = 0
        For ligne = 1 To 9
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)) Then
                multiple_col = 3
                If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)) Then
                    row_max_of_sub_parent_modes += 1
                End If
            End If
        Next

        ReDim type_sub_parent_link_autorization_veh(row_max_of_sub_parent_modes)
        ' Clears entries 1..count. Entry 0 keeps default values (row_parent 0), and the trip-type
        ' loader reads it when a trip has no second sub-parent.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            type_sub_parent_link_autorization_veh(type_sub_parent_i).id_row = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).row = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string = ""
            type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_MaP = False
        Next

        row_sub_parent_veh = 0
        For ligne = 1 To 9
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)) Then
                multiple_col = 3
                If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)) Then
                    row_sub_parent_veh += 1
                    multiple_col = 1
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).id_row = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab + 7 + ligne, multiple_col)
                    multiple_col = 2
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).name_as_string = var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)
                    multiple_col = 3
                    ' row_parent is treated as a row of type_parent_mode; the trip-type loader
                    ' warns when it exceeds row_max_parent_type_modes.
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab + 7 + ligne, multiple_col)
                    multiple_col = 5
                    ' Blank coefficient cells keep the 0 set by the reset loop; CDbl parses with
                    ' the current culture's decimal separator.
                    If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)) Then
                        multiple_col = 5
                        type_sub_parent_link_autorization_veh(row_sub_parent_veh).coeff_tv = CDbl(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col))
                    End If
                    multiple_col = 6
                    If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)) Then
                        multiple_col = 6
                        type_sub_parent_link_autorization_veh(row_sub_parent_veh).coeff_uvp = CDbl(var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col))
                    End If
                End If
            End If
        Next

        ' Turns the parent row into one of four flags: 1 VL, 2 PL, 3 TC, 4 MaP, while 5, 6 or any
        ' other value sets none. This loop reuses row_sub_parent_veh, so afterwards that variable
        ' no longer holds the fill count.
        For row_sub_parent_veh = 1 To row_max_of_sub_parent_modes
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 1 Then type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_VL = True
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 2 Then type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_PL = True
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 3 Then type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_TC = True
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 4 Then type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_MaP = True
        Next

    End Sub


    ''' <summary>
    ''' Loads up to sixteen trip types (input matrices) from rows ligne_0_du_tab + 5 to + 20 (-182 +
    ''' 186 = +4), with the base taken from premiere_ligne_du_sub_tab_sub_sub_class. Column 2 is the
    ''' name, 3 the multiplier, 4 and 5 one or two sub-parent rows, and 8 the calibration flag.
    ''' </summary>
    Public Sub Charge_les_variables_veh_3_types_trips_csv_fait()
        '#### modif_23_05_2023

        ligne_0_du_tab = premiere_ligne_du_sub_tab_sub_sub_class

        ' A row is active when its name is non-blank and its multiplier parses to an integer above
        ' 0; a multiplier of 0 or below drops the row entirely.
        row_max_matrices_trips_input_utilisees = 0
        For ligne = 1 To 16
            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)
            If Cell_pas_vide(cell_string) Then
                multiple_col = 3
                cell_string = var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)
                ' AndAlso keeps CInt from running on a blank cell.
                If Cell_pas_vide(cell_string) AndAlso CInt(cell_string) > 0 Then
                    row_max_matrices_trips_input_utilisees = (row_max_matrices_trips_input_utilisees + 1)
                End If
            End If
        Next

        ReDim type_input_trips_mode(row_max_matrices_trips_input_utilisees)
        ReDim nombre_de_destinations_de_la_matrice_csv(row_max_matrices_trips_input_utilisees)
        ' Flag tables indexed by trip type, then by sub-parent row or parent row. Their second
        ' dimension comes from row_max_of_sub_parent_modes and row_max_parent_type_modes, so both
        ' earlier loaders must have run before this one.
        ReDim sub_mode_parent_autorise_dans_la_matrice(row_max_matrices_trips_input_utilisees, row_max_of_sub_parent_modes)
        ReDim est_mode_parent_autorise_dans_matrice(row_max_matrices_trips_input_utilisees, row_max_parent_type_modes)
        ReDim sub_parent_mode_utilise_dans_les_matrices(row_max_of_sub_parent_modes)
        ReDim mode_parent_mode_utilise_dans_les_matrices(row_max_parent_type_modes) '#### modif_25_05_2023 (a cause de trajet combine parent VL et parent TC)
        ReDim exemple_nom_de_matrice(row_max_matrices_trips_input_utilisees)

        ' Resets the per-mode usage flags before any trip type marks them.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = False
        Next
        For type_parent_mode_i = 1 To row_max_parent_type_modes
            mode_parent_mode_utilise_dans_les_matrices(type_parent_mode_i) = False
        Next

        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            type_input_trips_mode(row_veh_matrice_trips_i).row = 0
            type_input_trips_mode(row_veh_matrice_trips_i).name_as_string = ""
            type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = False
            type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix = 0
            type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_VL = False
            type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_PL = False
            type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_TC = False
            type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_map = False
            type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = False
            type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1 = 0
            type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_2 = 0
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = False
            Next
            For type_parent_mode_i = 1 To row_max_parent_type_modes
                est_mode_parent_autorise_dans_matrice(row_veh_matrice_trips_i, type_parent_mode_i) = False
            Next
        Next

        ' 0 means no matrix is marked for calibration; if several rows have 1 in column 8, the
        ' last one wins.
        row_veh_matrice_trips_i = 0
        num_matrice_a_caler = 0
        For ligne = 1 To 16
            multiple_col = 2
            If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)) Then
                multiple_col = 3
                If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)) Then
                    multiple_col = 3
                    ' This is the same three-step test as the counting pass, so
                    ' row_veh_matrice_trips_i cannot pass row_max_matrices_trips_input_utilisees.
                    If CInt(var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)) > 0 Then

                        ' Reset for each row so a single-sub-mode row does not inherit the second
                        ' sub-parent of the previous row.
                        row_sub_parent_et_autorisation_1 = 0
                        row_sub_parent_et_autorisation_2 = 0
                        trajet_bi_sub_mode_parent = False

                        row_veh_matrice_trips_i = (row_veh_matrice_trips_i + 1)
                        type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True
                        type_input_trips_mode(row_veh_matrice_trips_i).row = row_veh_matrice_trips_i

                        multiple_col = 2
                        type_input_trips_mode(row_veh_matrice_trips_i).name_as_string = var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)

                        multiple_col = 3
                        ' CInt rounds ties to the nearest even integer, so "2.5" gives 2 and "3.5"
                        ' gives 4.
                        type_input_trips_mode(row_veh_matrice_trips_i).coeff_mult_matrix = CInt(var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col))

                        multiple_col = 4
                        row_sub_parent_et_autorisation_1 = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)
                        multiple_col = 5
                        If Cell_pas_vide(var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)) Then
                            multiple_col = 5
                            ' A second sub-parent equal to the first is dropped and the row is
                            ' handled as single-mode: 3 and 3 give id_row_sub_parent_2 = 0.
                            row_sub_parent_et_autorisation_2 = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)
                            If row_sub_parent_et_autorisation_2 = row_sub_parent_et_autorisation_1 Then row_sub_parent_et_autorisation_2 = 0
                        End If

                        type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1 = row_sub_parent_et_autorisation_1
                        If row_sub_parent_et_autorisation_2 > 0 Then
                            type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_2 = row_sub_parent_et_autorisation_2
                            trajet_bi_sub_mode_parent = True
                        End If

                        ' Both index checks come before both lookups, and OrElse stops at the
                        ' first true term, so an out-of-range sub-parent row never indexes the
                        ' array. For a single-mode trip the second index is 0, whose entry keeps
                        ' row_parent 0 and passes. On failure only a warning is issued, and the
                        ' row stays counted with all its permission and trip-type flags False.
                        If row_sub_parent_et_autorisation_1 > row_max_of_sub_parent_modes OrElse row_sub_parent_et_autorisation_2 > row_max_of_sub_parent_modes OrElse type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent > row_max_parent_type_modes OrElse type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent > row_max_parent_type_modes Then
                            Proc_warning_non_critical_without_termination("There is a vehicle_trip_type without a valid vehicle_sub_parent_types_and_link_autorization")
                        Else
                            'In the sub_mode_parent_autorise_dans_la_matrice() 2nd dimension, the row index corresponds to sub_parent_types_and_link_autorization row
                            sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, row_sub_parent_et_autorisation_1) = True
                            If trajet_bi_sub_mode_parent = True Then sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, row_sub_parent_et_autorisation_2) = True

                            ' Records that the sub-parent is used by at least one matrix, across
                            ' all trip types.
                            sub_parent_mode_utilise_dans_les_matrices(row_sub_parent_et_autorisation_1) = True
                            If trajet_bi_sub_mode_parent = True Then sub_parent_mode_utilise_dans_les_matrices(row_sub_parent_et_autorisation_2) = True

                            ' Parent flags are reached through each sub-parent's row_parent. A
                            ' trip combining sub-parents under parents 1 and 3 therefore marks
                            ' both parents, in this matrix and in the global usage array.
                            est_mode_parent_autorise_dans_matrice(row_veh_matrice_trips_i, type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent) = True
                            mode_parent_mode_utilise_dans_les_matrices(type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent) = True
                            If trajet_bi_sub_mode_parent = True Then
                                est_mode_parent_autorise_dans_matrice(row_veh_matrice_trips_i, type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent) = True
                                mode_parent_mode_utilise_dans_les_matrices(type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent) = True
                            End If

                            ' A single-mode trip gets one "entirely" flag from its parent row: 1
                            ' VL, 2 PL, 3 TC, 4 MaP. Any other parent row sets none.
                            If trajet_bi_sub_mode_parent = False Then
                                If type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 1 Then type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_VL = True
                                If type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 2 Then type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_PL = True
                                If type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 3 Then type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_TC = True
                                If type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 4 Then type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_map = True
                            Else
                                ' Two-mode trips are flagged only for the VL and TC pair, in
                                ' either order; any other pair of parents leaves every trip-type
                                ' flag False.
                                If type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 1 AndAlso type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_2).row_parent = 3 Then type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True
                                If type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 3 AndAlso type_sub_parent_link_autorization_veh(type_input_trips_mode(row_veh_matrice_trips_i).id_row_sub_parent_2).row_parent = 1 Then type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True
                            End If

                            multiple_col = 8
                            cell_string = var_array_parameters_string(ligne_0_du_tab - 182 + 186 + ligne, multiple_col)
                            If Cell_pas_vide(cell_string) Then
                                If CInt(cell_string) = 1 Then num_matrice_a_caler = row_veh_matrice_trips_i
                            End If
                        End If

                    End If
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Loads link categories from rows 228 onward (223 + 4 + i) and keeps rows whose column 2 id is
    ''' above 9. It also builds row_de_la_id_category to turn an id into its row in
    ''' categorie_troncons. Columns are 3 curve id, 4 free-flow speed, 5 and 6 hourly and daily
    ''' capacity, 10 priority, and 11 to 13 cost factors for VL, PL and TC.
    ''' </summary>
    Public Sub Charge_les_variables_du_fichier_categories_troncons_fait()
        ligne_0_du_tab = 223
        nbre_categories = 0
        id_max_categories = 0

        i = 0
        ' Scans rows 228 to 278 (223 + 4 + 1..51). A blank id cell leaves id at its
        ' previous value, so blank rows do not end the scan; it stops after the first id of 0 or
        ' below, or after 51 rows. Only ids above 9 are counted, as the loop on 421 stores only
        ' those.
        Do
            i += 1

            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
            If Cell_pas_vide(cell_string) Then
                id = CInt(cell_string)

                If id > 9 Then nbre_categories += 1
                If id > id_max_categories Then id_max_categories = id
            End If
        Loop While i < nbre_max_category And id > 0

        ' categorie_troncons is sized by the count from the scan above, and the id lookup by the
        ' largest id seen in that scan.
        row_max_category = nbre_categories
        ReDim categorie_troncons(row_max_category)
        ReDim row_de_la_id_category(id_max_categories)

        For row_category = 1 To row_max_category
            categorie_troncons(row_category).id = 0
            categorie_troncons(row_category).id_curve = 0
            categorie_troncons(row_category).capacity_heure = 0
            categorie_troncons(row_category).capacity_jour = 0
            categorie_troncons(row_category).priority = 0
            categorie_troncons(row_category).vitesse_en_ms_a_vide = 0
            categorie_troncons(row_category).category_cost_factor_x100_VL = 0
            categorie_troncons(row_category).category_cost_factor_x100_PL = 0
            categorie_troncons(row_category).category_cost_factor_x100_TC = 0
            categorie_troncons(row_category).type_function_q_v = 0
        Next

        For i = 1 To id_max_categories
            row_de_la_id_category(i) = 0
        Next

        row_category = 0
        ' The fill pass reads all nbre_max_category rows without the scan's early stop on an id of
        ' 0 or below. Rows with an id of 9 or less are skipped and leave no entry.
        For i = 1 To nbre_max_category
            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
            If Cell_pas_vide(cell_string) Then
                id = CInt(cell_string)

                If id > 0 Then
                    If id > 9 Then
                        row_category += 1
                        multiple_col = 2
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        ' Re-reads the same cell, whose value id already holds.
                        categorie_troncons(row_category).id = CInt(cell_string)

                        multiple_col = 3
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then categorie_troncons(row_category).id_curve = CInt(cell_string)

                        multiple_col = 4
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        ' The speed is converted to metres per second. With km/h, 50 gives 50 /
                        ' 3.6 ≈ 13.89; otherwise the value is taken as miles per hour, and 50
                        ' gives 50 × 1.609 / 3.6 ≈ 22.35. A blank cell leaves pipa_dble at
                        ' whatever it last held.
                        If Cell_pas_vide(cell_string) Then pipa_dble = CDbl(cell_string)
                        If speed_in_kph_unit Then
                            categorie_troncons(row_category).vitesse_en_ms_a_vide = pipa_dble * (1 / 3.6)  'Conversion automatique en m_s
                        Else
                            categorie_troncons(row_category).vitesse_en_ms_a_vide = pipa_dble * (1.609 / 3.6)  'Conversion automatique en m_s
                        End If

                        multiple_col = 5
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then categorie_troncons(row_category).capacity_heure = CInt(cell_string)

                        multiple_col = 6
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then categorie_troncons(row_category).capacity_jour = CInt(cell_string)

                        ' Exact, case-sensitive match: "major" gives 2 and "minor" gives 1, while
                        ' anything else or a blank cell leaves 0.
                        multiple_col = 10
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then
                            If cell_string = "major" Then categorie_troncons(row_category).priority = 2
                            If cell_string = "minor" Then categorie_troncons(row_category).priority = 1
                        End If

                        ' Blank cost-factor cells default to 100 rather than 0; a filled cell is
                        ' read as an integer.
                        multiple_col = 11
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).category_cost_factor_x100_VL = CInt(cell_string)
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_VL = 100
                        End If
                        multiple_col = 12
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).category_cost_factor_x100_PL = CInt(cell_string)
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_PL = 100
                        End If
                        multiple_col = 13
                        cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).category_cost_factor_x100_TC = CInt(cell_string)
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_TC = 100
                        End If
                    End If
                End If
            End If
        Next

        ' Maps each stored id to its row: ids 12 and 15 stored in rows 1 and 2 give
        ' row_de_la_id_category(12) = 1 and (15) = 2. Every other index stays 0, including ids
        ' 1..9.
        For row_category = 1 To row_max_category
            row_de_la_id_category(categorie_troncons(row_category).id) = row_category
        Next
        ' Highest curve id, starting from 1, so the result is 1 even when every category leaves
        ' column 3 blank (id_curve 0).
        row_max_curve = 1
        For row_category = 1 To row_max_category
            If categorie_troncons(row_category).id_curve > row_max_curve Then row_max_curve = categorie_troncons(row_category).id_curve
        Next
        ' Capped at 3 with a non-critical warning; categories whose id_curve exceeds 3 keep that
        ' value unchanged.
        If row_max_curve > 3 Then
            row_max_curve = 3
            Proc_warning_non_critical_without_termination("Only 1.." & 3 & " time(flow) curves Id autorized in ""links categories""")
        End If

        ' Sized (0..2, 0..row_max_curve), so curve ids 1..row_max_curve index the second dimension
        ' directly.
        ReDim alpha_beta_hour(2, row_max_curve)
        ReDim alpha_beta_day(2, row_max_curve)
    End Sub
End Class
