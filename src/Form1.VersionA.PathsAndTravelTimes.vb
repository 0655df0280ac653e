' Checks which zones can reach which on the road network, warns about trip demand that has no
' route, and turns link loads into congested travel times, link generalized costs and a total cost
' per scenario. The reachability search fills existence_chemin_od and
' longueur_min_chemin_od_a_vide, which Recalcul_des_matrices_utiles_a_refaire then reads to report
' flows with no path. For the scenario in scenario_i, link times come from free-flow times scaled
' by the load curve of Allongement_tps_parcours_trafic_fn_charge_en_s, costs are derived from
' those times for the trip type in num_veh_matrice_trips_i, and the total weights road costs by
' link flows. Apart from the load-curve function, the methods take no arguments and share state
' through form fields, loop counters included, so times must be computed before costs and costs
' before the total.
Partial Public Class Form1
    Inherits Form



    ''' <summary>
    ''' Finds reachability by repeated passes over the link list rather than by a cost-based
    ''' shortest path. For each qualifying matrix it rebuilds existence_chemin_od and
    ''' longueur_min_chemin_od_a_vide for every scenario. It then logs the longest pass count found,
    ''' the unreachable pairs that carry demand, and the longest stored length among pairs with
    ''' demand.
    ''' </summary>
    Public Sub Calcul_existence_des_chemins_entre_zones_pour_VL_pour_le_moment_a_refaire()

        ' The arrays are reset for each qualifying matrix, and only the warnings depend on the
        ' matrix. The result left behind is therefore the one built for the last VL or combined
        ' VL/TC matrix.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If Me.type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe _
            AndAlso (Me.type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_VL _
            Or Me.type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC) Then

                ' These maximum trackers are reset once per matrix, not once per scenario, so the
                ' logged maximum covers all scenarios together.
                longueur_max_chemin_min_entre_zones_A_B = 0
                longueur_max_chemin_min_de_zone_A = 0
                longueur_max_chemin_min_vers_zone_B = 0
                ' The default length is longueur_max_chemin_parametre. A pair keeps that value
                ' unless a path is found within fewer passes.
                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        For row_zone_arrivee = 1 To row_max_zone
                            existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False
                            Me.longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) = longueur_max_chemin_parametre
                        Next
                    Next
                Next
                ' Reachability is propagated from one origin zone's node at a time.
                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            ' The reached flags are cleared only once per origin. They accumulate
                            ' across that origin's destinations, so a destination already reached
                            ' during an earlier search exits after one pass, with loop_i = 1.
                            For Me.row_i_noeud = 1 To row_max_noeud
                                Me.noeud_row_xx_atteint(Me.row_i_noeud) = False
                            Next
                            Me.noeud_row_xx_atteint(Me.noeud_row_de_la_zone_row_zone(row_zone_depart)) = True
                            For row_zone_arrivee = 1 To row_max_zone
                                ' The diagonal is skipped, so existence_chemin_od stays False and
                                ' the length stays at the default for same-zone pairs.
                                If row_zone_depart <> row_zone_arrivee AndAlso zone_existe_row(row_zone_arrivee) Then
                                    'deja on consideree que les trajets entre zones autre que depart et arrivee sont secondaires et on ne prend pas en compte le cas ou zone depart =arrivee
                                    loop_i = 0
                                    ' Each pass marks the end node of every open VL/PL link whose
                                    ' start node is already reached. Links are taken in row order,
                                    ' so one pass can extend a chain over several links. loop_i
                                    ' counts passes, not links.
                                    Do
                                        loop_i = loop_i + 1
                                        If Not Me.noeud_row_xx_atteint(Me.noeud_row_de_la_zone_row_zone(row_zone_arrivee)) Then
                                            For Me.row_link_i = 1 To Me.row_max_link
                                                If Me.link_2_suite(scenario_i, Me.row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL _
                                                AndAlso Me.noeud_row_xx_atteint(Me.noeud_row_depart_du_row_link(Me.row_link_i)) Then
                                                    Me.noeud_row_xx_atteint(Me.noeud_row_arrivee_du_row_link(Me.row_link_i)) = True
                                                End If
                                            Next
                                        End If

                                        ' With longueur_max_chemin_parametre = 50, a pair with
                                        ' demand still unreached logs a warning when loop_i = 80.
                                        ' The loop then stops at loop_i = 82, because the exit
                                        ' test is loop_i > 81.
                                        If loop_i = longueur_max_chemin_parametre + 30 Then
                                            If matrices_type_veh_input(Me.num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Path length (number of links) VL beetwen nodes : " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_depart)) _
                                                                                           + " et " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_arrivee)) + " = " + CStr(loop_i))
                                            End If
                                        End If
                                    Loop While Not (Me.noeud_row_xx_atteint(Me.noeud_row_de_la_zone_row_zone(row_zone_arrivee)) _
                                                Or loop_i > longueur_max_chemin_parametre + 31)
                                    ' A length is stored only when strictly below the parameter.
                                    ' With a parameter of 50, 49 passes is kept, while 50 or more
                                    ' leaves the default even if the destination was reached.
                                    If loop_i < longueur_max_chemin_parametre Then
                                        If Me.noeud_row_xx_atteint(Me.noeud_row_de_la_zone_row_zone(row_zone_arrivee)) Then
                                            Me.longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) = loop_i
                                        End If
                                    End If
                                    ' Unreachable pairs also compete here with their final count
                                    ' of parameter + 32. The logged maximum can therefore exceed
                                    ' the allowed length.
                                    If loop_i > longueur_max_chemin_min_entre_zones_A_B Then
                                        longueur_max_chemin_min_entre_zones_A_B = loop_i
                                        longueur_max_chemin_min_de_zone_A = Me.noeud_id_de_la_zone_row_zone(row_zone_depart)
                                        longueur_max_chemin_min_vers_zone_B = Me.noeud_id_de_la_zone_row_zone(row_zone_arrivee)
                                    End If
                                    ' Existence depends only on the destination being reached, not
                                    ' on the pass limit. A pair can be marked reachable while its
                                    ' stored length stays at the default.
                                    If Me.noeud_row_xx_atteint(Me.noeud_row_de_la_zone_row_zone(row_zone_arrivee)) Then
                                        Me.existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = True
                                    End If

                                End If
                            Next
                        End If
                    Next
                Next
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Max des longueurs de chemins VL min (sans tenir compte des couts des troncons) : " + CStr(longueur_max_chemin_min_entre_zones_A_B) _
                            + " troncons entre les zones " + CStr(longueur_max_chemin_min_de_zone_A) + " et " + CStr(Me.longueur_max_chemin_min_vers_zone_B) + " (sur " _
                            + CStr(longueur_max_chemin_parametre) + " autorisés)")
                ' The reports below run per scenario and look only at pairs whose trip count in
                ' the current matrix is positive.
                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If zone_existe_row(row_zone_arrivee) AndAlso row_zone_depart <> row_zone_arrivee Then
                                    If Not Me.existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                        If Me.matrices_type_veh_input(Me.num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Pas de chemin entre noeud/zone " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_depart)) _
                                                                                       + " et " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_arrivee)))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    pipouf_dble = 0
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If zone_existe_row(row_zone_arrivee) AndAlso row_zone_depart <> row_zone_arrivee Then
                                    If pipouf_dble < Me.longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                        If Me.matrices_type_veh_input(Me.num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            pipouf_dble = Me.longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "pipouf - length_min_path_od " + CStr(pipouf_dble))
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If zone_existe_row(row_zone_arrivee) AndAlso row_zone_depart <> row_zone_arrivee Then
                                    If pipouf_dble = Me.longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                        If Me.matrices_type_veh_input(Me.num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "pipouf - length_min_path_od " + CStr(pipouf_dble) _
                                                + " entre zones " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_depart)) + " et " _
                                                + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_arrivee)))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next

            End If
        Next
    End Sub
    ''' <summary>
    ''' Compares every existing trip matrix, whatever its type, against the reachability left by the
    ''' path search. It logs each positive flow whose origin and destination are not connected.
    ''' </summary>
    Public Sub Recalcul_des_matrices_utiles_a_refaire()
        'on verifie - si on utilise une matrice input de voitures : que les du_trajet od en VL en fonction du scenario présentent un chemin possible (sans tenir compte de cout)

        For Me.num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If Me.type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe Then
                For Me.scenario_i = 1 To nbre_de_scenarios
                    For Me.row_zone_depart = 1 To Me.row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            For Me.row_zone_arrivee = 1 To Me.row_max_zone
                                If zone_existe_row(row_zone_arrivee) AndAlso row_zone_depart <> row_zone_arrivee Then
                                    ' Diagonal pairs are skipped, since existence_chemin_od is
                                    ' never True on the diagonal. Every
                                    ' existing matrix is checked, whatever its type, against
                                    ' existence_chemin_od as last filled.
                                    If Not Me.existence_chemin_od(Me.scenario_i, row_zone_depart, row_zone_arrivee) Then
                                        If Me.matrices_type_veh_input(Me.num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            ' The scenario and vehicle prefixes pass False as the
                                            ' third argument, while the warning that follows
                                            ' passes True.
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "scenar " + CStr(Me.scenario_i) + " ")
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "veh " + CStr(Me.num_veh_matrice_trips_i) + " ")
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - flux entre noeud/zone " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_depart)) _
                                                                                       + " et " + CStr(Me.noeud_id_de_la_zone_row_zone(row_zone_arrivee)) _
                                                                                       + " : " + CStr(Me.matrices_type_veh_input(Me.num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)) _
                                                                                       + " mais pas de chemin")
                                        End If
                                    End If

                                End If
                            Next
                        End If

                    Next
                Next
            End If
        Next
        ' This loop selects matrices that exist and are VL-only, and the block body is empty.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If Me.type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe _
            AndAlso Me.type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_VL Then
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a dimensionless multiplier of the free-flow time, not a time in seconds: 1 +
    ''' proportionalite * x^e / (decalage^e + x^e) + coeff_multiplicateur * x, where x is the load
    ''' ratio. Road type 1 uses slightly lower exponents and higher offsets than the other type.
    ''' </summary>
    Public Function Allongement_tps_parcours_trafic_fn_charge_en_s(ByVal mon_type_de_route_local As Integer, ByVal ma_charge_locale As Double) As Double

        'comptage dans les couts au temps de parcours => autres surcouts ajoutés au cout du tronçon
        If mon_type_de_route_local = 1 Then
            ' The curve parameters are form fields. A period value other than 1 to 4 leaves them
            ' as set by an earlier call.
            If choix_periode_jour_as_byte = 1 Or Me.choix_periode_jour_as_byte = 2 Then

                courbure_exposant = 4.8
                ' The net exponent for road type 1 is 4.7 in periods 1 and 2, and 3.9 in periods 3
                ' and 4.
                courbure_exposant = courbure_exposant - 0.1
                decalage = 1.55
                proportionalite = 9
                coeff_multiplicateur = 0.2
            End If
            If Me.choix_periode_jour_as_byte = 3 Or Me.choix_periode_jour_as_byte = 4 Then

                courbure_exposant = 4
                courbure_exposant = courbure_exposant - 0.1
                decalage = 1.75
                proportionalite = 9
                coeff_multiplicateur = 0.25
            End If

        Else
            If choix_periode_jour_as_byte = 1 Or choix_periode_jour_as_byte = 2 Then
                courbure_exposant = 4.8
                decalage = 1.45
                proportionalite = 9
                coeff_multiplicateur = 0.2
            End If
            If Me.choix_periode_jour_as_byte = 3 Or Me.choix_periode_jour_as_byte = 4 Then
                courbure_exposant = 4
                decalage = 1.6
                proportionalite = 9
                coeff_multiplicateur = 0.25
            End If
        End If

        pippox_double = (ma_charge_locale ^ (courbure_exposant))

        pipotage_double_4 = (decalage ^ (courbure_exposant))

        ' Example for road type 2, period 1, load 0.5: 0.5^4.8 ≈ 0.036 and 1.45^4.8 ≈ 5.95. This
        ' gives 1 + 9 × 0.036 / 5.99 + 0.2 × 0.5 ≈ 1.15. At load = decalage the fraction is
        ' exactly one half, so the factor becomes 5.5 + coeff_multiplicateur × decalage.
        piko_double = pipotage_double_4 + pippox_double
        piko_double = 1.0 / piko_double
        piko_double *= proportionalite
        piko_double *= pippox_double
        piko_double = piko_double + 1
        piko_double = piko_double + coeff_multiplicateur * ma_charge_locale
        ' For loads of 0 or more, every term is at least 0, so the result is already at least 1.
        ' The floor only ensures that load never shortens a link's travel time.
        If piko_double < 1.0 Then piko_double = 1

        Allongement_tps_parcours_trafic_fn_charge_en_s = piko_double
    End Function

    ''' <summary>
    ''' Works on the scenario currently in scenario_i. A link's entry is rewritten only when one of
    ''' the branches below applies; otherwise it keeps its earlier value.
    ''' </summary>
    Public Sub Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s()
        For Me.row_du_link = 1 To row_max_link
            If link_2_suite(Me.scenario_i, Me.row_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' With zero capacity or zero flow in passenger-car units, the load ratio is not
                ' computed and the stored time is left unchanged.
                If Me.link_1_fixe(Me.row_du_link).capacity > 0 _
                    AndAlso Me.debits_uvp_link(scenario_i, 0, Me.row_du_link) > 0 Then

                    pippox_double = Me.debits_uvp_link(scenario_i, 0, Me.row_du_link)
                    charge_intermediaire_double = pippox_double / Me.link_1_fixe(Me.row_du_link).capacity

                    ' Links whose category is flagged autoroute_ou_denivele use curve type 1, and
                    ' all others use type 2. Example: free-flow time 60 s and factor 1.15 give 69
                    ' s.
                    If categorie_troncons(Me.link_1_fixe(Me.row_du_link).row_category).autoroute_ou_denivele Then
                        pippox_double = Me.link_1_fixe(Me.row_du_link).tps_s_parcours_a_vide _
                                                              * Allongement_tps_parcours_trafic_fn_charge_en_s(1, charge_intermediaire_double)
                    Else
                        pippox_double = Me.link_1_fixe(Me.row_du_link).tps_s_parcours_a_vide _
                                                              * Allongement_tps_parcours_trafic_fn_charge_en_s(2, charge_intermediaire_double)
                    End If
                    Me.Tps_parcours_en_charge_des_troncons_en_s(Me.row_du_link) = pippox_double
                End If
            Else
                ' A link closed to cars and trucks gets its free-flow time when any sub-parent
                ' mode allowed on it is a transit parent. Load has no effect on it.
                For Me.type_sub_parent_i = 1 To Me.nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(Me.scenario_i, Me.row_du_link, Me.type_sub_parent_i) Then

                        If Me.type_sub_parent_link_autorization_veh(Me.type_sub_parent_i).parent_TC Then
                            Me.Tps_parcours_en_charge_des_troncons_en_s(Me.row_du_link) = Me.link_1_fixe(Me.row_du_link).tps_s_parcours_a_vide
                        End If

                    End If
                Next
            End If

            ' The 1-second floor keeps the division of length by time in
            ' Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours away from zero.
            If Me.Tps_parcours_en_charge_des_troncons_en_s(Me.row_du_link) <= 1.0 Then
                Me.Tps_parcours_en_charge_des_troncons_en_s(Me.row_du_link) = 1.0
                Proc_warning_non_critical_without_termination("C est la merde - Troncon  " + CStr(Me.row_du_link))
            End If


        Next


    End Sub

    Public Sub Enregistrement_des_tps_de_parcours_en_charge()

        For Me.row_link_i = 1 To row_max_link
            ' Uses the same three conditions as the load branch of
            ' Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s. Only freshly load-adjusted
            ' times are copied into link_2_suite for the scenario.
            If link_2_suite(scenario_i, Me.row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL _
              AndAlso Me.link_1_fixe(Me.row_link_i).capacity > 0 _
              AndAlso Me.debits_uvp_link(Me.scenario_i, 0, Me.row_link_i) > 0 Then
                link_2_suite(scenario_i, Me.row_link_i).tps_parcours_en_charge_en_s = Me.Tps_parcours_en_charge_des_troncons_en_s(Me.row_link_i)
            End If
        Next


    End Sub


    ''' <summary>
    ''' Sums, over non-virtual links, the road generalized cost multiplied by the passenger-car flow
    ''' and by each allowed sub-parent mode's output flow. The result is stored in thousands of
    ''' thousands, rounded, for scenario_i and step_affectation.
    ''' </summary>
    Public Sub Cout_total_tous_trajets_scenario_prendre_en_compte_uvp_et_tc_ss_penalites_ss_tps_correspondance()

        cout_total_scenario(scenario_i, step_affectation) = 0.0
        For row_link_i = 1 To row_max_link
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then

                cout_total_scenario(scenario_i, step_affectation) = cout_total_scenario(scenario_i, step_affectation) _
                    + cout_generalise_troncon_ds_trafic(row_link_i) * debits_uvp_link(scenario_i, 0, row_link_i)
                ' A sub-parent mode flagged as more than one of VL, PL and TC adds its flow once
                ' for each flag. Every term uses the road cost cout_generalise_troncon_ds_trafic,
                ' never the transit cost.
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then

                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                            cout_total_scenario(scenario_i, step_affectation) = cout_total_scenario(scenario_i, step_affectation) _
                                + cout_generalise_troncon_ds_trafic(row_link_i) * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        End If
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                            cout_total_scenario(scenario_i, step_affectation) = cout_total_scenario(scenario_i, step_affectation) _
                                + cout_generalise_troncon_ds_trafic(row_link_i) * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        End If
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC Then
                            cout_total_scenario(scenario_i, step_affectation) = cout_total_scenario(scenario_i, step_affectation) _
                                + cout_generalise_troncon_ds_trafic(row_link_i) * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        End If
                    End If
                Next
            End If
        Next

        cout_total_scenario(scenario_i, step_affectation) = cout_total_scenario(scenario_i, step_affectation) / 1000
        cout_total_scenario(scenario_i, step_affectation) = cout_total_scenario(scenario_i, step_affectation) / 1000

        ' Math.Round defaults to rounding half to even. For example, a raw sum of 2,500,000
        ' becomes 2.5 and is stored as 2.
        cout_total_scenario(scenario_i, step_affectation) = Math.Round(cout_total_scenario(scenario_i, step_affectation))


    End Sub

    ''' <summary>
    ''' Builds two costs per link from the loaded time: one for road traffic and one for transit on
    ''' its own right of way. Each is coeff_tps_pour_cout_generalise_trajet × rounded seconds +
    ''' length in metres, then scaled by a percent factor that depends on the trip type of
    ''' num_veh_matrice_trips_i.
    ''' </summary>
    Public Sub Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours()
        For Me.row_link_i = 1 To Me.row_max_link
            ' Both arrays start at the default maximum. A link closed to cars and trucks therefore
            ' keeps that value in the road-traffic array.
            cout_generalise_troncon_ds_trafic(row_link_i) = cout_gener_troncon_max_par_defaut
            cout_generalise_troncon_TC_site_propre(row_link_i) = cout_gener_troncon_max_par_defaut
        Next

        For ilouf = 1 To Me.row_max_link

            piko_double = Me.Tps_parcours_en_charge_des_troncons_en_s(ilouf)

            If link_2_suite(scenario_i, ilouf).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                If piko_double > 10000000 Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "CRITICAL WARNING - 10 !!!!")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "CRITICAL WARNING - Link : " + CStr(ilouf) _
                                                               + " of scenario " + CStr(scenario_i))
                End If
                ' Because loaded times were floored at 1 s, this speed in m/s never divides by
                ' zero.
                link_2_suite(scenario_i, ilouf).vitesse_en_ms_en_charge = link_1_fixe(ilouf).longueur_reelle_en_m / piko_double
                ' CInt rounds the time to the nearest whole second, halves to even. Example:
                ' coefficient 10, 69.4 s and 800 m give 10 × 69 + 800 = 1490.
                cout_generalise_troncon_ds_trafic(ilouf) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(ilouf).longueur_reelle_en_m
                cout_generalise_troncon_TC_site_propre(ilouf) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(ilouf).longueur_reelle_en_m

                ' 214748364.7 is one tenth of Integer.MaxValue (2147483647). Above it only a
                ' warning is raised and the cost is kept.
                If cout_generalise_troncon_ds_trafic(ilouf) > 214748364.7 Then
                    Proc_warning_non_critical_without_termination("Attention ! Troncon : " + CStr(ilouf) + " du scenario " + CStr(scenario_i))
                End If

                If cout_generalise_troncon_TC_site_propre(ilouf) > 214748364.7 Then
                    Proc_warning_non_critical_without_termination("Attention ! Troncon : " + CStr(ilouf) + " du scenario " + CStr(scenario_i))
                End If


                If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_VL _
                Or type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                    ' Factors are stored as percent × 1. Example: a cost of 1490 with a VL factor
                    ' of 150 gives CInt(2235.0) = 2235. A result beyond the Integer range makes
                    ' CInt throw OverflowException.
                    cout_generalise_troncon_ds_trafic(ilouf) = CInt(CDbl(cout_generalise_troncon_ds_trafic(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_VL / 100.0)
                End If
                If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_PL Then
                    cout_generalise_troncon_ds_trafic(ilouf) = CInt(CDbl(cout_generalise_troncon_ds_trafic(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_PL / 100.0)
                End If
                ' Only combined VL/TC trips scale the right-of-way cost on road-open links. For
                ' other types that cost stays unscaled.
                If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                    cout_generalise_troncon_TC_site_propre(ilouf) = CInt(CDbl(cout_generalise_troncon_TC_site_propre(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_TC / 100.0)
                End If


            Else
                ' On links closed to cars and trucks, the right-of-way cost is computed and scaled
                ' by the TC factor whatever the trip type.
                cout_generalise_troncon_TC_site_propre(ilouf) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(ilouf).longueur_reelle_en_m
                cout_generalise_troncon_TC_site_propre(ilouf) = CInt(CDbl(cout_generalise_troncon_TC_site_propre(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_TC / 100.0)

            End If

        Next


    End Sub

End Class
