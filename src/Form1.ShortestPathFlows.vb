' Traces the shortest path of one origin–destination pair backwards through the node potentials
' already computed, flags its links per sub-parent mode, and loads the OD flow onto link totals,
' per-arbo select-link totals and calibration-point totals. For each pair, the flags are cleared,
' then set by the backward trace, then read by the coeff_b adding step. The coeff_a step scales
' the existing totals and coeff_b weights each new OD flow, so a link holding 400 with a = 0.75
' that receives 100 with b = 0.25 ends at 325. The iteration indicators then snapshot the total
' flows and compare them with the previous iteration. All state is shared through Form1 fields:
' the current scenario, matrix, origin and destination rows, and the iteration index.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Clears every per-link, per-sub-mode path flag. The identification step only ever sets flags
    ''' to True, so without this reset between OD pairs, links from earlier paths would still be
    ''' loaded by the adding step.
    ''' </summary>
    Public Sub Reinit_de_la_liste_des_links_du_plus_court_chemin()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = False
            Next
        Next
    End Sub









    Public Sub Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O()

        ''ajout des links apres parcours de O en D

        nombre_de_correspondance_pour_cet_O_D = 0
        ' With more than one allowed mode, the destination may be reached more cheaply in the
        ' second (ending) sub-mode. The strict < means a tie keeps the start sub-mode and no
        ' transfer. Example: potentials 90 in the second mode and 100 in the start mode give 90
        ' and one transfer.
        If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) > 1 Then
            If potentiel_du_row_noeud_depuis_O(row_zone_arrivee, second_sub_mode_de_fin_de_trajet_possible) < potentiel_du_row_noeud_depuis_O(row_zone_arrivee, sub_mode_de_debut_du_trajet) Then
                potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(row_zone_arrivee, second_sub_mode_de_fin_de_trajet_possible)
                nombre_de_correspondance_pour_cet_O_D = 1
            Else
                potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(row_zone_arrivee, sub_mode_de_debut_du_trajet)
                nombre_de_correspondance_pour_cet_O_D = 0
            End If
        Else
            potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(row_zone_arrivee, sub_mode_de_debut_du_trajet)
            nombre_de_correspondance_pour_cet_O_D = 0
        End If

        ' Pairs with no flow to assign are not traced, so their flags stay cleared.
        If flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee) > 0 Then

            noeud_row_en_cours_du_chemin_en_partant_de_la_fin = row_zone_arrivee

            potentiel_row_noeud_en_cours_int = potentiel_de_la_zone_de_destination
            origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False

            ' Runs one backward pass per mode used. With a transfer, pass 1 walks in the ending
            ' sub-mode from the destination until no incoming link fits, which happens at the
            ' transfer node. Pass 2 then continues from that node in the start sub-mode.
            For pipo4 = 1 To nombre_de_correspondance_pour_cet_O_D + 1

                If nombre_de_correspondance_pour_cet_O_D = 0 Then
                    If pipo4 = 1 Then
                        type_sub_parent_i = sub_mode_de_debut_du_trajet
                    End If
                Else
                    If pipo4 = 1 Then
                        type_sub_parent_i = second_sub_mode_de_fin_de_trajet_possible
                    End If
                    If pipo4 = 2 Then
                        type_sub_parent_i = sub_mode_de_debut_du_trajet
                    End If
                End If


                If origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False Then

                    ' When pass 2 starts at a car–transit transfer node, the current potential
                    ' still includes the transfer cost. If it equals the start-mode potential plus
                    ' that cost exactly, the walk resumes from the start-mode potential so that
                    ' link matching below can succeed. Example: start-mode potential 80 and cost
                    ' 10 turn a current potential of 90 into 80.
                    If pipo4 = 2 Then
                        If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                            If noeud_est_correspondance_VP_TC_ou_TC_VP(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, scenario_i) Then
                                pipo_potentiel_avant_correspondance_int = potentiel_du_row_noeud_depuis_O(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, sub_mode_de_debut_du_trajet)
                                If potentiel_row_noeud_en_cours_int = pipo_potentiel_avant_correspondance_int + cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie Then ''' modalite_de_calcul_correspondance
                                    potentiel_row_noeud_en_cours_int = pipo_potentiel_avant_correspondance_int
                                End If
                            End If
                        End If
                    End If


                    ' loop_i counts steps in this pass and is capped by nb_max_loop. Its last
                    ' value is checked afterwards against the path length limit.
                    loop_i = 0
a_i:
                    loop_i = loop_i + 1
                    aucun_link_ajoute_bool = True
                    If origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False Then
                        loop_j = 0
                        link_arrivant_a_ce_noeud_ajoute_bool = False
' Scans the incoming links of the current node one by one, until one is accepted or all pipaf
' links have been tried.
a_j:
                        loop_j = loop_j + 1

                        pipaf = nbre_de_troncons_arrivant_au_row_noeud(noeud_row_en_cours_du_chemin_en_partant_de_la_fin)

                        ' A node with no incoming link cannot be traced further. After the
                        ' warning, loop_j >= 0 ends the scan and the pass stops with no link
                        ' added.
                        If pipaf = 0 Then
                            Proc_warning_non_critical_without_termination("jkhgdfjhgdqfjkgqsjkdfhg")

                        Else

                            row_troncon_en_cours = row_troncons_arrivants_au_row_noeud(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, loop_j)

                            If link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) Then

                                pipo_potentiel_debut_int = potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_troncon_en_cours), type_sub_parent_i)

                                ' Only links whose start node has a lower potential can lie on the
                                ' shortest path. This also keeps the walk from stepping to a node
                                ' of equal potential and circling.
                                If pipo_potentiel_debut_int < potentiel_row_noeud_en_cours_int Then

                                    pipo_cout_troncon_int = cout_generalise_troncon_ds_trafic(row_troncon_en_cours)
                                    ' For a transit parent on a link closed to car and truck
                                    ' traffic, the dedicated-lane cost replaces the traffic cost
                                    ' in the equality test below.
                                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True And (link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = False) Then
                                        pipo_cout_troncon_int = cout_generalise_troncon_TC_site_propre(row_troncon_en_cours)
                                    End If

                                    ' A link is on the path when its start potential plus its cost
                                    ' equals the current potential exactly. For example, 100 + 20
                                    ' = 120 accepts the link and moves to its start node with
                                    ' potential 100. Among equal-cost alternatives, the first
                                    ' incoming link in the list wins.
                                    If pipo_potentiel_debut_int + pipo_cout_troncon_int = potentiel_row_noeud_en_cours_int Then

                                        noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_depart_du_row_link(row_troncon_en_cours)
                                        potentiel_row_noeud_en_cours_int = pipo_potentiel_debut_int

                                        est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_troncon_en_cours, type_sub_parent_i) = True
                                        aucun_link_ajoute_bool = False

                                        link_arrivant_a_ce_noeud_ajoute_bool = True

                                        ' Reaching the origin ends the link scan, the step loop
                                        ' and any remaining pass.
                                        If noeud_row_en_cours_du_chemin_en_partant_de_la_fin = row_zone_depart Then
                                            origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = True
                                        End If

                                    End If

                                End If

                            End If

                        End If
                        If (link_arrivant_a_ce_noeud_ajoute_bool = True) Or (loop_j >= pipaf) Then GoTo a_bout_de_j
                        GoTo a_j
a_bout_de_j:
                    End If
                    ' A pass ends at the origin, when a full scan of the current node found no
                    ' matching link, or after nb_max_loop steps.
                    If (origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = True) Or (aucun_link_ajoute_bool = True) Or (loop_i > nb_max_loop) Then GoTo a_bout_de_i
                    GoTo a_i
a_bout_de_i:
                End If
            Next
        End If

        ' loop_i holds the count of the last pass run. Exceeding the limit is logged as no OD trip
        ' assigned, and the second call writes an empty line.
        If loop_i > longueur_max_chemin_en_links_sans_correspondance_sans_effet Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Length max of path (" & longueur_max_chemin_en_links_sans_correspondance_sans_effet & ") has been reached between the zones " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " and " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " (row " & row_zone_depart & " et " & row_zone_arrivee & ") for matrix " & row_veh_matrice_trips_i & " - No OD trip assigned")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        End If


    End Sub



    '*******************

    Public Sub Redim_redressement_flux()

        ' Sizes the calibration storage: flow per OD at each calibration link, a total per
        ' calibration link, origin and destination totals, a zone-by-zone matrix and a coefficient
        ' per link. ReDim without Preserve discards earlier contents, so this must follow any
        ' change in zone, link or calibration-link counts and precede the reset.
        ReDim link_de_calage_flux_od(row_max_zone, row_max_zone, nombre_total_de_links_de_calage)
        ReDim link_de_calage_flux_tot(nombre_total_de_links_de_calage)
        ReDim matrices_a_caler_input_total_Origine(row_max_zone)
        ReDim matrices_a_caler_input_total_Destination(row_max_zone)
        ReDim matrices_type_veh_input_calee(row_max_zone, row_max_zone)
        ReDim coeff_redressement_du_troncon(row_max_link_dont_connecteurs)

    End Sub

    Public Sub Remise_a_zero_calage_redressement_flux()

        ' Calibration arrays are only reset when calibration is on; otherwise they keep the values
        ' ReDim gave them.
        If avec_recalage = True Then

            For row_i_zone = 1 To row_max_zone
                matrices_a_caler_input_total_Origine(row_i_zone) = 0
                matrices_a_caler_input_total_Destination(row_i_zone) = 0
            Next
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    matrices_type_veh_input_calee(row_i_zone, row_j_zone) = 0
                Next
            Next
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                        link_de_calage_flux_od(row_i_zone, row_j_zone, row_point_de_calage) = 0
                    Next
                Next
            Next
            For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                link_de_calage_flux_tot(row_point_de_calage) = 0
            Next
            ' 1 is the neutral coefficient, which leaves link flows unchanged until it is
            ' recomputed.
            For row_link_i = 1 To row_max_link_dont_connecteurs
                coeff_redressement_du_troncon(row_link_i) = 1
            Next

        End If

    End Sub

    ''' <summary>
    ''' Scales every stored link flow by coeff_a: total vehicles, PCU (uvp) and each sub-mode. This
    ''' covers index 0 and, when arbo files are requested, each arbo slice. Example: coeff_a = 0.75
    ''' turns 400 into 300 before the coeff_b additions.
    ''' </summary>
    Public Sub Maj_debits_reduction_apres_iteration_var_new_coeff_a_1()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            debits_tv_link(scenario_i, 0, row_link_i) = coeff_a_dble * debits_tv_link(scenario_i, 0, row_link_i)
            debits_uvp_link(scenario_i, 0, row_link_i) = coeff_a_dble * debits_uvp_link(scenario_i, 0, row_link_i)
            ' Each array is scaled once per iteration; a sub-class that no matrix uses has 0 flow.
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = coeff_a_dble * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
            Next
            If creer_les_fichiers_arbo_0_1_2 > 0 Then
                For row_arbo_i = 1 To nombre_d_arbo
                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = coeff_a_dble * debits_tv_link(scenario_i, row_arbo_i, row_link_i)
                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = coeff_a_dble * debits_uvp_link(scenario_i, row_arbo_i, row_link_i)
                    For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = coeff_a_dble * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i)
                    Next
                Next
            End If
        Next

        ' Only the matrix being calibrated accumulates per-OD calibration flows, so only it is
        ' scaled. The existence checks skip matrices that are absent.
        If avec_recalage = True Then
            For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True Then
                    If le_fichier_matrice_existe(row_veh_matrice_trips_i) = True Then
                        If row_veh_matrice_trips_i = num_matrice_a_caler Then
                            For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                                For row_zone_depart = 1 To row_max_zone
                                    For row_zone_arrivee = 1 To row_max_zone
                                        link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_point_de_calage) = coeff_a_dble * link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_point_de_calage)
                                    Next
                                Next
                            Next
                        End If
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Must run after the identification step for the same origin row, destination row and matrix.
    ''' It adds the OD flow, weighted by coeff_b, to every link flagged for a sub-mode that the
    ''' matrix allows. Example: flow 50, coeff_b 0.5, coeff_tv 1 and coeff_uvp 2 add 25 vehicles, 50
    ''' PCU and 25 to the sub-mode flow. A link flagged in two sub-modes is added once per sub-mode.
    ''' </summary>
    Public Sub Maj_debits_ajout_apres_chaque_plus_court_chemin_OD_var_new_coeff_b_2()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                    If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = True Then
                        debits_tv_link(scenario_i, 0, row_link_i) = debits_tv_link(scenario_i, 0, row_link_i) + coeff_b_dble * type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee) 'nouvelle methode affectation po
                        debits_uvp_link(scenario_i, 0, row_link_i) = debits_uvp_link(scenario_i, 0, row_link_i) + coeff_b_dble * type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee) 'nouvelle methode affectation po
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) + coeff_b_dble * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee)
                    End If
                End If
            Next
        Next
        ' Loads the select-link slices: arbo slice i gets this OD's flow on the path links, but
        ' only when the arbo's own link is also on the path in the same sub-mode.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            For row_link_i = 1 To row_max_link_dont_connecteurs
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                        If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = True Then
                            For row_arbo_i = 1 To nombre_d_arbo
                                If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_de_l_arbo(row_arbo_i), type_sub_parent_i) = True Then
                                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = debits_tv_link(scenario_i, row_arbo_i, row_link_i) + coeff_b_dble * type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee) 'nouvelle methode affectation po
                                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = debits_uvp_link(scenario_i, row_arbo_i, row_link_i) + coeff_b_dble * type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee) 'nouvelle methode affectation po
                                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) + coeff_b_dble * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End If
        ' Each calibration point records, per OD, the weighted flow passing over its link. The sum
        ' runs over sub-modes, so a point crossed in both modes is counted twice.
        If avec_recalage = True Then

            If row_veh_matrice_trips_i = num_matrice_a_caler Then
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                        For row_point_de_calage = 1 To nombre_total_de_links_de_calage
                            If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_du_point_de_calage(row_point_de_calage), type_sub_parent_i) = True Then
                                link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_point_de_calage) = link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_point_de_calage) + coeff_b_dble * flux_a_affecter_veh_OD(row_zone_depart, row_zone_arrivee)
                            End If
                        Next
                    End If
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stores this iteration's total vehicle flows. From the second iteration on, it compares them
    ''' with the previous iteration over non-connector links, producing a length-weighted mean
    ''' relative change, a length-weighted root-mean-square difference, and the share of links that
    ''' changed by more than 1%.
    ''' </summary>
    Public Sub Sub_indicateurs_convergence_de_l_iteration()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            debits_iteration_tv_link(iteration_i, 0, row_link_i) = debits_tv_link(scenario_i, 0, row_link_i)
        Next

        longueur_tot_plouf = 0
        convergence_diff_relative_km_double = 0 'sum des (val_absolue(|DIFFERENCE|/val_precedente)*longeur_lien)
        convergence_standard_deviation_km_double = 0 'racine de la sum des ((DIFFERENCE)²*longeur_lien)
        percentage_links_traffic_rel_changed_1pc_int = 0

        ' Example: link A is 500 m with flow 200→210 and link B is 1500 m with flow 100→100. The
        ' relative sum is 500 × 0.05 = 25, divided by 2000 gives 0.0125. The squared sum is 500 ×
        ' 100 = 50000, divided by 2000 gives 25, whose square root is 5. Link A changed by 5%, so
        ' one link is counted.
        If iteration_i > 1 Then
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    longueur_tot_plouf += link_1_fixe(row_link_i).longueur_en_m
                    ' Links with no previous flow are skipped in both relative measures, but they
                    ' still add to the squared difference and to the total length.
                    If debits_iteration_tv_link(iteration_i - 1, 0, row_link_i) > 0 Then
                        pipa_dble = 0
                        pipa_dble = debits_iteration_tv_link(iteration_i, 0, row_link_i) - debits_iteration_tv_link(iteration_i - 1, 0, row_link_i)
                        pipa_dble = pipa_dble / debits_iteration_tv_link(iteration_i - 1, 0, row_link_i)
                        pipa_dble = link_1_fixe(row_link_i).longueur_en_m * pipa_dble
                        pipa_dble = Math.Abs(pipa_dble)
                        convergence_diff_relative_km_double = convergence_diff_relative_km_double + pipa_dble
                    End If

                    pipa_dble = 0
                    pipa_dble = debits_iteration_tv_link(iteration_i, 0, row_link_i) - debits_iteration_tv_link(iteration_i - 1, 0, row_link_i)
                    pipa_dble = pipa_dble * pipa_dble
                    pipa_dble = link_1_fixe(row_link_i).longueur_en_m * pipa_dble
                    convergence_standard_deviation_km_double = convergence_standard_deviation_km_double + pipa_dble


                    If debits_iteration_tv_link(iteration_i - 1, 0, row_link_i) > 0 Then
                        pipa_dble = 0
                        pipa_dble = debits_iteration_tv_link(iteration_i, 0, row_link_i) - debits_iteration_tv_link(iteration_i - 1, 0, row_link_i)
                        pipa_dble = pipa_dble / debits_iteration_tv_link(iteration_i - 1, 0, row_link_i)
                        pipa_dble = Math.Abs(pipa_dble)
                        pipa_dble = pipa_dble * 100
                        If pipa_dble > 1 Then                           'ON compte le nbre de links dont la différence relative entre le dernier et l'avant dernier relevé est > 1%
                            percentage_links_traffic_rel_changed_1pc_int = percentage_links_traffic_rel_changed_1pc_int + 1
                        End If
                    End If
                End If

            Next

            If longueur_tot_plouf > 0 Then
                convergence_diff_relative_km_double = convergence_diff_relative_km_double / longueur_tot_plouf
                convergence_standard_deviation_km_double = convergence_standard_deviation_km_double / longueur_tot_plouf
                convergence_standard_deviation_km_double = Math.Sqrt(convergence_standard_deviation_km_double)
            Else
                MsgBox("1 longueur_tot_plouf=0")
            End If
            ' Turns the count into a percentage of non-connector links, rounded by CInt; for
            ' example, 1 link out of 2 gives 50.
            percentage_links_traffic_rel_changed_1pc_int = 100 * percentage_links_traffic_rel_changed_1pc_int
            percentage_links_traffic_rel_changed_1pc_int = CInt(percentage_links_traffic_rel_changed_1pc_int / row_max_des_links_hors_connecteurs)

        End If

    End Sub

End Class
