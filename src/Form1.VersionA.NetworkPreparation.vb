' Prepares the shared network and scenario state for traffic assignment, entirely through fields
' of the form, so callers must set counters such as row_max_link, row_max_noeud, row_max_zone and
' scenario_i first. It resets link travel times and flow accumulators, builds a per-node table of
' incoming links, and moves node coordinates into a positive drawing frame. It also cuts decimals
' from link WKT text, reads link end coordinates, estimates a hop diameter that sets nb_max_loop,
' and sizes the per-scenario and per-matrix result arrays.
' Nombre_de_troncons_vers_et_depuis_noeuds relies on noeud_row_arrivee_du_row_link already being
' filled.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

#Region "Sous-Programme"


    ''' <summary>
    ''' Works only on the scenario held in the shared scenario_i, so the caller must set it first;
    ''' the step-1 iteration buffers have no scenario index and are cleared for every iteration on
    ''' each call.
    ''' </summary>
    Sub Mise_a_zero_debits_pour_le_scenario_i()

        For row_link_i = 1 To row_max_link
            ' A link whose free-flow speed is zero or negative gets cout_gen_trajet_max as its
            ' loaded travel time instead of a copied value; its loaded speed is left as it was.
            If link_1_fixe(row_link_i).vitesse_en_ms_a_vide > 0 Then
                link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = link_1_fixe(row_link_i).tps_s_parcours_a_vide
                link_2_suite(scenario_i, row_link_i).vitesse_en_ms_en_charge = link_1_fixe(row_link_i).vitesse_en_ms_a_vide
            Else
                link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = cout_gen_trajet_max
            End If
        Next row_link_i


        For row_link_i = 1 To row_max_link
            ' Tree indices start at 0, while links and modes start at 1, so index 0 must stay
            ' inside the array bounds.
            For row_arbo_i = 0 To nombre_d_arbo
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = 0
                Next type_sub_parent_i
                debits_tv_link(scenario_i, row_arbo_i, row_link_i) = 0
                debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = 0
            Next row_arbo_i
        Next row_link_i

        ' Each iteration slot up to Nbre_d_iterations_max_each_step is cleared, not only those a
        ' previous run used.
        For iteration_i = 1 To Nbre_d_iterations_max_each_step
            For row_link_i = 1 To row_max_link
                For row_arbo_i = 0 To nombre_d_arbo
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        debits_step1_iteration_mode_veh_output_link(iteration_i, type_sub_parent_i, row_arbo_i, row_link_i) = 0
                    Next type_sub_parent_i
                    debits_step1_iteration_tv_link(iteration_i, row_arbo_i, row_link_i) = 0
                    debits_step1_iteration_uvp_link(iteration_i, row_arbo_i, row_link_i) = 0
                Next row_arbo_i
            Next row_link_i
        Next iteration_i

    End Sub

    ''' <summary>
    ''' Sets both generalized costs of each link to the ceiling value and puts loaded travel times
    ''' back to free-flow; these arrays have no scenario index, so they hold only the scenario being
    ''' processed.
    ''' </summary>
    Sub Remise_a_zero_tps_parcours_attention_pour_scenario_i()
        For row_link_i = 1 To row_max_link
            cout_generalise_troncon_ds_trafic(row_link_i) = cout_gen_trajet_max
            cout_generalise_troncon_TC_site_propre(row_link_i) = cout_gen_trajet_max
        Next row_link_i

        For row_link_i = 1 To row_max_link
            Tps_parcours_en_charge_des_troncons_en_s(row_link_i) = link_1_fixe(row_link_i).tps_s_parcours_a_vide
        Next row_link_i
    End Sub


    ''' <summary>
    ''' Counts the links arriving at each node, takes the largest count as the column size, then
    ''' lists the link numbers. Example: links 3 and 7 end at node 5, giving count 2,
    ''' row_troncons_arrivants_au_row_noeud(5,1)=3 and (5,2)=7. The double loop costs nodes × links.
    ''' </summary>
    Sub Nombre_de_troncons_vers_et_depuis_noeuds()

        ReDim nbre_de_troncons_arrivant_au_row_noeud(row_max_noeud)

        For row_i_noeud = 1 To row_max_noeud
            nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) = 0
        Next row_i_noeud

        For row_i_noeud = 1 To row_max_noeud
            For row_link_i = 1 To row_max_link
                If noeud_row_arrivee_du_row_link(row_link_i) = row_i_noeud Then
                    nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) = nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) + 1
                End If
            Next row_link_i
        Next row_i_noeud

        nbre_max_de_troncons_arrivants_a_un_noeud = 0
        For row_i_noeud = 1 To row_max_noeud
            If nbre_max_de_troncons_arrivants_a_un_noeud < nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) Then
                nbre_max_de_troncons_arrivants_a_un_noeud = nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud)
            End If
        Next row_i_noeud

        ' Columns are sized to the largest in-degree, so any slot past a node's own count stays 0;
        ' a node with no incoming link has a row of zeros.
        ReDim row_troncons_arrivants_au_row_noeud(row_max_noeud, nbre_max_de_troncons_arrivants_a_un_noeud)

        For row_i_noeud = 1 To row_max_noeud
            For i = 1 To nbre_max_de_troncons_arrivants_a_un_noeud
                row_troncons_arrivants_au_row_noeud(row_i_noeud, i) = 0
            Next i
        Next row_i_noeud

        For row_i_noeud = 1 To row_max_noeud
            ' The slot counter restarts for each node and uses the same test as the counting pass,
            ' so it never goes past the column bound.
            i = 0
            For row_link_i = 1 To row_max_link
                If noeud_row_arrivee_du_row_link(row_link_i) = row_i_noeud Then
                    i = i + 1
                    row_troncons_arrivants_au_row_noeud(row_i_noeud, i) = row_link_i
                End If
            Next row_link_i
        Next row_i_noeud

    End Sub

    Sub Calcul_coordonnees_des_noeuds_pour_affichage_svg()

        For row_i_noeud = 1 To row_max_noeud
            noeud(row_i_noeud).x_pour_affichage = noeud(row_i_noeud).x_qgis
            noeud(row_i_noeud).y_pour_affichage = noeud(row_i_noeud).y_qgis
        Next row_i_noeud

        ' When y_inverses equals 2, y is negated for existing nodes only, before the bounds are
        ' measured, so the frame matches the flipped values.
        If y_inverses = 2 Then
            For row_i_noeud = 1 To row_max_noeud
                If noeud(row_i_noeud).noeud_existe = True Then noeud(row_i_noeud).y_pour_affichage = -1 * noeud(row_i_noeud).y_pour_affichage
            Next row_i_noeud
        End If

        ' Seeds the bounds with an existing node's coordinates (the last one found) so the min/max
        ' pass starts from a real value; if no node exists, earlier values of the bounds remain.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                noeud_x_min = noeud(row_i_noeud).x_pour_affichage
                noeud_x_max = noeud(row_i_noeud).x_pour_affichage
                noeud_y_min = noeud(row_i_noeud).y_pour_affichage
                noeud_y_max = noeud(row_i_noeud).y_pour_affichage
            End If
        Next row_i_noeud

        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).x_pour_affichage < noeud_x_min Then noeud_x_min = noeud(row_i_noeud).x_pour_affichage
                If noeud(row_i_noeud).x_pour_affichage > noeud_x_max Then noeud_x_max = noeud(row_i_noeud).x_pour_affichage
                If noeud(row_i_noeud).y_pour_affichage < noeud_y_min Then noeud_y_min = noeud(row_i_noeud).y_pour_affichage
                If noeud(row_i_noeud).y_pour_affichage > noeud_y_max Then noeud_y_max = noeud(row_i_noeud).y_pour_affichage
            End If
        Next row_i_noeud

        ' Shifts each existing node so that the smallest coordinate lands at offset plus margin.
        ' Example: x from 1000 to 1500, offset 0, margin 50, gives node x from 50 to 550.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                noeud(row_i_noeud).x_pour_affichage = noeud(row_i_noeud).x_pour_affichage - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
                noeud(row_i_noeud).y_pour_affichage = noeud(row_i_noeud).y_pour_affichage - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
            End If
        Next row_i_noeud

        ' The max is shifted before the min because its formula still needs the original min;
        ' swapping these lines would subtract the already shifted value. In the example x max
        ' becomes 550 and x min 50.
        noeud_x_max = noeud_x_max - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
        noeud_x_min = noeud_x_min - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
        noeud_y_max = noeud_y_max - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
        noeud_y_min = noeud_y_min - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre


        ' Adds the margin again beyond the max so the frame runs from 0 to 600 in the example,
        ' with 50 m free on each side when the offset is zero.
        amplitude_x_reseau = noeud_x_max + marge_des_graphes_en_metre
        amplitude_y_reseau = noeud_y_max + marge_des_graphes_en_metre


        cadre_reseau_x1_egal_0 = 0
        cadre_reseau_x2_positif = noeud_x_max + marge_des_graphes_en_metre
        cadre_reseau_y1_egal_0 = 0
        cadre_reseau_y2_positif = noeud_y_max + marge_des_graphes_en_metre

    End Sub


    ''' <summary>
    ''' Truncates rather than rounds: each character after the first decimal point is deleted until
    ''' the point is followed by a comma, space or ")", and then the point itself is deleted.
    ''' Example: "12.34 5.6)" becomes "12.4 5.6)", then "12. 5.6)", then "12 5.6)", and at last "12
    ''' 5)".
    ''' </summary>
    Sub Arrondit_au_metre_les_coord_wkt_a_faire()
        For row_link_i = 1 To row_max_link
            If link_1_fixe(row_link_i).link_wkt_troncon_str.Contains(".") = True Then
                Do While link_1_fixe(row_link_i).link_wkt_troncon_str.Contains(".") = True
                    position_du_premier_point_dans_la_chaine = link_1_fixe(row_link_i).link_wkt_troncon_str.IndexOf(".")
                    If position_du_premier_point_dans_la_chaine > 0 Then
                        car_suivant = link_1_fixe(row_link_i).link_wkt_troncon_str.Substring(position_du_premier_point_dans_la_chaine + 1, 1)
                        ' Any other character directly after the point is treated as a fractional
                        ' digit and deleted.
                        If car_suivant <> "," And car_suivant <> " " And car_suivant <> ")" Then
                            link_1_fixe(row_link_i).link_wkt_troncon_str = _
                            link_1_fixe(row_link_i).link_wkt_troncon_str.Remove(position_du_premier_point_dans_la_chaine + 1, 1)
                        Else
                            link_1_fixe(row_link_i).link_wkt_troncon_str = _
                            link_1_fixe(row_link_i).link_wkt_troncon_str.Remove(position_du_premier_point_dans_la_chaine, 1)
                        End If
                    End If
                Loop
            End If
        Next row_link_i
    End Sub

    ''' <summary>
    ''' Reads ligne_wkt_expurgee as "X Y,X Y,...,X Y" with integer text. The start X runs up to the
    ''' first space and the start Y up to the first comma. Jumping past the last comma leaves only
    ''' the final point. Example: "10 20,30 40,50 60" gives start (10,20) and end (50,60).
    ''' </summary>
    Sub Recupere_coord_X_Y_debut_fin_troncon_seconde_methode_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet_pas_utilise()

        For row_link_i = 1 To row_max_link
            ' on retrouve X de debut
            ' on enleve tout devant X de debut 
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(" "), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(" "))
            ' on le met dans X_debut
            link_1_fixe(row_link_i).noeud_debut_X = CInt(coord_en_string)
            ' on enleve X debut et l espace derriere Y_de_debut devient le premier Y devant 
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.IndexOf(" ") + 1)

            'on retrouve Y de debut
            'on enleve tout apres et on le met dans Y_debut
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(","), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(","))
            'on le met dans Y_debut
            link_1_fixe(row_link_i).noeud_debut_Y = CInt(coord_en_string)
            ' on enleve Y_debut et le dernier X devient le premier X de la ligne_wkt_expurge
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.LastIndexOf(",") + 1)

            'on retrouve X_FIN
            ' on enleve tout apres X_de_fin 
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(" "), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(" "))
            ' on le met dans X_fin
            link_1_fixe(row_link_i).noeud_fin_X = CInt(coord_en_string)
            ' on enleve X_tin puis l espace devant pour que le dernier Y restant soit le premier Y 
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.IndexOf(" ") + 1)

            ' Once the end X and its space are removed, only the end Y is left; CInt rounds a
            ' decimal value and throws on non-numeric text.
            coord_en_string = ligne_wkt_expurgee

            'on le met dans Y_fin
            link_1_fixe(row_link_i).noeud_fin_Y = CInt(coord_en_string)

        Next row_link_i

    End Sub


    ''' <summary>
    ''' For each existing zone, marks reachable nodes by repeated sweeps over the directed links,
    ''' from start node to arrival node, until a sweep changes nothing. loop_i counts sweeps,
    ''' including that last one. A single sweep can pass along several links in list order, so the
    ''' count depends on link numbering as well as on hops.
    ''' </summary>
    Sub Calcul_de_la_dimension_brute_du_reseau()
        diametre_du_reseau = 0
        'on calcule les chemins les plus court entre les x 1,5 ou 2,7 , pour avoir un reperage du plus long chemin entre paire de zones.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_deja_atteint(row_i_noeud) = False
                Next row_i_noeud
                noeud_deja_atteint(noeud_row_de_la_zone_row_zone(row_zone_depart)) = True
                loop_i = 0
                Do
                    loop_i = loop_i + 1
                    aucun_cout_acces_noeud_modifie = True
                    For i = 1 To row_max_link
                        If noeud_deja_atteint(noeud_row_depart_du_row_link(i)) = True AndAlso noeud_deja_atteint(noeud_row_arrivee_du_row_link(i)) = False Then
                            noeud_deja_atteint(noeud_row_arrivee_du_row_link(i)) = True
                            aucun_cout_acces_noeud_modifie = False
                        End If
                    Next i
                Loop Until aucun_cout_acces_noeud_modifie = True Or loop_i > 199
                ' Counts of 190 or more are left out, which also covers searches stopped by the
                ' 200-sweep cap.
                If loop_i < 190 Then
                    If diametre_du_reseau < loop_i Then diametre_du_reseau = loop_i
                End If
            End If
        Next row_zone_depart
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Diameter of the network beetwen zones : " & CStr(diametre_du_reseau) & " links (shortest paths beetwen x 1,5 et x 2,7)")
        ' The iteration limit follows the diameter: a diameter of 12 gives 36. With no existing
        ' zone the diameter stays 0, and so does the limit.
        nb_max_loop = 3 * diametre_du_reseau
    End Sub

    ''' <summary>
    ''' ReDim without Preserve drops all earlier values, so calling this again clears every result
    ''' total. Upper bounds equal the counts, and the loops below start at 1, leaving index 0
    ''' unused.
    ''' </summary>
    Sub Declaration_Redim_des_variables_matrices_et_autres()
        ReDim matrices_type_veh_input(nbr_of_matrices_trips_input_utilisees, row_max_zone, row_max_zone)
        ReDim matrice_somme_veh_de_chaque_origine(nbr_of_matrices_trips_input_utilisees, row_max_zone)
        ReDim flux_a_affecter_input_veh(row_max_zone, row_max_zone)
        ReDim flux_deja_affecte_pour_type_veh_input(nbr_of_matrices_trips_input_utilisees, row_max_zone, row_max_zone)
        ReDim total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(nbr_of_matrices_trips_input_utilisees)
        ReDim nombre_de_modes_autorises_dans_la_matrice(nbr_of_matrices_trips_input_utilisees)
        ReDim coeff_mult_largeur_trait_dbl(nbre_de_scenarios)
        ReDim somme_matrice_input_total(nbre_de_scenarios, nbr_of_matrices_trips_input_utilisees)
        ReDim somme_matrice_input_zones_autorisees(nbre_de_scenarios, nbr_of_matrices_trips_input_utilisees)
        ReDim le_fichier_matrice_existe(nbr_of_matrices_trips_input_utilisees)
        ReDim nbre_trajets_pour_sub_parent_veh(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim nbre_trajets_tv(nbre_de_scenarios)
        ReDim nbre_trajets_uvp(nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_par_sub_parent(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim temps_total_trajets_par_sub_parent_en_s(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim temps_total_trajets_par_sub_parent_en_h(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_voies_reseau_ouvertes_au_sub_parent_en_km(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_moy_trajet_en_m(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_voies_reseau_en_km(nbre_de_scenarios)
        ReDim longueur_bandes_reseau_en_km(nbre_de_scenarios)
        ReDim IK_voie(nbre_de_scenarios)
        ReDim IK_bande(nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_TV(nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_uvp(nbre_de_scenarios)

        ' Zeroes per-scenario totals explicitly, although numeric arrays fresh from ReDim already
        ' hold their default values.
        For scenario_i = 1 To nbre_de_scenarios
            nbre_trajets_tv(scenario_i) = 0
            nbre_trajets_uvp(scenario_i) = 0

            longueur_voies_reseau_en_km(scenario_i) = 0
            longueur_bandes_reseau_en_km(scenario_i) = 0
            IK_voie(scenario_i) = 0
            IK_bande(scenario_i) = 0
            dist_totale_parcourue_en_km_TV(scenario_i) = 0
            dist_totale_parcourue_en_km_uvp(scenario_i) = 0
        Next scenario_i


        ' Input matrix totals are indexed by scenario and then by matrix, both from 1.
        For scenario_i = 1 To nbre_de_scenarios
            For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                somme_matrice_input_total(scenario_i, num_veh_matrice_trips_i) = 0
                somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i) = 0
            Next num_veh_matrice_trips_i
        Next scenario_i

        ' Per-mode indicators are indexed by mode first and scenario second, the reverse of the
        ' matrix totals above.
        For scenario_i = 1 To nbre_de_scenarios
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) = 0
                dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) = 0
                temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) = 0
                temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i) = 0
                longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) = 0
                longueur_moy_trajet_en_m(type_sub_parent_i, scenario_i) = 0
            Next type_sub_parent_i
        Next scenario_i
    End Sub

#End Region

End Class
