Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Modèle trafic"

#Region "Calage"

#Region "outils"


    ''' <summary>
    ''' Acts only on the matrix whose index equals num_matrice_a_caler and that exists; other
    ''' matrices pass through untouched. Results go to matrices_type_veh_input_calee, while the
    ''' input matrix is only read, so the calibrated copy can be compared with or swapped for the
    ''' original by other code.
    ''' </summary>
    Public Sub Proc_de_recalage_apres_ttes_les_iterations()

        ' The row_veh_matrice_trips_i test below means at most one matrix per call does any work.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees

            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then

                If row_veh_matrice_trips_i = num_matrice_a_caler Then

                    '***  réinit de la charge affectée aux links de calage en input
                    For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                        ' Totals must start from zero because the triple loop below rebuilds them
                        ' by summing; without this reset the per-OD flows would be added on top of
                        ' an earlier total.
                        link_de_calage_flux_tot(row_point_de_calage) = 0
                    Next

                    ' Adds every OD's flow on every calibration link into the origin and
                    ' destination totals; these total arrays are only added to in this method,
                    ' never cleared.
                    For row_i_zone = 1 To row_max_zone
                        For row_j_zone = 1 To row_max_zone
                            For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                ' An OD that crosses three calibration links contributes its flow
                                ' three times here, once per link.
                                matrices_a_caler_input_total_Origine(row_i_zone) += link_de_calage_flux_od(row_i_zone, row_j_zone, row_point_de_calage)
                                matrices_a_caler_input_total_Destination(row_j_zone) += link_de_calage_flux_od(row_i_zone, row_j_zone, row_point_de_calage)
                            Next
                        Next
                    Next

                    '*** recalcul des flux affectés aux links de calage en fn des flux input de chaque OD
                    For row_i_zone = 1 To row_max_zone
                        For row_j_zone = 1 To row_max_zone
                            For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                ' A link's total is the sum over all ODs of their share on it,
                                ' e.g. 30 from OD (1,2) plus 20 from OD (3,1) gives 50; the
                                ' single-OD and swap steps below keep this sum in step by adding
                                ' each OD's change.
                                link_de_calage_flux_tot(row_point_de_calage) += link_de_calage_flux_od(row_i_zone, row_j_zone, row_point_de_calage)
                            Next
                        Next
                    Next


                    '*** réinit des flux calés pour obtenir une matrice de telle sorte
                    '*** que seul l'input des OD différents de zéro ne soient modifiés
                    For row_i_zone = 1 To row_max_zone
                        For row_j_zone = 1 To row_max_zone
                            ' Start from the raw input so the adjustments below begin from the
                            ' observed matrix, not from an earlier calibrated copy.
                            matrices_type_veh_input_calee(row_i_zone, row_j_zone) = matrices_type_veh_input(row_veh_matrice_trips_i, row_i_zone, row_j_zone)
                        Next
                    Next
                    ' With this set to 0, empty off-diagonal ODs stay at 0; because every later
                    ' step only alters cells greater than 0, a positive value here would instead
                    ' make those empty ODs adjustable.
                    valeur_od_min_dans_matrice_calee = 0

                    For row_i_zone = 1 To row_max_zone
                        For row_j_zone = 1 To row_max_zone
                            ' Diagonal cells (intrazonal trips) are left as copied from the input.
                            If row_i_zone <> row_j_zone Then
                                If matrices_type_veh_input(row_veh_matrice_trips_i, row_i_zone, row_j_zone) = 0 Then
                                    matrices_type_veh_input_calee(row_i_zone, row_j_zone) = valeur_od_min_dans_matrice_calee
                                End If
                            End If
                        Next
                    Next

                    ' Adds the calibrated matrix's row and column sums onto the same origin and
                    ' destination totals filled earlier in this method.
                    For row_i_zone = 1 To row_max_zone
                        For row_j_zone = 1 To row_max_zone
                            matrices_a_caler_input_total_Origine(row_i_zone) = matrices_a_caler_input_total_Origine(row_i_zone) + matrices_type_veh_input_calee(row_i_zone, row_j_zone)
                            matrices_a_caler_input_total_Destination(row_j_zone) = matrices_a_caler_input_total_Destination(row_j_zone) + matrices_type_veh_input_calee(row_i_zone, row_j_zone)
                        Next
                    Next

                    For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                        ' Only links with a positive count to use take part; a link with no count
                        ' is never scored or updated anywhere in this method.
                        If link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser > 0 Then
                            ' Guards the division: a link with no assigned flow gets no
                            ' coefficient.
                            If link_de_calage_flux_tot(row_point_de_calage) > 0 Then
                                ' Ratio of count to assigned flow, e.g. a count of 600 over an
                                ' assigned 500 gives 1.2.
                                coeff_redressement_du_troncon(row_point_de_calage) = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser / link_de_calage_flux_tot(row_point_de_calage)
                            End If
                        End If

                    Next

                    ' Runs five passes with the required number of improved links going 5, 4, 3,
                    ' 2, 1, so ODs that cross many counted links are changed before ODs that touch
                    ' only one.
                    iteration_nbre_points_de_calage = 5
                    Do


                        'a) Augmentation du flux de chaque OD
                        For i = 1 To row_max_zone
                            For j = 1 To row_max_zone
                                ' Only positive off-diagonal cells are tried, which keeps zero ODs
                                ' at zero and leaves intrazonal cells alone.
                                If i <> j And matrices_type_veh_input_calee(i, j) > 0 Then
                                    '#### for pipo1 = 1 to 2 ==> teste de la diminution du flux sur un OD (pipo1 = 1) et de l'augmentation de celui-çi (pipo1 = 2)
                                    For pipo1 = 1 To 2
                                        ' The step is the square root of the current OD value, so
                                        ' it is relatively small on large ODs: 100 gives a step of
                                        ' 10, i.e. a 10 % change, while 4 gives 2, i.e. 50 %.
                                        valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(i, j))
                                        ' Skips the decrease when the step would reach or pass the
                                        ' value itself, which happens for values up to 1 (sqrt(1)
                                        ' = 1, sqrt(0.25) = 0.5); this stops an OD from being
                                        ' driven to zero or below.
                                        If pipo1 = 1 And valeur_a_troquer >= matrices_type_veh_input_calee(i, j) Then Continue For

                                        If pipo1 = 1 Then
                                            ' Relative change of -step/value, e.g. -10/100 = -0.1,
                                            ' so the OD would become 90.
                                            coeff_d_augmentation_de_l_OD_1 = -1 * valeur_a_troquer / matrices_type_veh_input_calee(i, j)
                                        End If
                                        If pipo1 = 2 Then
                                            ' Relative change of +step/value, e.g. +0.1, so the OD
                                            ' would become 110.
                                            coeff_d_augmentation_de_l_OD_1 = valeur_a_troquer / matrices_type_veh_input_calee(i, j)
                                        End If
                                        ' Counters are reset for every trial, so each decision
                                        ' depends only on the links crossed by this one OD.
                                        nbre_pts_de_calage_concernes_par_l_OD_1 = 0
                                        somme_des_ecarts_au_carre_avant = 0
                                        somme_des_ecarts_au_carre_apres = 0
                                        tous_pts_de_calage_ameliore = True
                                        nbre_pts_de_calage_ameliores = 0
                                        '*** test if flows is improved if we increase the OD flows of i,j
                                        For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                            If link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser > 0 Then
                                                If link_de_calage_flux_tot(row_point_de_calage) > 0 Then
                                                    ' Only links this OD actually uses are scored; its
                                                    ' change cannot move the others.
                                                    If link_de_calage_flux_od(i, j, row_point_de_calage) > 0 Then
                                                        nbre_pts_de_calage_concernes_par_l_OD_1 += 1
                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_point_de_calage)
                                                        somme_des_ecarts_au_carre_avant = somme_des_ecarts_au_carre_avant + ecart_avant * ecart_avant


                                                        ' Projects the link flow assuming the OD's share on
                                                        ' the link scales with the OD value: total 500, OD
                                                        ' share 40, coefficient +0.1 gives 504.
                                                        pipotage_double_2 = link_de_calage_flux_tot(row_point_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_point_de_calage)
                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - pipotage_double_2
                                                        somme_des_ecarts_au_carre_apres = somme_des_ecarts_au_carre_apres + ecart_apres * ecart_apres


                                                        ' A link whose squared gap is unchanged counts as
                                                        ' improved; only a strictly larger gap vetoes the
                                                        ' change.
                                                        If (ecart_apres * ecart_apres) > (ecart_avant * ecart_avant) Then
                                                            tous_pts_de_calage_ameliore = False
                                                        Else
                                                            nbre_pts_de_calage_ameliores += 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' The mean squared gaps before and after are computed over
                                        ' the concerned links but play no part in the decision,
                                        ' which uses the improvement counts only.
                                        somme_des_ecarts_au_carre_avant /= nbre_pts_de_calage_concernes_par_l_OD_1
                                        somme_des_ecarts_au_carre_apres /= nbre_pts_de_calage_concernes_par_l_OD_1

                                        ' Kept only when no concerned link worsens and the number
                                        ' improved equals this pass's target; on the first pass
                                        ' (target 5) ODs that improve more than 5 links are
                                        ' accepted too, so every count from 5 upward is covered.
                                        If tous_pts_de_calage_ameliore = True And (nbre_pts_de_calage_ameliores = iteration_nbre_points_de_calage Or
                                          (iteration_nbre_points_de_calage = 5 And nbre_pts_de_calage_ameliores > 5)) Then


                                            ' Multiplying by (1 + coefficient) applies exactly the
                                            ' step tested, e.g. 100 becomes 90 or 110.
                                            matrices_type_veh_input_calee(i, j) = matrices_type_veh_input_calee(i, j) * (1 + coeff_d_augmentation_de_l_OD_1)

                                            For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                                If link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser > 0 Then
                                                    If link_de_calage_flux_tot(row_point_de_calage) > 0 Then
                                                        If link_de_calage_flux_od(i, j, row_point_de_calage) > 0 Then

                                                            ' The link total is updated with the OD's share
                                                            ' before that share is rescaled on the next line;
                                                            ' doing it the other way round would add the change
                                                            ' measured on the new share.
                                                            link_de_calage_flux_tot(row_point_de_calage) = link_de_calage_flux_tot(row_point_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_point_de_calage)
                                                            ' Rescales the OD's stored share on this link so
                                                            ' later trials in this pass see the changed OD.
                                                            link_de_calage_flux_od(i, j, row_point_de_calage) = link_de_calage_flux_od(i, j, row_point_de_calage) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                        End If
                                                    End If
                                                End If
                                            Next

                                        End If
                                    Next

                                End If
                            Next
                        Next

                        ' Lowers the target so the next pass accepts ODs that improve one link
                        ' fewer.
                        iteration_nbre_points_de_calage -= 1
                    Loop Until iteration_nbre_points_de_calage < 1

                    '*** test if flows is improved if we increase the OD flows of i,j divided by k,l
                    For i = 1 To row_max_zone
                        For j = 1 To row_max_zone
                            ' Outer OD (i,j) is the one that gains trips; inner OD (k,L) gives
                            ' them up, so the matrix total is unchanged by each swap.
                            If i <> j And matrices_type_veh_input_calee(i, j) > 0 Then
                                For k = 1 To row_max_zone
                                    For L = 1 To row_max_zone

                                        If k <> L Then
                                            If matrices_type_veh_input_calee(k, L) > 0 Then
                                                ' Pairs sharing an origin or a destination are never
                                                ' swapped.
                                                If i <> k Then
                                                    If j <> L Then

                                                        valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(i, j))
                                                        ' The amount moved is the smaller of the two square
                                                        ' roots, e.g. OD (i,j) = 100 and OD (k,L) = 49 give
                                                        ' min(10, 7) = 7.
                                                        If Math.Sqrt(matrices_type_veh_input_calee(k, L)) < valeur_a_troquer Then
                                                            valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(k, L))
                                                        End If
                                                        ' Skips when the amount would empty or overdraw the
                                                        ' giving OD, so (k,L) stays positive.
                                                        If valeur_a_troquer >= matrices_type_veh_input_calee(k, L) Then Continue For


                                                        ' Same amount as a relative change on each side:
                                                        ' with 7 moved, 7/100 = 0.07 for (i,j) and 7/49 ≈
                                                        ' 0.143 for (k,L).
                                                        coeff_d_augmentation_de_l_OD_1 = valeur_a_troquer / matrices_type_veh_input_calee(i, j)
                                                        coeff_d_augmentation_de_l_OD_2 = valeur_a_troquer / matrices_type_veh_input_calee(k, L)

                                                        nbre_pts_de_calage_concernes_par_l_OD_1 = 0
                                                        nbre_pts_de_calage_concernes_par_l_OD_2 = 0
                                                        tous_pts_de_calage_ameliore = True
                                                        nbre_pts_de_calage_ameliores = 0

                                                        ' These simplify to value + amount and value -
                                                        ' amount, e.g. 107 and 42 in the example above.
                                                        matrices_type_veh_input_calee_de_test_OD_1 = matrices_type_veh_input_calee(i, j) * (1 + (valeur_a_troquer / matrices_type_veh_input_calee(i, j)))
                                                        matrices_type_veh_input_calee_de_test_OD_2 = matrices_type_veh_input_calee(k, L) * (1 - (valeur_a_troquer / matrices_type_veh_input_calee(k, L)))

                                                        For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                                            If link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser > 0 Then
                                                                If link_de_calage_flux_tot(row_point_de_calage) > 0 Then
                                                                    ' Three exclusive cases per link: used only by
                                                                    ' (i,j), only by (k,L), or by both; links used by
                                                                    ' neither are not scored.
                                                                    If link_de_calage_flux_od(i, j, row_point_de_calage) > 0 And link_de_calage_flux_od(k, L, row_point_de_calage) = 0 Then
                                                                        nbre_pts_de_calage_concernes_par_l_OD_1 += 1
                                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_point_de_calage)
                                                                        pipotage_double_2 = link_de_calage_flux_tot(row_point_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_point_de_calage)
                                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - pipotage_double_2

                                                                        If (ecart_apres * ecart_apres) > (ecart_avant * ecart_avant) Then
                                                                            tous_pts_de_calage_ameliore = False
                                                                        Else
                                                                            nbre_pts_de_calage_ameliores += 1
                                                                        End If

                                                                    End If

                                                                    If link_de_calage_flux_od(i, j, row_point_de_calage) = 0 And link_de_calage_flux_od(k, L, row_point_de_calage) > 0 Then

                                                                        nbre_pts_de_calage_concernes_par_l_OD_2 += 1
                                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_point_de_calage)
                                                                        ' On links used only by the giving OD the projected
                                                                        ' flow drops by that OD's relative cut times its
                                                                        ' share.
                                                                        pipotage_double_2 = link_de_calage_flux_tot(row_point_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, L, row_point_de_calage)
                                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - pipotage_double_2

                                                                        If (ecart_apres * ecart_apres) > (ecart_avant * ecart_avant) Then
                                                                            tous_pts_de_calage_ameliore = False
                                                                        Else
                                                                            nbre_pts_de_calage_ameliores += 1
                                                                        End If
                                                                    End If

                                                                    If link_de_calage_flux_od(i, j, row_point_de_calage) > 0 And link_de_calage_flux_od(k, L, row_point_de_calage) > 0 Then

                                                                        nbre_pts_de_calage_concernes_par_l_OD_1 += 1
                                                                        ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_point_de_calage)
                                                                        pipotage_double_2 = link_de_calage_flux_tot(row_point_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_point_de_calage)
                                                                        ' On links used by both ODs the gain and the loss
                                                                        ' are netted before the gap is compared.
                                                                        pipotage_double_2 -= coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, L, row_point_de_calage)

                                                                        ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser - pipotage_double_2

                                                                        If (ecart_apres * ecart_apres) > (ecart_avant * ecart_avant) Then
                                                                            tous_pts_de_calage_ameliore = False
                                                                        Else
                                                                            nbre_pts_de_calage_ameliores += 1
                                                                        End If

                                                                    End If
                                                                End If
                                                            End If
                                                        Next

                                                        ' Kept only when no scored link worsens and at least
                                                        ' three links improve.
                                                        If tous_pts_de_calage_ameliore = True And nbre_pts_de_calage_ameliores > 2 Then


                                                            matrices_type_veh_input_calee(i, j) = matrices_type_veh_input_calee_de_test_OD_1
                                                            ' Commits the tested values so the next pair sees
                                                            ' the updated matrix.
                                                            matrices_type_veh_input_calee(k, L) = matrices_type_veh_input_calee_de_test_OD_2

                                                            For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                                                If link_2_suite(1, row_link_du_point_de_calage(row_point_de_calage)).comptages_a_utiliser > 0 Then
                                                                    If link_de_calage_flux_tot(row_point_de_calage) > 0 Then
                                                                        ' The three update branches mirror the scoring
                                                                        ' cases; since (1 + coefficient 1) and (1 -
                                                                        ' coefficient 2) are both positive, rescaling keeps
                                                                        ' a positive share positive, so after one branch
                                                                        ' runs the same link cannot match a later one.
                                                                        If link_de_calage_flux_od(i, j, row_point_de_calage) > 0 And link_de_calage_flux_od(k, L, row_point_de_calage) = 0 Then
                                                                            link_de_calage_flux_tot(row_point_de_calage) = link_de_calage_flux_tot(row_point_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_point_de_calage)
                                                                            link_de_calage_flux_od(i, j, row_point_de_calage) = link_de_calage_flux_od(i, j, row_point_de_calage) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                                        End If

                                                                        If link_de_calage_flux_od(i, j, row_point_de_calage) = 0 And link_de_calage_flux_od(k, L, row_point_de_calage) > 0 Then

                                                                            ' Total is reduced before the giving OD's share is
                                                                            ' rescaled, so the cut is measured on the share used
                                                                            ' in the test.
                                                                            link_de_calage_flux_tot(row_point_de_calage) = link_de_calage_flux_tot(row_point_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, L, row_point_de_calage)
                                                                            link_de_calage_flux_od(k, L, row_point_de_calage) = link_de_calage_flux_od(k, L, row_point_de_calage) * (1 - coeff_d_augmentation_de_l_OD_2)
                                                                        End If

                                                                        If link_de_calage_flux_od(i, j, row_point_de_calage) > 0 And link_de_calage_flux_od(k, L, row_point_de_calage) > 0 Then

                                                                            link_de_calage_flux_tot(row_point_de_calage) = link_de_calage_flux_tot(row_point_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_point_de_calage)
                                                                            ' Both changes use the shares before rescaling,
                                                                            ' matching the netted projection made during the
                                                                            ' test.
                                                                            link_de_calage_flux_tot(row_point_de_calage) = link_de_calage_flux_tot(row_point_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, L, row_point_de_calage)

                                                                            link_de_calage_flux_od(i, j, row_point_de_calage) = link_de_calage_flux_od(i, j, row_point_de_calage) * (1 + coeff_d_augmentation_de_l_OD_1)
                                                                            link_de_calage_flux_od(k, L, row_point_de_calage) = link_de_calage_flux_od(k, L, row_point_de_calage) * (1 - coeff_d_augmentation_de_l_OD_2)
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Next

                End If
            End If
        Next

    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Iterative assignment: every iteration recomputes link times, blends old and new flows
    ''' through coeff_a_dble and coeff_b_dble, routes each existing matrix's demand along shortest
    ''' paths, then records the network's total generalized cost. The routines it calls take no
    ''' arguments, so they work from the shared fields that the loops here set, including the
    ''' current matrix, origin and destination indices.
    ''' </summary>
    Public Sub Calcul_affectation()

        For iteration_i = 1 To Nbre_d_iterations_max
            ' Clears every iteration's cost slot, since each slot is filled below by adding.
            cout_total_de_l_iteration_double(iteration_i) = 0
        Next

        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            ' A matrix takes part only when it is flagged as existing and its file exists; the
            ' same double test is repeated in each later loop over matrices.
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True AndAlso le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then
                Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours_ancien_depend_du_type()
            End If
        Next

        ' Post-tested loop: it runs until iteration_i reaches Nbre_d_iterations_max, and there is
        ' no other exit.
        iteration_i = 0
        Do
            iteration_i += 1
            ' Link times are taken from the current total PCU flows before this iteration's routes
            ' are chosen.
            Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s_fn_de_debit_uvp_total()

            If iteration_i = 1 Then
                ' First iteration: a weight of 1 on the new flows and 0 on the old ones, so the
                ' first loading fully replaces whatever was there.
                coeff_a_dble = 0
                coeff_b_dble = 1
            End If
            If iteration_i > 1 Then
                ' Later iterations give the new loading a weight of (1/i)^power and the old flows
                ' the rest; with power 1 at iteration 4, b = 0.25 and a = 0.75, which is a
                ' method-of-successive-averages step.
                coeff_b_dble = (1 / iteration_i) ^ power_weight_of_i
                coeff_a_dble = 1 - coeff_b_dble
            End If

            ' Called once per iteration, after the weights are set and before any path loading.
            Maj_debits_reduction_apres_iteration_var_new_coeff_a_1()

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Iteration n° " & iteration_i)
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Matrices n° : ")

            For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True AndAlso le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(type_input_trips_mode(row_veh_matrice_trips_i).row))
                    Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours_ancien_depend_du_type()

                    For row_zone_depart = 1 To row_max_zone
                        ' Skips missing zones and origins with no trips in this matrix, so the
                        ' shortest-path tree is built only for origins that send flow.
                        If zone_existe_row(row_zone_depart) = True AndAlso matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart) > 0 Then
                            flux_de_la_zone_depart_a_affecter = matrice_somme_veh_de_l_origine(row_veh_matrice_trips_i, row_zone_depart)
                            If flux_de_la_zone_depart_a_affecter > 0 Then
                                ' The node potentials from this origin are computed once and then
                                ' reused for every destination below.
                                Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine()

                                For row_zone_arrivee = 1 To row_max_zone
                                    ' Only positive off-diagonal demand to an existing zone is
                                    ' routed; intrazonal trips are never assigned.
                                    If row_zone_depart <> row_zone_arrivee AndAlso zone_existe_row(row_zone_arrivee) = True AndAlso matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                        ' Stores the OD demand in a shared array for the
                                        ' flow-update routine called below.
                                        flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                                        ' A destination the potentials did not reach is skipped,
                                        ' so its demand is not loaded in this iteration.
                                        If Zone_dest_atteinte() Then
                                            Reinit_de_la_liste_des_links_du_plus_court_chemin()
                                            Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O()
                                            ' Runs once per OD after the path links are listed, so
                                            ' each OD's demand goes onto a single shortest path.
                                            Maj_debits_ajout_apres_chaque_plus_court_chemin_OD_var_new_coeff_b_2()
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "(" & loop_max & ")")
                    ' The counter is reset after being logged, so each matrix reports only its own
                    ' value.
                    loop_max = 0
                End If
            Next

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

            ' Times are recomputed after loading so the cost total below reflects this iteration's
            ' flows.
            Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s_fn_de_debit_uvp_total()

            For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True AndAlso le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then
                    Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours_ancien_depend_du_type()
                    For row_link_i = 1 To row_max_link_dont_connecteurs
                        ' Virtual connectors are excluded from the cost total.
                        If Not link_1_fixe(row_link_i).est_connecteur_virtuel Then
                            ' Each existing matrix adds its own generalized cost per link times
                            ' the same total vehicle flow at arbo 0, so with two matrices every
                            ' link's flow is counted twice, once at each matrix's cost.
                            cout_total_de_l_iteration_double(iteration_i) = cout_total_de_l_iteration_double(iteration_i) + cout_generalise_troncon_ds_trafic(row_link_i) * debits_tv_link(scenario_i, 0, row_link_i)
                        End If
                    Next
                End If
            Next

            Sub_indicateurs_convergence_de_l_iteration()

            If iteration_i = 1 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Total generalized cost of all road vehicles for the iteration : " & Extrait_les_premiers_chiffres_significatifs(4, cout_total_de_l_iteration_double(iteration_i)))
            End If

            ' Guards the percentage against a zero or negative first-iteration cost; the first
            ' iteration is labelled in the log as the empty network.
            If iteration_i > 1 AndAlso cout_total_de_l_iteration_double(1) > 0 Then
                pipa_dble = cout_total_de_l_iteration_double(iteration_i) - cout_total_de_l_iteration_double(1)
                pipa_dble *= 100
                ' Relative change from iteration 1 in percent: a first cost of 1000 and a current
                ' cost of 1150 give (1150 - 1000) × 100 / 1000 = 15, logged as +15 %.
                pipa_dble /= cout_total_de_l_iteration_double(1)
                If iteration_i > 1 Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Total generalized cost of all road vehicles for the iteration : " & Extrait_les_premiers_chiffres_significatifs(4, cout_total_de_l_iteration_double(iteration_i)) & "  - (Total generalized cost of iteration (1) Empty network : " & Extrait_les_premiers_chiffres_significatifs(4, cout_total_de_l_iteration_double(1)) & ")")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Generalized cost variation for all road vehicles with iteration 1 : ")
                    ' Negative values already carry their minus sign, so only positive changes get
                    ' an explicit "+".
                    If pipa_dble > 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "+")
                    End If
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, Tronque_dble_a_x_decimale(2, pipa_dble) & " %")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Links with more than 1% traffic flow diff between previous iteration : " & percentage_links_traffic_rel_changed_1pc_int & " %")
                End If
            End If

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Loop While iteration_i < Nbre_d_iterations_max

        ' Since the loop can only stop at the maximum, this message appears whenever the maximum
        ' is at least 1.
        If iteration_i = Nbre_d_iterations_max Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Termination condition : Number max of iterations (" & Nbre_d_iterations_max & ") reached")
        End If
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " ")

    End Sub


    ''' <summary>
    ''' Rounds every positive assigned flow to a whole number in place: per sub-parent mode, total
    ''' vehicles and PCU for arbo 0, then for arbo 1 to nombre_d_arbo when
    ''' creer_les_fichiers_arbo_0_1_2 is positive. Zero and negative values are left unchanged.
    ''' </summary>
    Public Sub Calcul_unique_arrondi_des_debits_affectes()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) > 0 Then
                    ' Math.Round with no mode rounds halves to the even neighbour, so 2.5 becomes
                    ' 2 and 3.5 becomes 4.
                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i))
                End If
            Next
            If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then
                debits_tv_link(scenario_i, 0, row_link_i) = Math.Round(debits_tv_link(scenario_i, 0, row_link_i))
            End If
            If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then
                debits_uvp_link(scenario_i, 0, row_link_i) = Math.Round(debits_uvp_link(scenario_i, 0, row_link_i))
            End If
        Next

        ' Arbo layers other than 0 are rounded only when their files are requested; otherwise they
        ' keep their fractional values.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            For row_arbo_i = 1 To nombre_d_arbo
                If row_arbo_i > 0 Then
                    For row_link_i = 1 To row_max_link_dont_connecteurs
                        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                            If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) > 0 Then
                                debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i))
                            End If
                        Next
                        If debits_tv_link(scenario_i, row_arbo_i, row_link_i) > 0 Then
                            debits_tv_link(scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_tv_link(scenario_i, row_arbo_i, row_link_i))
                        End If
                        If debits_uvp_link(scenario_i, row_arbo_i, row_link_i) > 0 Then
                            debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_uvp_link(scenario_i, row_arbo_i, row_link_i))
                        End If
                    Next
                End If
            Next
        End If

    End Sub

#End Region

End Class
