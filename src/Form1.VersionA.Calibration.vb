' Calibrates one trip matrix against link counts, after a routine that takes the previous
' assignment step's stored share back out of the accumulated link flows and calibration-point OD
' flows. Proc_de_recalage sums, for each calibration point, the flow of every OD pair through it
' and warns when that total drifts from the assigned link flow. It then copies the input matrix
' and adjusts its cells in two greedy phases: single-cell changes first, then transfers between
' pairs of cells. A change is kept only when no counted point's squared deviation from its count
' grows. The result goes through Creer_fichier_matrice_redresse to a semicolon-separated file.
' None of these methods take parameters except the writer, so callers must set scenario_i,
' step_affectation, num_matrice_a_caler and the flow arrays before calling.
Imports System.IO
Imports System.IO.Path

Partial Public Class Form1
    Inherits Form

    'variables propres à ce module

    Public Sub Diminution_a_80pc_des_debits_a_la_fin_de_la_passe_1_a_2()
        ' For each link, subtracts the amount recorded for the previous assignment step (slot
        ' step_affectation - 1) from the scenario's accumulated flows; level 0 is the aggregate
        ' level. Example: a link total of 850 with 200 recorded for that step becomes 650.
        For row_link_i = 1 To row_max_link
            debits_tv_link(scenario_i, 0, row_link_i) = debits_tv_link(scenario_i, 0, row_link_i) - debits_step1_iteration_tv_link(step_affectation - 1, 0, row_link_i)
            debits_uvp_link(scenario_i, 0, row_link_i) = debits_uvp_link(scenario_i, 0, row_link_i) - debits_step1_iteration_uvp_link(step_affectation - 1, 0, row_link_i)
            ' Applies the same subtraction per sub-parent mode; the mode index comes first in the
            ' output array but second in the per-step array.
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) - debits_step1_iteration_mode_veh_output_link(step_affectation - 1, type_sub_parent_i, 0, row_link_i)
            Next
            ' Levels 1 to nombre_d_arbo are corrected only when creer_les_fichiers_arbo_0_1_2 is
            ' positive; otherwise those slices keep the previous step's share.
            If creer_les_fichiers_arbo_0_1_2 > 0 Then
                For row_arbo_i = 1 To nombre_d_arbo
                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = debits_tv_link(scenario_i, row_arbo_i, row_link_i) - debits_step1_iteration_tv_link(step_affectation - 1, row_arbo_i, row_link_i)
                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = debits_uvp_link(scenario_i, row_arbo_i, row_link_i) - debits_step1_iteration_uvp_link(step_affectation - 1, row_arbo_i, row_link_i)
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) - debits_step1_iteration_mode_veh_output_link(step_affectation - 1, type_sub_parent_i, row_arbo_i, row_link_i)
                    Next
                Next
            End If
        Next
        ' Calibration-point OD flows are touched only when recalage is on, and only for matrix
        ' num_matrice_a_caler when that matrix exists.
        If avec_recalage = True Then
            For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                    If num_veh_matrice_trips_i = num_matrice_a_caler Then
                        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                            If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) = True Then
                                ' Uses whatever values row_zone_depart and row_zone_arrivee hold
                                ' at call time, so each call reduces the per-point flows of that
                                ' single OD pair.
                                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                    link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_link_de_calage) = link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_link_de_calage) - link_step1_iteration_de_calage_flux_od(step_affectation - 1, row_zone_depart, row_zone_arrivee, row_link_de_calage)
                                Next
                                ' Leaves the mode loop after the first mode allowed in the matrix,
                                ' so the step amount is subtracted once per call even when several
                                ' modes are allowed; without it, the same amount would be removed
                                ' once per allowed mode.
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole calibration for the matrix selected by num_matrice_a_caler and writes it out.
    ''' It relies on link_de_calage_flux_od already holding, for every OD pair and calibration
    ''' point, the flow that pair sends through that point's link.
    ''' </summary>
    Public Sub Proc_de_recalage()
        If avec_recalage = True Then
            For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                    If num_veh_matrice_trips_i = num_matrice_a_caler Then
                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            ' Totals are rebuilt by summation below, so they must start at zero.
                            link_de_calage_flux_tot(row_link_de_calage) = 0
                        Next

                        ' Adds each OD pair's flow through all calibration points to its origin
                        ' and destination totals. These arrays are not reset here, so the sums
                        ' pile onto whatever they already held.
                        For row_i_zone = 1 To row_max_zone
                            For row_j_zone = 1 To row_max_zone
                                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                    matrices_a_caler_input_total_Origine(row_i_zone) = matrices_a_caler_input_total_Origine(row_i_zone) + link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage)
                                    matrices_a_caler_input_total_Destination(row_j_zone) = matrices_a_caler_input_total_Destination(row_j_zone) + link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage)
                                Next
                            Next
                        Next

                        For row_i_zone = 1 To row_max_zone
                            For row_j_zone = 1 To row_max_zone
                                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                    ' A point's modelled total is the sum over all OD pairs of
                                    ' their flow through it; the two phases below try to bring
                                    ' this total closer to the count.
                                    link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage)
                                Next
                            Next
                        Next

                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            ' Allows one vehicle of difference either way before warning. Example:
                            ' with 101 assigned, a total of 101.8 passes and 102.5 raises a
                            ' non-critical warning; processing continues either way.
                            If link_de_calage_flux_tot(row_link_de_calage) > debits_tv_link(scenario_i, 0, row_link_du_point_de_calage(row_link_de_calage)) + 1 Or link_de_calage_flux_tot(row_link_de_calage) < debits_tv_link(scenario_i, 0, row_link_du_point_de_calage(row_link_de_calage)) - 1 Then
                                Proc_warning_non_critical_without_termination("le flux total du link " & link_1_fixe(row_link_du_point_de_calage(row_link_de_calage)).id_qgis_link & " est " & link_de_calage_flux_tot(row_link_de_calage) & " alors que le flux affecte est " & debits_tv_link(scenario_i, 0, row_link_du_point_de_calage(row_link_de_calage)))
                            End If
                        Next

                        For row_i_zone = 1 To row_max_zone
                            For row_j_zone = 1 To row_max_zone
                                ' Works on a copy, so the input matrix for this mode stays
                                ' unchanged.
                                matrices_type_veh_input_calee(row_i_zone, row_j_zone) = matrices_type_veh_input(num_veh_matrice_trips_i, row_i_zone, row_j_zone)
                            Next
                        Next

                        ' The floor is 0, so off-diagonal zero cells stay zero. Both phases only
                        ' alter cells that are already above 0, so empty cells stay empty unless
                        ' this floor is made positive; diagonal cells are never touched.
                        valeur_od_min_dans_matrice_calee = 0
                        For row_i_zone = 1 To row_max_zone
                            For row_j_zone = 1 To row_max_zone
                                If row_i_zone <> row_j_zone Then
                                    If matrices_type_veh_input(num_veh_matrice_trips_i, row_i_zone, row_j_zone) = 0 Then
                                        matrices_type_veh_input_calee(row_i_zone, row_j_zone) = valeur_od_min_dans_matrice_calee
                                    End If
                                End If
                            Next
                        Next

                        For row_i_zone = 1 To row_max_zone
                            For row_j_zone = 1 To row_max_zone
                                ' Adds the working copy's row and column sums onto the same origin
                                ' and destination totals filled above.
                                matrices_a_caler_input_total_Origine(row_i_zone) = matrices_a_caler_input_total_Origine(row_i_zone) + matrices_type_veh_input_calee(row_i_zone, row_j_zone)
                                matrices_a_caler_input_total_Destination(row_j_zone) = matrices_a_caler_input_total_Destination(row_j_zone) + matrices_type_veh_input_calee(row_i_zone, row_j_zone)
                            Next
                        Next

                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            ' Correction ratio is count over modelled flow, e.g. 120 / 100 = 1.2.
                            ' A point with no count or with zero modelled flow keeps its previous
                            ' ratio.
                            If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 And link_de_calage_flux_tot(row_link_de_calage) > 0 Then
                                coeff_redressement_du_troncon(row_link_de_calage) = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser / link_de_calage_flux_tot(row_link_de_calage)
                            End If
                        Next

                        iteration_nbre_points_de_calage = 5
                        Do
                            For i = 1 To row_max_zone
                                For j = 1 To row_max_zone
                                    If i <> j Then
                                        If matrices_type_veh_input_calee(i, j) > 0 Then
                                            ' Trial 1 lowers the cell by its square root and trial
                                            ' 2 raises it by its square root. Example: a cell of
                                            ' 16 gives coefficients -0.25 and +0.25, i.e. 12 or
                                            ' 20.
                                            For pipo_1 = 1 To 2
                                                valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(i, j))
                                                ' Skips the decrease when the square root is at
                                                ' least the value, i.e. for values of 1 or less.
                                                ' Example: 0.81 has root 0.9 and is skipped, so a
                                                ' decrease never drives a cell to zero or below.
                                                If pipo_1 = 1 And valeur_a_troquer >= matrices_type_veh_input_calee(i, j) Then Continue For
                                                If pipo_1 = 1 Then coeff_d_augmentation_de_l_OD_1 = (-1 * valeur_a_troquer) / matrices_type_veh_input_calee(i, j)
                                                If pipo_1 = 2 Then coeff_d_augmentation_de_l_OD_1 = (valeur_a_troquer) / matrices_type_veh_input_calee(i, j)
                                                nbre_pts_de_calage_concernes_par_l_OD_1 = 0
                                                somme_des_ecarts_au_carre_avant = 0
                                                somme_des_ecarts_au_carre_apres = 0
                                                tous_pts_de_calage_ameliore = True
                                                nbre_pts_de_calage_ameliores = 0
                                                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                                    ' Only points with a positive count, a positive
                                                    ' modelled total and positive flow from this OD pair
                                                    ' take part. The OD pair's flow on the link is taken
                                                    ' to scale with the cell, so the total moves by
                                                    ' coeff times that flow. Example: a flow of 10 with
                                                    ' coeff -0.25 lowers the total by 2.5.
                                                    If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 And link_de_calage_flux_tot(row_link_de_calage) > 0 And link_de_calage_flux_od(i, j, row_link_de_calage) > 0 Then
                                                        nbre_pts_de_calage_concernes_par_l_OD_1 = nbre_pts_de_calage_concernes_par_l_OD_1 + 1
                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                        somme_des_ecarts_au_carre_avant = somme_des_ecarts_au_carre_avant + ecart_avant * ecart_avant
                                                        pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2
                                                        somme_des_ecarts_au_carre_apres = somme_des_ecarts_au_carre_apres + ecart_apres * ecart_apres
                                                        ' An unchanged deviation counts as improved; only a
                                                        ' strictly larger squared deviation vetoes the
                                                        ' change.
                                                        If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                            tous_pts_de_calage_ameliore = False
                                                        Else
                                                            nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                        End If
                                                    End If
                                                Next
                                                ' Turns the sums into mean squared deviations over
                                                ' the points concerned by this OD pair.
                                                somme_des_ecarts_au_carre_avant = somme_des_ecarts_au_carre_avant / nbre_pts_de_calage_concernes_par_l_OD_1
                                                somme_des_ecarts_au_carre_apres = somme_des_ecarts_au_carre_apres / nbre_pts_de_calage_concernes_par_l_OD_1
                                                ' Keeps the change only if no concerned point got
                                                ' worse and the improved-point count matches the
                                                ' current pass (or exceeds 5 in the first pass); an
                                                ' OD pair reaching no counted point is never
                                                ' changed.
                                                If tous_pts_de_calage_ameliore = True And (nbre_pts_de_calage_ameliores = iteration_nbre_points_de_calage Or (iteration_nbre_points_de_calage = 5 And nbre_pts_de_calage_ameliores > 5)) Then
                                                    ' Applies the change to the cell, its per-point
                                                    ' flows and the point totals together, so the next
                                                    ' trial, including trial 2 on this same cell, starts
                                                    ' from the updated state.
                                                    matrices_type_veh_input_calee(i, j) = matrices_type_veh_input_calee(i, j) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                    For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                                        If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 And link_de_calage_flux_tot(row_link_de_calage) > 0 And link_de_calage_flux_od(i, j, row_link_de_calage) > 0 Then
                                                            link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                            link_de_calage_flux_od(i, j, row_link_de_calage) = link_de_calage_flux_od(i, j, row_link_de_calage) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            Next
                            iteration_nbre_points_de_calage = iteration_nbre_points_de_calage - 1
                        Loop While iteration_nbre_points_de_calage >= 1

                        ' Pairwise phase: moves an amount from cell (k,l) to cell (i,j) so the
                        ' matrix total is preserved. Every ordered pair is visited, so each cell
                        ' is tried both as receiver and donor; the work grows with the fourth
                        ' power of the zone count times the number of points.
                        For i = 1 To row_max_zone
                            For j = 1 To row_max_zone
                                If i <> j Then
                                    If matrices_type_veh_input_calee(i, j) > 0 Then
                                        For k = 1 To row_max_zone
                                            For l = 1 To row_max_zone
                                                If k <> l Then
                                                    If matrices_type_veh_input_calee(k, l) > 0 Then
                                                        ' Pairs sharing an origin or a destination zone are
                                                        ' not considered.
                                                        If i <> k And j <> l Then
                                                            ' The amount moved is the smaller of the two square
                                                            ' roots. It is skipped when it is not below the
                                                            ' donor value (donor of 1 or less), which keeps the
                                                            ' donor positive.
                                                            valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(i, j))
                                                            If Math.Sqrt(matrices_type_veh_input_calee(k, l)) < valeur_a_troquer Then valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(k, l))
                                                            If valeur_a_troquer >= matrices_type_veh_input_calee(k, l) Then Continue For
                                                            coeff_d_augmentation_de_l_OD_1 = (valeur_a_troquer) / matrices_type_veh_input_calee(i, j)
                                                            coeff_d_augmentation_de_l_OD_2 = (valeur_a_troquer) / matrices_type_veh_input_calee(k, l)
                                                            nbre_pts_de_calage_concernes_par_l_OD_1 = 0
                                                            nbre_pts_de_calage_concernes_par_l_OD_2 = 0
                                                            tous_pts_de_calage_ameliore = True
                                                            nbre_pts_de_calage_ameliores = 0
                                                            ' Example: receiver 25 and donor 9 give roots 5 and
                                                            ' 3, so the amount is 3; the test values are 28 and
                                                            ' 6, with coeff1 = 0.12 and coeff2 = 1/3.
                                                            matrices_type_veh_input_calee_de_test_OD_1 = matrices_type_veh_input_calee(i, j) * (1 + valeur_a_troquer / matrices_type_veh_input_calee(i, j))
                                                            matrices_type_veh_input_calee_de_test_OD_2 = matrices_type_veh_input_calee(k, l) * (1 - valeur_a_troquer / matrices_type_veh_input_calee(k, l))
                                                            For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                                                ' Three exclusive cases: only the receiver passes
                                                                ' the point, only the donor does, or both do; points
                                                                ' carried by neither OD pair are ignored.
                                                                If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 And link_de_calage_flux_tot(row_link_de_calage) > 0 Then
                                                                    If link_de_calage_flux_od(i, j, row_link_de_calage) > 0 And link_de_calage_flux_od(k, l, row_link_de_calage) = 0 Then
                                                                        nbre_pts_de_calage_concernes_par_l_OD_1 = nbre_pts_de_calage_concernes_par_l_OD_1 + 1
                                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                                        pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2
                                                                        If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                                            tous_pts_de_calage_ameliore = False
                                                                        Else
                                                                            nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                                        End If
                                                                    End If
                                                                    If link_de_calage_flux_od(i, j, row_link_de_calage) = 0 And link_de_calage_flux_od(k, l, row_link_de_calage) > 0 Then
                                                                        nbre_pts_de_calage_concernes_par_l_OD_2 = nbre_pts_de_calage_concernes_par_l_OD_2 + 1
                                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                                        pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)
                                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2
                                                                        If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                                            tous_pts_de_calage_ameliore = False
                                                                        Else
                                                                            nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                                        End If
                                                                    End If
                                                                    If link_de_calage_flux_od(i, j, row_link_de_calage) > 0 And link_de_calage_flux_od(k, l, row_link_de_calage) > 0 Then
                                                                        nbre_pts_de_calage_concernes_par_l_OD_1 = nbre_pts_de_calage_concernes_par_l_OD_1 + 1
                                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                                        pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                                        pipotage_double_2 = pipotage_double_2 - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)
                                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2
                                                                        If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                                            tous_pts_de_calage_ameliore = False
                                                                        Else
                                                                            nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                            ' Accepts the transfer only if no concerned point
                                                            ' got worse and at least three improved.
                                                            If tous_pts_de_calage_ameliore = True And nbre_pts_de_calage_ameliores > 2 Then
                                                                matrices_type_veh_input_calee(i, j) = matrices_type_veh_input_calee_de_test_OD_1
                                                                matrices_type_veh_input_calee(k, l) = matrices_type_veh_input_calee_de_test_OD_2
                                                                ' Multipliers 1 + coeff1 and 1 - coeff2 are both
                                                                ' positive, so positive flows stay positive and
                                                                ' zeros stay zero. The three tests below, evaluated
                                                                ' after each update, therefore still pick only the
                                                                ' case that was scored.
                                                                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                                                    If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 And link_de_calage_flux_tot(row_link_de_calage) > 0 Then
                                                                        If link_de_calage_flux_od(i, j, row_link_de_calage) > 0 And link_de_calage_flux_od(k, l, row_link_de_calage) = 0 Then
                                                                            link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                                            link_de_calage_flux_od(i, j, row_link_de_calage) = link_de_calage_flux_od(i, j, row_link_de_calage) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                                        End If
                                                                        If link_de_calage_flux_od(i, j, row_link_de_calage) = 0 And link_de_calage_flux_od(k, l, row_link_de_calage) > 0 Then
                                                                            link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)
                                                                            link_de_calage_flux_od(k, l, row_link_de_calage) = link_de_calage_flux_od(k, l, row_link_de_calage) * (1 - coeff_d_augmentation_de_l_OD_2)
                                                                        End If
                                                                        If link_de_calage_flux_od(i, j, row_link_de_calage) > 0 And link_de_calage_flux_od(k, l, row_link_de_calage) > 0 Then
                                                                            link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                                            link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)
                                                                            link_de_calage_flux_od(i, j, row_link_de_calage) = link_de_calage_flux_od(i, j, row_link_de_calage) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                                            link_de_calage_flux_od(k, l, row_link_de_calage) = link_de_calage_flux_od(k, l, row_link_de_calage) * (1 - coeff_d_augmentation_de_l_OD_2)
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Next
                                    End If
                                End If
                            Next
                        Next
                        ' Output name joins the root folder, prefix, horizon name, mode name and
                        ' period; one file per calibrated matrix.
                        Creer_fichier_matrice_redresse(dossier_racine_output_matrices_calees & "\" & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & extension_csv)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the working copy matrices_type_veh_input_calee, so it must run after the calibration
    ''' has filled that array.
    ''' </summary>
    Public Sub Creer_fichier_matrice_redresse(fichier As String)
        ' Any existing file is replaced rather than appended to.
        If File.Exists(fichier) Then File.Delete(fichier)

        Dim flux_de_sortie As New System.IO.StreamWriter(fichier)
        ligne_as_string = "0"
        flux_de_sortie.WriteLine(ligne_as_string)
        ' Header line is two empty fields, then a semicolon before each zone node ID, so the first
        ' ID lands in field four. Example: ";;;101;102".
        ligne_as_string = "" + ";" + ";"
        For i = 1 To row_max_zone
            ' Zones not flagged as existing are skipped here and in both loops below, so header
            ' columns and data rows stay aligned.
            If zone_existe_row(i) = True Then
                ligne_as_string = ligne_as_string & ";" & noeud_id_de_la_zone_row_zone(i)
            End If
        Next i
        flux_de_sortie.WriteLine(ligne_as_string)
        ' An empty third line separates the header from the data rows.
        ligne_as_string = ""
        flux_de_sortie.WriteLine(ligne_as_string)
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                ' Each data row is an empty field, the origin node ID and an empty field, so the
                ' values also start in field four. Example: ";101;;0;37".
                ligne_as_string = ";" & noeud_id_de_la_zone_row_zone(row_zone_depart) & ";"
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row(row_zone_arrivee) = True Then
                        ' CInt rounds to the nearest integer with ties to even, so 12.5 gives 12
                        ' and 13.5 gives 14; fractional calibrated values are not kept in the
                        ' file.
                        ligne_as_string = ligne_as_string & ";" & CStr(CInt(matrices_type_veh_input_calee(row_zone_depart, row_zone_arrivee)))
                    End If
                Next row_zone_arrivee
                flux_de_sortie.WriteLine(ligne_as_string)
            End If
        Next row_zone_depart

        ' Close flushes the buffered lines, so the file is complete only after this call.
        flux_de_sortie.Close()
    End Sub

End Class
