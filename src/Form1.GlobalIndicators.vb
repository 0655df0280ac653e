' Computes global indicators for the scenario selected by the shared index scenario_i, reading and
' writing Form1 arrays indexed by that scenario. One routine totals trips over the trip matrices
' that exist, and another adds each open link's uvp flow to the load of its arrival node. The main
' routine builds trip counts per sub parent and weighted tv and uvp totals, sums network lengths
' and flow-weighted travel times and distances over non-virtual links, then converts metres to km
' and seconds to hours. It ends by dividing the tv distance by network length to get the IK
' ratios. Another routine recreates a file that holds a single empty line.
Partial Public Class Form1
    Inherits Form

    Sub Enregistrement_nombre_de_trajet_total_du_scenario()
        'évalué seulement pour les véhicules
        nbre_trajets_all(scenario_i) = 0
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe Then
                nbre_trajets_all(scenario_i) = nbre_trajets_all(scenario_i) + somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i)
            End If
        Next
    End Sub

    Sub Mise_a_jour_charge_des_noeuds()
        ' Charges are not zeroed here, so each call adds to the node loads already stored for this
        ' scenario.
        For i = 1 To row_max_link_dont_connecteurs 'Calcul uvp au noeud
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Every node row is scanned to find the arrival node of link i. The flow is added
                ' only if that node exists, and only to that one node.
                For row_i_noeud = 1 To row_max_noeud
                    If Nodes(row_i_noeud).noeud_existe Then
                        If row_i_noeud = noeud_row_arrivee_du_row_link(i) Then
                            ' Column 0 of the uvp flow table is the one accumulated.
                            charge_row_noeud(row_i_noeud, scenario_i) = charge_row_noeud(row_i_noeud, scenario_i) + debits_uvp_link(scenario_i, 0, i)
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    Sub Fichier_duree_1_scenario_ne_sert_pas(fichier As String)
        'cette fonction est inutile
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        ' The file is first deleted if present and then recreated holding only a line terminator.
        Dim sw As New System.IO.StreamWriter(fichier)
        sw.WriteLine("")
        sw.Close()
    End Sub

    Sub Calcul_indicateurs_globaux_base_pour_le_scenario()
        'evaluer le tps total de tous les trajets pour chaque sub parent (en utilisant leurs link sur lesquels ils sont autorisés (pour le sub parent) et passent effectivement)
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe Then
                    ' A matrix's trip sum is added to every sub parent allowed in it. For example,
                    ' a matrix of 100 trips with coeff_uvp 2 adds 200 to the uvp total.
                    If sub_mode_parent_autorise_dans_la_matrice(row_veh_matrice_trips_i, type_sub_parent_i) Then
                        ' These totals add to their stored values rather than being reset, so they
                        ' must hold zero before a single pass.
                        nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) = nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) + somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i)
                        nbre_trajets_tv(scenario_i) = nbre_trajets_tv(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i)
                        nbre_trajets_uvp(scenario_i) = nbre_trajets_uvp(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i)
                    End If
                End If
            Next
        Next

        'Evaluer les indicateurs de base de PERF pour la référence
        'indicateurs globaux sur le réseau
        'Longueurs du réseau ou disponible pour les sub_parents
        For row_link_i = 1 To row_max_link_dont_connecteurs
            ' Virtual connectors are left out of every length, time and distance total.
            If Not link_1_fixe(row_link_i).est_connecteur_virtuel Then
                longueur_voies_reseau_en_km(scenario_i) = longueur_voies_reseau_en_km(scenario_i) + link_1_fixe(row_link_i).longueur_en_m
                ' Lanes and bands get the same metre sum, so the two IK values below come out
                ' equal whenever both are computed.
                longueur_bandes_reseau_en_km(scenario_i) = longueur_bandes_reseau_en_km(scenario_i) + link_1_fixe(row_link_i).longueur_en_m
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then
                        ' Lengths are summed in metres despite the km names. The division by 1000
                        ' below converts them, for example 2500 m + 1500 m gives 4 km.
                        longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) = longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) + link_1_fixe(row_link_i).longueur_en_m
                    End If
                Next
            End If
        Next
        longueur_voies_reseau_en_km(scenario_i) = longueur_voies_reseau_en_km(scenario_i) / 1000.0#
        longueur_bandes_reseau_en_km(scenario_i) = longueur_bandes_reseau_en_km(scenario_i) / 1000.0#
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) = longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) / 1000.0#
        Next

        'tps total de parcours et distance totale parcourue par sub-parent
        'tps total de parcours et distance totale parcourue pour les sub parents utilisant chaque link par son type 
        For row_link_i = 1 To row_max_link_dont_connecteurs
            If Not link_1_fixe(row_link_i).est_connecteur_virtuel Then
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then
                        ' Adds the loaded travel time multiplied by the sub parent's flow on the
                        ' link, giving vehicle-seconds.
                        temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) = temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) + link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) = dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) + link_1_fixe(row_link_i).longueur_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        ' The tv and uvp distances weight each sub parent's vehicle-metres by its
                        ' coefficient before summing.
                        dist_totale_parcourue_en_km_TV(scenario_i) = dist_totale_parcourue_en_km_TV(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * link_1_fixe(row_link_i).longueur_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        dist_totale_parcourue_en_km_uvp(scenario_i) = dist_totale_parcourue_en_km_uvp(scenario_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * link_1_fixe(row_link_i).longueur_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                    End If
                Next
            End If
        Next
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) = dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) / 1000.0#
        Next
        dist_totale_parcourue_en_km_TV(scenario_i) = dist_totale_parcourue_en_km_TV(scenario_i) / 1000.0#
        dist_totale_parcourue_en_km_uvp(scenario_i) = dist_totale_parcourue_en_km_uvp(scenario_i) / 1000.0#
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ' The hours go into a separate array, and the seconds totals are kept.
            temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i) = temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) / 3600.0#
        Next
        ' CInt rounds to the nearest integer, with halves going to the even one. For example, 1250
        ' tv-km over 4 km gives 312.5, which becomes 312. When the length is zero the ratio is not
        ' computed and the earlier IK value stays.
        If longueur_voies_reseau_en_km(scenario_i) > 0 Then IK_voie(scenario_i) = CInt(dist_totale_parcourue_en_km_TV(scenario_i) / longueur_voies_reseau_en_km(scenario_i))
        If longueur_bandes_reseau_en_km(scenario_i) > 0 Then IK_bande(scenario_i) = CInt(dist_totale_parcourue_en_km_TV(scenario_i) / longueur_bandes_reseau_en_km(scenario_i))
    End Sub

End Class
