' Runs an incremental traffic assignment that loads trip matrices onto the link network. It then
' provides routines that round the assigned link flows, total trips, add link loads onto nodes,
' write a one-line file and compute scenario-wide network indicators. In each assignment pass,
' each matrix and each origin with demand get refreshed link times and generalised costs and a
' slice of demand for every destination. A shortest-path tree is then built from the origin, and
' every reachable destination's path is traced back and loaded. All routines work on class-level
' arrays indexed by the current scenario_i. Several totals are only ever added to, so their
' callers must zero them first.
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Each call assigns one step. On step 1 the whole demand is open to assignment; on later steps
    ''' 80% is treated as already placed and only the remaining 20% is spread.
    ''' </summary>
    Public Sub Calcul_affectation()

        longueur_max_chemin_atteinte = 0

        ' Pre-fills the already-assigned amount for every cell, diagonal included. For a demand of
        ' 100 trips this is 0 on step 1 and 80 on later steps, leaving 100 or 20 to assign.
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                    If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                        If step_affectation = 1 Then flux_deja_affecte_pour_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                        If step_affectation > 1 Then flux_deja_affecte_pour_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0.8 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    End If
                Next
            Next
        Next

        ' Per-matrix remaining totals start from zero here. They then shrink across all iterations
        ' of this call and drive the stop test.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) = 0
        Next

        ' Sums only between distinct existing zones, so intrazonal trips never count as remaining.
        ' With demand 100 this adds 100 on step 1 and 20 on later steps, matching the pre-fill
        ' above.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    If row_zone_depart <> row_zone_arrivee AndAlso zone_existe_row(row_zone_arrivee) = True Then
                        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                                If step_affectation = 1 Then total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) = total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) + matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                                If step_affectation > 1 Then total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) = total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) + 0.2 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' pipa_dble gathers the remaining totals of every existing matrix into one figure for the
        ' early exit and the first log line.
        pipa_dble = 0
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                pipa_dble = pipa_dble + total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i)
            End If
        Next
        ' With nothing to assign the call returns before any iteration, so no iteration or
        ' termination message is logged.
        If pipa_dble <= 0 Then Exit Sub

        iteration_i = 0

        Do

            iteration_i = iteration_i + 1

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Iteration n° " & iteration_i)

            ' The loop-level remaining total is only computed at the end of a pass, so the first
            ' pass reports the figure gathered before the loop instead.
            If iteration_i = 1 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    -     Trips remaining to assign : " & Math.Round(pipa_dble))
            Else
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    -     Trips remaining to assign : " & Math.Round(flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations))
            End If

            ' Rebuilt from zero in every pass by adding each matrix's remaining total after its
            ' origins are processed.
            flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations = 0

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Matrices n° : ")

            For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                ' A matrix is assigned only when it is flagged as existing and its file was found;
                ' otherwise it adds nothing to the stop total.
                If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True AndAlso le_fichier_matrice_existe(num_veh_matrice_trips_i) = True Then

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(type_input_trips_mode(num_veh_matrice_trips_i).row))

                    For row_zone_depart = 1 To row_max_zone
                        ' Origins whose row sum is zero are skipped entirely, so they get neither
                        ' a cost refresh nor a tree build.
                        If zone_existe_row(row_zone_depart) = True AndAlso matrice_somme_veh_de_chaque_origine(num_veh_matrice_trips_i, row_zone_depart) > 0 Then

                            ' Both cost routines run again for every origin, just before that
                            ' origin's tree is built at
                            ' Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine.
                            Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s()
                            Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours()

                            For row_zone_arrivee = 1 To row_max_zone
                                If row_zone_depart <> row_zone_arrivee AndAlso zone_existe_row(row_zone_arrivee) = True AndAlso matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then 'zone_existe_row stipule quelles zones ont été répertoriées avec des flux dans les matrices input

                                    ' Remaining demand for this pair: total demand minus what
                                    ' earlier iterations, or the step pre-fill, already placed.
                                    flux_restant_a_affecter_pour_l_OD = matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) - flux_deja_affecte_pour_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)

                                    ' Cleared for each pair so a pair with nothing left
                                    ' contributes zero to the sums below and fails the
                                    ' positive-slice test before path loading.
                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0

                                    If flux_restant_a_affecter_pour_l_OD > 0 Then 'il reste à affecter du flux pour l'OD actuel
                                        If step_affectation = 1 Then
                                            ' Procedure 1 places all remaining demand in one pass,
                                            ' so each pair is loaded on a single path.
                                            If choix_procedure = 1 Then
                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                            End If

                                            ' Procedure 2 places 30% in passes 1 and 2 and 20% in
                                            ' pass 3, then the remainder. For a demand of 100 that
                                            ' gives 30, 30, 20 and finally 20.
                                            If choix_procedure = 2 Then
                                                If iteration_i >= 1 And iteration_i < 3 Then
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0.3 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)      'iterations n° 1 et 2                    affecte 30%
                                                End If
                                                If iteration_i >= 3 And iteration_i < 4 Then
                                                    ' When the 20% slice is not above the minimum block,
                                                    ' the whole remainder goes at once rather than a
                                                    ' small piece.
                                                    If 0.2 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > block_de_flux_OD_min_a_affecter Then
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0.2 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)    'iteration n° 3                          affecte 20%
                                                    Else
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                    End If
                                                End If
                                                If iteration_i >= 4 Then
                                                    If flux_restant_a_affecter_pour_l_OD > 0 Then
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD    'selon condition
                                                    End If
                                                End If
                                            End If

                                            ' Procedure 3 spreads demand in shrinking slices: 10%
                                            ' in passes 1–7, 5% in 8–11, 2% in 12–15, 1% in 16 and
                                            ' the rest from 17. A demand of 1000 with a block of 5
                                            ' is placed as 700, then 900, 980, 990 and 1000.
                                            If choix_procedure = 3 Then
                                                ' A remainder at or below the minimum block is
                                                ' always placed whole, whatever the pass number.
                                                If flux_restant_a_affecter_pour_l_OD <= block_de_flux_OD_min_a_affecter Then
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                Else
                                                    If iteration_i >= 1 And iteration_i < 8 Then
                                                        ' Each slice is compared with the minimum block; if
                                                        ' it is too small, the pair's whole remainder is
                                                        ' placed in this pass instead.
                                                        If matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10    'iterations n° 1    à 7 incluse    affecte 10%
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 8 And iteration_i < 12 Then
                                                        If matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20    'iterations n° 8   à 11 incluse    affecte ~ 5%
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 12 And iteration_i < 16 Then
                                                        If matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50    'iterations n° 12  à 15 incluse    affecte ~ 2%
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 16 And iteration_i < 17 Then
                                                        If matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100   'iteration n° 16                        affecte ~ 1%
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 17 Then
                                                        If flux_restant_a_affecter_pour_l_OD > 0 Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD    'selon condition
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' Procedure 4 places 20% in passes 1–4 and 10% in pass
                                            ' 5, then the remainder from pass 6. A demand of 100
                                            ' goes 20, 40, 60, 80, 90, 100.
                                            If choix_procedure = 4 Then
                                                If iteration_i >= 1 And iteration_i < 5 Then    'iterations  1   à 4
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0.2 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)    'affecte  20%
                                                End If
                                                If iteration_i >= 5 And iteration_i < 6 Then    'iteration n° 5
                                                    If 0.1 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > block_de_flux_OD_min_a_affecter Then
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0.1 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                                                    Else
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                    End If
                                                End If
                                                If iteration_i >= 6 Then
                                                    If flux_restant_a_affecter_pour_l_OD > 0 Then
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD    'selon condition
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Later steps only have the last 20% of demand to place.
                                        ' They put in 5% of demand in passes 1–3 and the last 5%
                                        ' in pass 4, unless the remainder is already at or below
                                        ' the minimum block.
                                        If step_affectation > 1 Then
                                            If flux_restant_a_affecter_pour_l_OD <= block_de_flux_OD_min_a_affecter Then
                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                            Else
                                                If iteration_i >= 1 And iteration_i < 4 Then
                                                    If 0.05 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > block_de_flux_OD_min_a_affecter Then
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0.05 * matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)  'iterations n° 1 à 3  affecte 5%
                                                    Else
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                    End If
                                                End If
                                                If iteration_i >= 4 Then
                                                    If flux_restant_a_affecter_pour_l_OD > 0 Then
                                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD    'selon condition
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' The slice counts as assigned here whether or not a path to
                                    ' the destination is later found.
                                    flux_deja_affecte_pour_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = flux_deja_affecte_pour_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)

                                End If
                            Next row_zone_arrivee

                            ' A second sweep over the same pairs totals this origin's slices. It
                            ' also takes them off the matrix's remaining total, which can only
                            ' shrink during the call.
                            flux_de_la_zone_depart_a_affecter = 0
                            For row_zone_arrivee = 1 To row_max_zone
                                If row_zone_depart <> row_zone_arrivee AndAlso zone_existe_row(row_zone_arrivee) = True AndAlso matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                    total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) = total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i) - flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    flux_de_la_zone_depart_a_affecter = flux_de_la_zone_depart_a_affecter + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                End If
                            Next row_zone_arrivee

                            ' An origin whose slices are all zero in this pass skips the costly
                            ' tree build.
                            If flux_de_la_zone_depart_a_affecter > 0 Then

                                Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine() 'Long_process_en_s.

                                For row_zone_arrivee = 1 To row_max_zone
                                    ' Only pairs that received a positive slice in this pass are
                                    ' loaded.
                                    If row_zone_depart <> row_zone_arrivee AndAlso zone_existe_row(row_zone_arrivee) = True AndAlso matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 AndAlso flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) > 0 Then

                                        ' Destinations the tree did not reach get no link flow,
                                        ' though their slice was already counted as assigned
                                        ' above.
                                        If zone_dest_atteinte() = True Then
                                            ' The order matters: the link list is cleared, the
                                            ' path is traced back from destination to origin, and
                                            ' only then are the slice flows added to those links.
                                            Reinit_de_la_liste_des_links_du_plus_court_chemin()
                                            Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O()
                                            Mise_a_jour_debits_apres_chaque_plus_court_chemin_OD()
                                        End If

                                    End If
                                Next row_zone_arrivee

                            End If

                        End If
                    Next row_zone_depart

                    ' Each matrix's remaining total after this pass feeds the loop's stop test.
                    flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations = flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations + total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_veh_matrice_trips_i)

                    ' loop_max is shown in brackets after the matrix number and then zeroed, so
                    ' each matrix reports its own value.
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "(" & loop_max & ")")

                    loop_max = 0
                End If
            Next num_veh_matrice_trips_i


            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

        Loop While iteration_i <= Nbre_d_iterations_max_each_step And flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations > 0.1

        ' The loop repeats while the pass count is at or below the maximum and more than 0.1 trips
        ' remain. Because the counter is raised before the test, a maximum of 3 allows up to four
        ' passes. A leftover above 0.1 therefore means the pass limit ended the loop.
        If flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations > 0.1 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Termination condition : Number max of iterations reached")
        Else
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Termination condition : Trips totally assigned")
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " ")

    End Sub 'Calcul_affectation()


    ''' <summary>
    ''' Rounds every positive link flow of the current scenario to a whole number. This covers flows
    ''' by sub-parent mode, total vehicles and uvp for tree level 0, and for levels 1 to
    ''' nombre_d_arbo when that output is enabled.
    ''' </summary>
    Public Sub Calcul_unique_arrondi_des_debits_affectes()

        For row_link_i = 1 To row_max_link
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                ' Zero and negative flows are left as they are. Math.Round rounds halves to even
                ' by default, so 2.5 becomes 2 and 3.5 becomes 4.
                If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) > 0 Then debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i))
            Next type_sub_parent_i

            If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then debits_tv_link(scenario_i, 0, row_link_i) = Math.Round(debits_tv_link(scenario_i, 0, row_link_i))
            If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then debits_uvp_link(scenario_i, 0, row_link_i) = Math.Round(debits_uvp_link(scenario_i, 0, row_link_i))

        Next row_link_i

        ' Levels above 0 are rounded only when creer_les_fichiers_arbo_0_1_2 is positive;
        ' otherwise only level 0 changes.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            For row_arbo_i = 1 To nombre_d_arbo
                If row_arbo_i > 0 Then

                    For row_link_i = 1 To row_max_link
                        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                            If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) > 0 Then debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i))
                        Next type_sub_parent_i

                        If debits_tv_link(scenario_i, row_arbo_i, row_link_i) > 0 Then debits_tv_link(scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_tv_link(scenario_i, row_arbo_i, row_link_i))
                        If debits_uvp_link(scenario_i, row_arbo_i, row_link_i) > 0 Then debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_uvp_link(scenario_i, row_arbo_i, row_link_i))

                    Next row_link_i

                End If
            Next row_arbo_i
        End If

    End Sub 'Calcul_unique_arrondi_des_debits_affectes()


    Public Sub Enregistrement_nombre_de_trajet_total_du_scenario()

        ' Resets the scenario total, then adds the allowed-zone sum of each existing matrix, with
        ' no mode weighting.
        nbre_trajets_tv(scenario_i) = 0

        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                nbre_trajets_tv(scenario_i) = nbre_trajets_tv(scenario_i) + somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i)
            End If
        Next

    End Sub 'Enregistrement_nombre_de_trajet_total_du_scenario()


    ''' <summary>
    ''' Adds each open link's level-0 uvp flow to the charge of the node the link arrives at. It
    ''' adds to the current charge without resetting, so repeated calls keep adding.
    ''' </summary>
    Public Sub Mise_a_jour_charge_des_noeuds()

        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' Every node is scanned for each open link, but only the node matching the link's
                ' arrival node receives its flow.
                For row_i_noeud = 1 To row_max_noeud
                    If noeud(row_i_noeud).noeud_existe = True Then
                        If row_i_noeud = noeud_row_arrivee_du_row_link(i) Then charge_row_noeud(row_i_noeud, scenario_i) = charge_row_noeud(row_i_noeud, scenario_i) + debits_uvp_link(scenario_i, 0, i)
                    End If
                Next row_i_noeud
            End If
        Next i

    End Sub 'Mise_a_jour_charge_des_noeuds()


    ''' <summary>
    ''' Deletes any existing file at the path and writes a file holding a single empty line.
    ''' </summary>
    Public Sub Fichier_duree_1_scenario_ne_sert_pas(ByVal fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        Dim objWriter_fichier_B3 As New System.IO.StreamWriter(fichier)
        objWriter_fichier_B3.WriteLine("")
        objWriter_fichier_B3.Close()

    End Sub 'Fichier_duree_1_scenario_ne_sert_pas(ByVal fichier as String)


    ''' <summary>
    ''' Accumulates scenario indicators: trip counts, network lengths, vehicle-km, vehicle-hours and
    ''' usage indices. None of these totals is reset here, so they must be zero before the call.
    ''' </summary>
    Public Sub Calcul_indicateurs_globaux_base_pour_le_scenario()

        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                    ' A matrix adds its trips to every sub-parent mode allowed in it. The
                    ' total-vehicle and uvp counts are weighted by each mode's coefficients, so a
                    ' coefficient of 2 counts each trip twice in uvp.
                    If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) = True Then

                        nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) = nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) + somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i)
                        nbre_trajets_tv(scenario_i) = nbre_trajets_tv(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i)
                        nbre_trajets_uvp(scenario_i) = nbre_trajets_uvp(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i)

                    End If
                End If
            Next num_veh_matrice_trips_i
        Next type_sub_parent_i


        'Long_voies_reseau------------------------------------------------------------------------------------------------------
        For row_link_i = 1 To row_max_link
            ' Virtual connector links are left out of every length and distance figure. Lengths
            ' are summed in metres and converted to km after the loop.
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                longueur_voies_reseau_en_km(scenario_i) = longueur_voies_reseau_en_km(scenario_i) + link_1_fixe(row_link_i).longueur_reelle_en_m
                ' Lane and band lengths add the same link length, so both end up equal here.
                longueur_bandes_reseau_en_km(scenario_i) = longueur_bandes_reseau_en_km(scenario_i) + link_1_fixe(row_link_i).longueur_reelle_en_m

                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) = True Then
                        longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) = longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) + link_1_fixe(row_link_i).longueur_reelle_en_m
                    End If
                Next type_sub_parent_i
            End If
        Next row_link_i

        longueur_voies_reseau_en_km(scenario_i) = longueur_voies_reseau_en_km(scenario_i) / 1000
        longueur_bandes_reseau_en_km(scenario_i) = longueur_bandes_reseau_en_km(scenario_i) / 1000

        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) = longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) / 1000
        Next type_sub_parent_i



        'dist_tot_parcourue-----------------------------------------------------------------------------------------------------
        For row_link_i = 1 To row_max_link
            ' Each open mode on a real link adds its flow times the loaded travel time, giving
            ' vehicle-seconds. It also adds flow times length, giving vehicle-metres. For example,
            ' 200 vehicles on a 500 m link add 100000, which is 100 vehicle-km after the division
            ' below.
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then

                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) = True Then

                        temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) = temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) + link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) = dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) + link_1_fixe(row_link_i).longueur_reelle_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        dist_totale_parcourue_en_km_TV(scenario_i) = dist_totale_parcourue_en_km_TV(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * link_1_fixe(row_link_i).longueur_reelle_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        dist_totale_parcourue_en_km_uvp(scenario_i) = dist_totale_parcourue_en_km_uvp(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * link_1_fixe(row_link_i).longueur_reelle_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)

                    End If
                Next type_sub_parent_i
            End If
        Next row_link_i

        ' Dividing the vehicle-metre sums by 1000 gives vehicle-km for each mode and for the
        ' weighted totals.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) = dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) / 1000
        Next type_sub_parent_i
        dist_totale_parcourue_en_km_TV(scenario_i) = dist_totale_parcourue_en_km_TV(scenario_i) / 1000
        dist_totale_parcourue_en_km_uvp(scenario_i) = dist_totale_parcourue_en_km_uvp(scenario_i) / 1000


        'temps_total_parcouru--------------------------------------------------------------------------------------------------
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ' Vehicle-seconds divided by 3600 give vehicle-hours. The per-mode totals in seconds
            ' are kept unchanged alongside.
            temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i) = temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) / 3600
        Next type_sub_parent_i

        'Calcul des IK : Indice de Kilométré parcouru----------------------------------------------------------------------------
        If longueur_voies_reseau_en_km(scenario_i) > 0 Then IK_voie(scenario_i) = CInt(dist_totale_parcourue_en_km_TV(scenario_i) / longueur_voies_reseau_en_km(scenario_i))

        ' Each index is vehicle-km per km of network, rounded by CInt; for example, 12000
        ' vehicle-km over 40 km gives 300. A zero network length leaves the index untouched.
        If longueur_bandes_reseau_en_km(scenario_i) > 0 Then IK_bande(scenario_i) = CInt(dist_totale_parcourue_en_km_TV(scenario_i) / longueur_bandes_reseau_en_km(scenario_i))

    End Sub 'Calcul_indicateurs_globaux_base_pour_le_scenario()

End Class 'Partial Public Class Form1
