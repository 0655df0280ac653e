Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' For each VL or combined VL-TC trip matrix, checks per scenario which zone pairs are joined
    ''' by links open to VL/PL, ignoring link costs, and warns about loaded pairs without a path.
    ''' </summary>
    Public Sub Calcul_existence_des_chemins_entre_zones_pour_VL_pour_le_moment_a_refaire()

        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            'on traite l'existence des chemin par matrice !
            'on prend les chemins vl en cas de matrice VL ou combiné VL-TC - on utilise le couplage VL-TC

            If (type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True) And (type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_VL = True Or type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True) Then

                ' These maxima cover all scenarios of the current matrix and are logged once after
                ' them.
                longueur_max_chemin_min_entre_zones_A_B = 0
                longueur_max_chemin_min_de_zone_A = 0
                longueur_max_chemin_min_vers_zone_B = 0

                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        For row_zone_arrivee = 1 To row_max_zone
                            ' Pairs start with no path and a length equal to the allowed maximum.
                            ' Only pairs reached in fewer passes get a smaller length.
                            existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False
                            longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) = longueur_max_chemin_en_links_sans_correspondance_sans_effet
                        Next
                    Next
                Next

                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) = True Then

                            'NB : condition : le trajet doit être entièrement VL

                            For row_zone_arrivee = 1 To row_max_zone

                                If (row_zone_depart <> row_zone_arrivee) And (zone_existe_row(row_zone_arrivee) = True) Then

                                    ' Reach flags are reset for each destination, so every search
                                    ' starts from the origin alone and loop_i counts its own sweeps.
                                    ' Zone rows double as node rows here.
                                    For row_i_noeud = 1 To row_max_noeud
                                        noeud_row_xx_atteint(row_i_noeud) = False
                                    Next
                                    noeud_row_xx_atteint(row_zone_depart) = True

                                    loop_i = 0

                                    Do
                                        loop_i = loop_i + 1
                                        'boucle Do de 1 incrémentation --> exploration de chaque noeud existant
                                        'on immobilise le chemin une fois qu'il a franchi l'OD

                                        If noeud_row_xx_atteint(row_zone_arrivee) = False Then

                                            ' One sweep marks the end node of every open link
                                            ' whose start is reached. Links are visited in list
                                            ' order, so one sweep can advance several links.
                                            ' loop_i therefore counts sweeps and is at most the
                                            ' link count of the shortest path.
                                            For row_link_i = 1 To row_max_link_dont_connecteurs
                                                If (link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True) AndAlso (noeud_row_xx_atteint(noeud_row_depart_du_row_link(row_link_i)) = True) Then
                                                    noeud_row_xx_atteint(noeud_row_arrivee_du_row_link(row_link_i)) = True
                                                End If
                                            Next
                                        End If

                                        ' This warning is logged on the pass just before the limit
                                        ' whenever the pair carries trips, whether or not that
                                        ' pass reached the destination.
                                        If loop_i = longueur_max_chemin_en_links_sans_correspondance_sans_effet - 1 Then
                                            'on est à l'avant dernière étape
                                            If matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                                Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "WARNING - Path length (number of links) VL between nodes : " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " = " & loop_i)
                                            End If
                                        End If

                                    Loop Until (noeud_row_xx_atteint(row_zone_arrivee) = True) Or (loop_i > longueur_max_chemin_en_links_sans_correspondance_sans_effet) 'on a trouvé un chemin > stop
                                    'la borne de boucle est le nombre maximum de links de chemins définis par l'utilisateur

                                    'vérification si le chemin est admissible

                                    If (loop_i < longueur_max_chemin_en_links_sans_correspondance_sans_effet) And (noeud_row_xx_atteint(row_zone_arrivee) = True) Then longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) = loop_i

                                    ' An unreachable pair leaves the loop with loop_i one above
                                    ' the limit and still counts toward this maximum, so the
                                    ' logged maximum can exceed the allowed length.
                                    If loop_i > longueur_max_chemin_min_entre_zones_A_B Then

                                        longueur_max_chemin_min_entre_zones_A_B = loop_i
                                        longueur_max_chemin_min_de_zone_A = noeud_id_de_la_zone_row_zone(row_zone_depart)
                                        longueur_max_chemin_min_vers_zone_B = noeud_id_de_la_zone_row_zone(row_zone_arrivee)

                                    End If

                                    If noeud_row_xx_atteint(row_zone_arrivee) = True Then
                                        'on peut aller de ZONE A vers ZONE B
                                        existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = True
                                    End If

                                End If
                                'fin d'exploration de 1 ligne

                            Next row_zone_arrivee
                        End If
                    Next

                Next

                Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "Max des longueurs de chemins VL min (sans tenir compte des couts des troncons) : " & longueur_max_chemin_min_entre_zones_A_B & " troncons entre les zones " & longueur_max_chemin_min_de_zone_A & " et " & longueur_max_chemin_min_vers_zone_B & " (sur " & longueur_max_chemin_en_links_sans_correspondance_sans_effet & " autorisés)")

                ' For each scenario of this matrix, logs missing-path warnings, then the largest
                ' minimum length and the pairs that have it.
                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) = True Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row(row_zone_arrivee) = True) And (row_zone_depart <> row_zone_arrivee) Then
                                    If existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False Then
                                        If matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "WARNING - Pas de chemin entre noeud/zone " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' Largest stored minimum length among loaded pairs in this scenario. Pairs not
                    ' reached in fewer passes than the limit keep the allowed maximum, so one such
                    ' pair sets this value to that maximum.
                    pipouf_dble = 0

                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) = True Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row(row_zone_arrivee) = True) And (row_zone_depart <> row_zone_arrivee) Then
                                    If pipouf_dble < longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                        If matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            pipouf_dble = longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "pipouf - length_min_path_od " & pipouf_dble)

                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) = True Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row(row_zone_arrivee) = True) And (row_zone_depart <> row_zone_arrivee) Then
                                    ' Lists every loaded pair whose stored length equals that
                                    ' largest value.
                                    If pipouf_dble = longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                        If matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "pipouf - length_min_path_od " & pipouf_dble & " entre zones " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Next row_veh_matrice_trips_i

    End Sub

    ''' <summary>
    ''' Warns, for every existing trip matrix and scenario, about loaded zone pairs with no stored
    ''' path. existence_chemin_od holds whatever the last path check wrote.
    ''' </summary>
    Public Sub Recalcul_des_matrices_utiles_a_refaire()

        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            'on traite l'existence des chemin par matrice !

            If (type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True) Then
                For scenario_i = 1 To nbre_de_scenarios
                    For row_zone_depart = 1 To row_max_zone
                        If (zone_existe_row(row_zone_depart) = True) Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row(row_zone_arrivee) = True) Then
                                    ' Unlike the path check, this test includes pairs with A = B.
                                    ' The path check leaves those cells False, so intrazonal trips
                                    ' are reported as having no path.
                                    If existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False Then
                                        If matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                            Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 0, "scenar " & scenario_i & " ")
                                            Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 0, "veh " & row_veh_matrice_trips_i & " ")
                                            Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "WARNING - Trips between node/zone " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " and " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " : " & matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) & " but no path")
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Next row_veh_matrice_trips_i

        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If (type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe = True) Then
                If (type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_VL = True) Then
                End If
            End If
        Next row_veh_matrice_trips_i

    End Sub

    ''' <summary>
    ''' Returns the travel-time multiplier 1 + alpha × load^beta, with alpha in row 1 and beta in
    ''' row 2 of the curve table. Periods 1 and 2 use hourly curves, periods 3 and 4 daily ones.
    ''' Example: alpha 0.15, beta 4 and load 2 give 1 + 0.15 × 16 = 3.4.
    ''' </summary>
    Public Function Allongement_tps_parcours_trafic_fn_charge_en_s(ByVal mon_id_curve_local_de_link_category As Integer, ByVal ma_charge_locale As Double) As Double

        Allongement_tps_parcours_trafic_fn_charge_en_s = 1
        'on ne modifie pas les résultats de trafic en cas de CSTA

        If choix_periode_jour_as_byte = 1 Or choix_periode_jour_as_byte = 2 Then
            ' The only shown caller passes a load above zero.
            If ma_charge_locale > 0 Then
                pippox_double = ma_charge_locale ^ alpha_beta_hour(2, mon_id_curve_local_de_link_category)
                pippox_double = pippox_double * alpha_beta_hour(1, mon_id_curve_local_de_link_category)

            End If
        End If

        If choix_periode_jour_as_byte = 3 Or choix_periode_jour_as_byte = 4 Then

            If ma_charge_locale > 0 Then
                pippox_double = ma_charge_locale ^ alpha_beta_day(2, mon_id_curve_local_de_link_category)
                pippox_double = pippox_double * alpha_beta_day(1, mon_id_curve_local_de_link_category)

            End If
        End If

        'on ajoute 1 au temps de parcours à vide pour tenir compte du délai d'attente
        pippox_double = pippox_double + 1

        ' The multiplier is kept between 1 and 50, so loaded time never drops below free-flow time
        ' and a 30 s link never exceeds 1500 s.
        If pippox_double < 1 Then
            pippox_double = 1
        End If

        If pippox_double > 50 Then
            pippox_double = 50
        End If

        Allongement_tps_parcours_trafic_fn_charge_en_s = pippox_double

    End Function

    ''' <summary>
    ''' Uses the module-level scenario_i, which the caller must set. Example: free-flow 60 s, flow
    ''' 1800 and capacity 1200 give load 1.5, and the time becomes 60 × the multiplier for 1.5.
    ''' </summary>
    Public Sub Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s_fn_de_debit_uvp_total()
        'NB pas besoin d'initialiser en par parent mode pour le moment car ASSIGNEMENT BORNES
        For row_du_link = 1 To row_max_link_dont_connecteurs
            ' Every link starts at free-flow time, so a link that gets no load below keeps it.
            Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = link_1_fixe(row_du_link).tps_s_parcours_a_vide 'attention pour le moment pas de distinction par famille 
            If link_2_suite(scenario_i, row_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then 'pas de correspondances dans l'alimentation --> dtc si le lien existe pour les veh TC
                ' The capacity test keeps the load from dividing by zero.
                If link_1_fixe(row_du_link).capacity > 0 Then
                    If debits_uvp_link(scenario_i, 0, row_du_link) > 0 Then
                        pippox_double = debits_uvp_link(scenario_i, 0, row_du_link)
                        charge_intermediaire_double = pippox_double / link_1_fixe(row_du_link).capacity

                        'on multiplie le tps de parcours à vide du troncon par le coeff de fonction de charge du type de troncon
                        'allongement du TPS de parcours fonction de la charge
                        pippox_double = link_1_fixe(row_du_link).tps_s_parcours_a_vide * Allongement_tps_parcours_trafic_fn_charge_en_s(categorie_troncons(link_1_fixe(row_du_link).row_category).id_curve, charge_intermediaire_double)
                        Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = pippox_double

                    End If
                End If

            Else
                'c'est un lien self TC autorisés par le parent mode TC du sub mode TC couplé au parent mode VL
                'donc pas de charge --> temps de parcous en charge = tps de parcours à vide 
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_du_link, type_sub_parent_i) = True Then

                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True Then
                            'c'est un lien self TC autorisés par le parent mode TC du sub mode TC couplé au parent mode VL
                            'donc pas de charge --> temps de parcous en charge = tps de parcours à vide 
                            Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = link_1_fixe(row_du_link).tps_s_parcours_a_vide
                        End If
                    End If
                Next
            End If
            ' Times at or below 1 s become 1 s, with a warning even at exactly 1 s. Later, speed
            ' is computed by dividing length by this time.
            If Tps_parcours_en_charge_des_troncons_en_s(row_du_link) <= 1 Then
                Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = 1
                Proc_warning_non_critical_without_termination("C est la merde - temps parcours du Troncon  " & link_1_fixe(row_du_link).id_link & " inferieur a 1 sec")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies loaded times under the same three conditions used to compute them. Links closed to
    ''' VL/PL, or without capacity or flow, keep their earlier stored value.
    ''' </summary>
    Public Sub Enregistrement_des_tps_de_parcours_en_charge()
        For row_link_i = 1 To row_max_link_dont_connecteurs

            If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then 'pas de correspondances dans l'alimentation --> dtc si le lien existe pour les veh TC
                If link_1_fixe(row_link_i).capacity > 0 Then
                    If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then
                        link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = Tps_parcours_en_charge_des_troncons_en_s(row_link_i)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Needs row_veh_matrice_trips_i and scenario_i set to the current matrix and scenario.
    ''' </summary>
    Public Sub Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours_ancien_depend_du_type()

        'on a affecté à ce stade les temps de parcours en charge ou base VL-TW // VL
        '1 - en charge les demandes VL-TW (24h) et VL (4 sensibilités de temporalité d'affectation [pour le moment on choisit une)
        'à vide : les trajets VL_TW et TC_TW

        'Tps_parcours_en_charge_des_troncons_en_s doit être renseignée pour la scenar et pour le type veh en cours
        'NB : pour le moment avec une seule valeur par scénar et par type VEH --->>> VL-TW

        'phase 1 - modes VL sans correspondances --> le temps de parcours en charge --> coûts pour les VL et les VL-TW
        'pas de correspondance 

        'au préalable on affecte les coûts généralisés de trajets max par défaut - ainsi les zones non raccordés sont implicitement éliminées 

        For row_link_i = 1 To row_max_link_dont_connecteurs
            ' Every link starts at the default maximum, so a link the next loop leaves untouched
            ' keeps that cost.
            cout_generalise_troncon_ds_trafic(row_link_i) = cout_gener_troncon_max_par_defaut
            cout_generalise_troncon_TC_site_propre(row_link_i) = cout_gener_troncon_max_par_defaut
        Next

        For ilouf = 1 To row_max_link_dont_connecteurs

            piko_double = Tps_parcours_en_charge_des_troncons_en_s(ilouf)

            If link_2_suite(scenario_i, ilouf).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then 'pas de correspondances dans l'alimentation --> dtc si le lien existe pour les veh TC

                'on l'a déjà calculé : pas besoin de faire une boucle sur les types de mode
                'on répercute le tps de parcours en charge dans le cout généralisé créé --> prise en compte du TW


                If piko_double > 10000000 Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "CRITICAL WARNING - 10 !!!!")
                    Affichage_verbose_log_fenetre_log_retour_ligne(1, 1, 1, "CRITICAL WARNING - Link : " & ilouf & " of scenario " & scenario_i)
                End If

                ' Speed divides length by the loaded time. The 1 s floor in
                ' Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s_fn_de_debit_uvp_total
                ' keeps this divisor above zero, but only if that method ran first for this
                ' scenario.
                link_2_suite(scenario_i, ilouf).vitesse_en_ms_en_charge = link_1_fixe(ilouf).longueur_en_m / piko_double
                ' CInt rounds the time to the nearest whole second, half to even (59.5 gives 60,
                ' 60.5 gives 60), and throws OverflowException above 2,147,483,647. Times above
                ' 10,000,000 s are logged just before this. Example: coefficient 10, time 59.5 s
                ' and length 800 m give 10 × 60 + 800 = 1400.
                cout_generalise_troncon_ds_trafic(ilouf) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(ilouf).longueur_en_m
                cout_generalise_troncon_TC_site_propre(ilouf) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(ilouf).longueur_en_m
                If cout_generalise_troncon_ds_trafic(ilouf) > 214748364.7 Then Proc_warning_non_critical_without_termination("Attention ! Troncon : " & ilouf & " du scenario " & scenario_i)
                If cout_generalise_troncon_TC_site_propre(ilouf) > 214748364.7 Then Proc_warning_non_critical_without_termination("Attention ! Troncon : " & ilouf & " du scenario " & scenario_i)

                ' The traffic cost takes the VL factor for VL or combined matrices and the PL
                ' factor for PL matrices. The transit cost is scaled only for combined matrices.
                ' Any other matrix keeps unscaled costs.
                If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_VL = True Or type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True Then 'on a déjà appliqué l'allongement du temps de parcours trafic  !

                    ' Cost factors are stored times 100, so a factor of 120 turns a cost of 1400
                    ' into 1680.
                    cout_generalise_troncon_ds_trafic(ilouf) = (CDbl(cout_generalise_troncon_ds_trafic(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_VL) / 100

                End If

                If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_PL = True Then 'on a déjà appliqué l'allongement du temps de parcours trafic  !
                    cout_generalise_troncon_ds_trafic(ilouf) = (CDbl(cout_generalise_troncon_ds_trafic(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_PL) / 100
                End If

                If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True Then
                    cout_generalise_troncon_TC_site_propre(ilouf) = (CDbl(cout_generalise_troncon_TC_site_propre(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_TC) / 100
                End If

            Else

                ' Links closed to VL/PL get only a transit cost. Their traffic cost stays at the
                ' default maximum from the first loop.
                cout_generalise_troncon_TC_site_propre(ilouf) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(ilouf).longueur_en_m
                cout_generalise_troncon_TC_site_propre(ilouf) = (CDbl(cout_generalise_troncon_TC_site_propre(ilouf)) * link_1_fixe(ilouf).cost_factor_x100_troncon_TC) / 100

            End If

        Next

    End Sub

    ''' <summary>
    ''' For origin row_zone_depart, computes the cheapest generalised cost to each node per
    ''' sub-mode. It does this first for the start sub-mode and then, for two-mode matrices, for the
    ''' second sub-mode after car-transit transfers.
    ''' </summary>
    Public Sub Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine()

        ' Every node and sub-mode starts at cout_gen_trajet_max. A node still at that value
        ' afterwards was not reached by that sub-mode.
        For row_i_noeud = 1 To row_max_noeud
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                potentiel_du_row_noeud_depuis_O(row_i_noeud, type_sub_parent_i) = cout_gen_trajet_max
            Next
        Next

        'phase 1 calcul du potentiel des noeuds atteints à la fin de la 1ere loop_i depuis la zone d'Origine en fonction du sub_mode de DEBUT
        'on commence par chercher le sub_mode de départ du trajet
        sub_mode_de_debut_du_trajet = 0

        'Le sub mode de fin de trajet est le 1er trouvé à la fin de trajet
        'phase 1 :
        'cas 1 - 1 seul mode

        If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 1 Then
            ' A sub-mode qualifies only if the link leaving the origin zone is open to it. When
            ' several qualify, the last one in index order becomes the start mode.
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes

                If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then

                    'phase 1 - pour tenir compte des temps de parcours on modifie les potentiels

                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = True Then
                        'c'est un mode VL

                        If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_VL = True Then

                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then

                                potentiel_du_row_noeud_depuis_O(row_zone_depart, type_sub_parent_i) = 0
                                'on initialise le potentiel à 0 depuis les zones de départ pour les sub mode autorisés

                                sub_mode_de_debut_du_trajet = type_sub_parent_i

                            End If
                        End If

                    End If

                    'on détermine le sub_mode qui sert au départ roulant ensuite en flotting/floating pour le trajet

                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL = True Then
                        'c'est un mode PL

                        If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_entierement_PL = True Then

                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then

                                potentiel_du_row_noeud_depuis_O(row_zone_depart, type_sub_parent_i) = 0
                                'on initialise le potentiel à 0 depuis les zones de départ pour les sub mode autorisés

                                sub_mode_de_debut_du_trajet = type_sub_parent_i

                            End If
                        End If

                    End If


                    'on détermine le sub_mode qui sert à la marche à pied au démarrage et à l'arrivée
                    'ici les potentiels sont affectés par défaut par dijkstra

                End If

            Next
        End If


        'phase 1 - cas 2 modes combinés VL-TC

        If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) = 2 Then

            If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True Then
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then

                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = True Then
                            'c'est un mode VL
                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then

                                potentiel_du_row_noeud_depuis_O(row_zone_depart, type_sub_parent_i) = 0
                                'on initialise le potentiel à 0 depuis les zones de départ pour les sub mode autorisés

                                'il s'agit de capter à quel sub mode VL d'alimentation l'utilisateur arrive le plus à l'arrivée
                                sub_mode_de_debut_du_trajet = type_sub_parent_i

                            End If

                        End If
                        'on détermine le sub_mode qui sert au départ roulant ensuite en flotting/floating pour le trajet

                        'on détermine le sub_mode qui sert à la marche à pied au démarrage et à l'arrivée
                        'ici les potentiels sont affectés par défaut par dijkstra

                    End If

                Next

                ' If no VL sub-mode can leave the origin, a transit sub-mode allowed in the matrix
                ' whose link from the origin is open becomes the start mode.
                If sub_mode_de_debut_du_trajet = 0 Then
                    For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True AndAlso sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then
                            'c'est un mode TC
                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then

                                potentiel_du_row_noeud_depuis_O(row_zone_depart, type_sub_parent_i) = 0
                                'on initialise le potentiel à 0 depuis les zones de départ pour les sub mode autorisés

                                sub_mode_de_debut_du_trajet = type_sub_parent_i

                            End If

                        End If
                        'on détermine le sub_mode qui sert à la marche à pied au démarrage et à l'arrivée
                        'ici les potentiels sont affectés pour le moment par défaut par dijkstra

                    Next
                End If

            End If

        End If

        'on initialise second_sub_mode_de_fin_de_trajet_possible
        second_sub_mode_de_fin_de_trajet_possible = sub_mode_de_debut_du_trajet

        ' The second sub-mode is the last allowed sub-mode, in index order, that differs from the
        ' start mode. If there is none, it stays equal to the start mode.
        If nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i) > 1 Then

            If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True Then
                'on est dans 1 cas combiné VL-TC
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes

                    'on veut savoir si à la fin du trajet on utilise un mode TC 
                    'il faut trouver le dernier mode TC en FIN de trajet (ou d'étape) ouvert à la matrice possible

                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) = True Then

                        'on trouve le premier sub_mode correspondant à un VL puis le 1er correspondant à un TC
                        'dans le cas d'un trajet VL-TC le 1er rencontré est forcément un VL

                        If type_sub_parent_i <> sub_mode_de_debut_du_trajet Then 'c'est la seule information en provenance de l'utilisateur

                            'pour connaitre les mode de début du trajet (le mode à l'arrivée peut être différent)
                            'on connait donc les modes de fin du trajet qui sont forcément différents
                            'the secnd sub mode can be of diferent type
                            second_sub_mode_de_fin_de_trajet_possible = type_sub_parent_i


                        End If
                    End If
                Next
            End If
        End If

        'ici on a le sub mode de départ
        'on traite soit seulement le sub mode de début du trajet puis celui de fin du trajet
        'soit tous les modes
        'si le trajet utilise 1 sub mode ou 2 sub modes


        For pipo4 = 1 To nombre_de_modes_autorises_dans_la_matrice(row_veh_matrice_trips_i)
            'phase 1 du calcul du potentiel ou coût d'accessibilité des noeuds depuis la zone d'origine du trajet
            '------------------------------------------------------------------
            If pipo4 = 1 Then
                type_sub_parent_i = sub_mode_de_debut_du_trajet
            End If

            ' Passes beyond the second set no sub-mode and reset nothing, so they repeat the
            ' relaxation for the second sub-mode from its current state.
            If pipo4 = 2 Then
                type_sub_parent_i = second_sub_mode_de_fin_de_trajet_possible
            End If
            'on traite le sub mode de début ou de fin du trajet

            'on initialise le potentiel d'origine

            'phase 1 calcul du potentiel des noeuds atteints à la fin de la 1ere loop_i depuis la zone d'Origine en fonction du sub_mode de DEBUT
            If pipo4 = 1 Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_a_deja_ete_atteint(row_i_noeud) = False
                Next

                ' The origin zone is the only node reached at the start, so the first sub-mode
                ' spreads only from there.
                noeud_a_deja_ete_atteint(row_zone_depart) = True
                'on calcule le potentiel de la zone d'origine à 0

            End If

            ' The second sub-mode starts from an empty reached set that does not include the
            ' origin zone, so it can only spread from the transfer nodes marked below.
            If pipo4 = 2 Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_a_deja_ete_atteint(row_i_noeud) = False
                Next

            End If

            'on affecte les correspondances
            If pipo4 = 2 Then

                If type_input_trips_mode(row_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True Then

                    'on est dans 1 cas combiné VL-TC
                    'si 1 noeud est un noeud spécifique de correspondance VL-Main et TC
                    'son coût potentiel devient celui de la correspondance en mode VL depuis la zone d'origne du trajet
                    For row_i_noeud = 1 To row_max_noeud
                        If Nodes(row_i_noeud).noeud_existe = True Then
                            If noeud_est_correspondance_VP_TC_ou_TC_VP(row_i_noeud, scenario_i) = True Then

                                ' Nodes still at cout_gen_trajet_max were not reached by the first
                                ' sub-mode and get no transfer.
                                If potentiel_du_row_noeud_depuis_O(row_i_noeud, sub_mode_de_debut_du_trajet) < cout_gen_trajet_max Then
                                    ' A transfer node reached by the first sub-mode gets the
                                    ' first-mode potential plus the transfer cost, e.g. 1200 + 300
                                    ' = 1500, and is marked reached for the second sub-mode.
                                    potentiel_du_row_noeud_depuis_O(row_i_noeud, type_sub_parent_i) = potentiel_du_row_noeud_depuis_O(row_i_noeud, sub_mode_de_debut_du_trajet) + cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie
                                    noeud_a_deja_ete_atteint(row_i_noeud) = True
                                End If
                            End If
                        End If
                    Next
                    'fin du cas 1 mode combine VL-TC
                End If
            End If


            'on sélectionne les troncons ouverts au sub mode - ceux qui partent d'une zone ne sont pris que depuis la zone de départ
            '-----------------------------------------
            For row_link_i = 1 To row_max_link_dont_connecteurs
                troncon_a_utilise(row_link_i) = False
                If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) = True Then
                    ' Links leaving a zone are kept only at the origin zone, so no path can pass
                    ' through another zone as an intermediate node. Zone rows double as node rows.
                    If Nodes(noeud_row_depart_du_row_link(row_link_i)).est_une_zone = False Or noeud_row_depart_du_row_link(row_link_i) = row_zone_depart Then
                        troncon_a_utilise(row_link_i) = True
                    End If
                End If
            Next


            'boucle For des links vs calcul du potentiel noeud
            '---------------------------------------------------
            'dans l'ordre des links principal - secondaire - connecteurs
            loop_i = 0
            derniere_loop_avec_modif = 1

            ' Each pass relaxes every selected link once, in list order, so one pass can carry a
            ' cost along several links. The loop ends three passes after the last pass that
            ' lowered a potential, or once loop_i passes nb_max_loop. Because
            ' derniere_loop_avec_modif starts at 1, at least five passes run. A last change in
            ' pass 7 stops the loop after pass 11.
            Do

                loop_i = loop_i + 1
                aucun_cout_acces_noeud_modifie = True


                For row_link_i = 1 To row_max_link_dont_connecteurs

                    If troncon_a_utilise(row_link_i) = True Then
                        'on examine les troncons utiles pour le sub_mode_i

                        If noeud_a_deja_ete_atteint(noeud_row_depart_du_row_link(row_link_i)) = True Then
                            'si le noeud de départ du link a déjà été atteint

                            'le potentiel de départ est 1 valeur
                            pipo_potentiel_debut_int = potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), type_sub_parent_i)
                            'on prend l'écriture la plus récente


                            If potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) > pipo_potentiel_debut_int Then
                                'le potentiel d'arrivée du link doit être > (strictement) au potentiel du noeud de départ

                                pipo_cout_troncon_int = cout_generalise_troncon_ds_trafic(row_link_i)

                                ' A transit sub-mode on a link closed to VL/PL pays the transit
                                ' cost. On every other link, every sub-mode pays the traffic cost,
                                ' and the traffic cost of a road-closed link is the default
                                ' maximum.
                                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then
                                    'le coût est lié au temps de parcours en charge qui est celui d'un bus à circulation prioritaire
                                    pipo_cout_troncon_int = cout_generalise_troncon_TC_site_propre(row_link_i)
                                End If


                                ' The strict test above skips links whose end is already no dearer
                                ' than their start. This test then keeps the lower sum, so
                                ' potentials only ever decrease.
                                If pipo_potentiel_debut_int + pipo_cout_troncon_int < potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) Then

                                    potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) = pipo_potentiel_debut_int + pipo_cout_troncon_int
                                    noeud_a_deja_ete_atteint(noeud_row_arrivee_du_row_link(row_link_i)) = True

                                    aucun_cout_acces_noeud_modifie = False

                                End If

                            End If

                        End If
                    End If

                Next

                ' These running maxima, like loop_max below, are only raised here and never reset,
                ' so they span all calls until a caller clears them.
                If loop_i > longueur_max_chemin_atteinte_pas_encore_affiche Then
                    longueur_max_chemin_atteinte_pas_encore_affiche = loop_i

                End If

                If aucun_cout_acces_noeud_modifie = False Then
                    derniere_loop_avec_modif = loop_i
                End If

            Loop Until (loop_i > derniere_loop_avec_modif + 3 Or loop_i > nb_max_loop)

            If loop_max < loop_i Then
                loop_max = loop_i
            End If

        Next

    End Sub

End Class
