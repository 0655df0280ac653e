' Assigns the trips of one origin-destination pair onto network links for one vehicle matrix and
' one scenario. All state is shared through class fields such as the origin and destination zone
' rows, the matrix number, the scenario and the mode index, so the calls must run in order. First
' the potential calculation computes the cheapest generalized cost from the origin node to every
' node, for one start sub-mode and possibly a second one. Next the flags are cleared and the path
' is traced back from the destination node, flagging the links it uses. Last, the O-D flow is
' added to the flagged links. The two calibration routines size and zero the calibration arrays
' beforehand.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Public Class Form1
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Computes potentials (cheapest generalized cost from the origin zone node) with repeated
    ''' sweeps over all links, Bellman-Ford style. Nodes are not taken from a priority queue. It
    ''' also picks the start sub-mode and a possible second sub-mode, which the path tracing reads
    ''' later.
    ''' </summary>
    Public Sub Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine()
        For row_i_noeud = 1 To row_max_noeud
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                ' cout_gen_trajet_max marks a node as unreached for that sub-mode. Later tests of
                ' the form "< cout_gen_trajet_max" depend on this sentinel to tell reached nodes
                ' from unreached ones.
                potentiel_du_row_noeud_depuis_O(row_i_noeud, type_sub_parent_i) = cout_gen_trajet_max
            Next type_sub_parent_i
        Next row_i_noeud

        ' Zero means no start sub-mode has qualified yet. The fallback test on transit modes in
        ' the two-mode case reads this value.
        sub_mode_de_debut_du_trajet = 0
        'Initialisation des potentiels de la Zone O
        If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) = 1 Then
            ' For a single-mode matrix, the origin node gets potential 0 under each allowed
            ' sub-mode that meets three conditions: its parent class (VL or PL) matches the trip
            ' type, and the zone's leaving link is open to it. If several qualify, each one gets
            ' 0, but the last in loop order becomes the start sub-mode.
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                        If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_VL Then
                            ' Only the zone's single leaving link (row_troncon_partant) decides
                            ' whether a sub-mode can start here. Other links from the zone node
                            ' are not checked.
                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) Then
                                potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                                sub_mode_de_debut_du_trajet = type_sub_parent_i
                            End If
                        End If
                    End If
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                        If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_PL Then
                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) Then
                                potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                                sub_mode_de_debut_du_trajet = type_sub_parent_i
                            End If
                        End If
                    End If
                End If
            Next type_sub_parent_i
        End If

        'traitement 1er cas 
        'cas 1 : vp flexible au milieu et bouts piétons, ne peut être pris que l'un ou l'autre durant le trajet, connections immediates
        'ou 1er cas : vp flexible au milieu RECT bouts U-turn, ne peut être pris que l'un ou l'autre durant le trajet, connections immediates
        'Si a l'arrêt interdit de le changer par des U-Turn --> ne pourra jamais le changer --> momodetrajet_astreintauparent=momodetrajet (modetf=modedepart)
        If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) = 2 Then
            ' For combined car-plus-transit trips, car sub-modes are tried first. A transit
            ' sub-mode is only seeded at the origin if no car sub-mode could leave it.
            If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) Then
                                potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                                sub_mode_de_debut_du_trajet = type_sub_parent_i
                            End If
                        End If
                    End If
                Next type_sub_parent_i

                ' The transit fallback runs only when no car sub-mode was seeded, so a trip never
                ' starts with both.
                If sub_mode_de_debut_du_trajet = 0 Then
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC And sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) Then
                                potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                                sub_mode_de_debut_du_trajet = type_sub_parent_i
                            End If
                        End If
                    Next type_sub_parent_i
                End If
            End If
        End If
        ' The second sub-mode defaults to the start sub-mode, so single-mode trips carry the same
        ' index in both fields.
        second_sub_mode_de_fin_de_trajet_possible = sub_mode_de_debut_du_trajet

        'verifier s'il y a un autre mode possible/autorise pour chercher tous les plus courts chemins
        If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) > 1 Then
            ' The second sub-mode becomes the last allowed sub-mode, in index order, that differs
            ' from the start one. For example, with allowed sub-modes 1, 2 and 3 and start 1, the
            ' second ends as 3, and 2 is never explored.
            If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                        If type_sub_parent_i <> sub_mode_de_debut_du_trajet Then
                            second_sub_mode_de_fin_de_trajet_possible = type_sub_parent_i
                        End If
                    End If
                Next type_sub_parent_i
            End If
        End If

        ' Pass 1 relaxes the network under the start sub-mode. Pass 2 relaxes it under the second
        ' sub-mode, seeded from transfer nodes. Any later pass keeps the index set in pass 2.
        For pipo4 = 1 To nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i)
            'initialisation variables : noeud non deja atteint et plus court chemin
            If pipo4 = 1 Then
                'cas 1 : vp flexible au milieu et bouts piétons, ne peut être pris que l'un ou l'autre durant le trajet
                ' or cas 1 : vp flexible au milieu RECT bouts U-turn, ne peut être pris que l'un ou l'autre durant le trajet
                type_sub_parent_i = sub_mode_de_debut_du_trajet
            End If
            If pipo4 = 2 Then
                type_sub_parent_i = second_sub_mode_de_fin_de_trajet_possible
            End If

            ' In pass 1, only the origin node counts as reached. Links leave only from reached
            ' nodes, so the sweeps spread outward from it.
            If pipo4 = 1 Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_a_deja_ete_atteint(row_i_noeud) = False
                Next row_i_noeud
                noeud_a_deja_ete_atteint(noeud_row_de_la_zone_row_zone(row_zone_depart)) = True
            End If
            ' In pass 2, all reach flags are cleared. Only the transfer nodes seeded below can
            ' start second-mode paths; the origin is not reseeded.
            If pipo4 = 2 Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_a_deja_ete_atteint(row_i_noeud) = False
                Next row_i_noeud
            End If

            'cas 1 : vp flexible au milieu et bouts piétons, ne peut être pris que l'un ou l'autre durant le trajet
            ' or cas 1 : vp flexible au milieu RECT bouts U-turn, ne peut être pris que l'un ou l'autre durant le trajet
            'initialisation de la connectivité entre VP et TC a l'arrêt en des points ou les U-turn sont autorisés
            If pipo4 = 2 Then
                If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                    'attention les deux cas ne sont pas complémentaires et peuvent alors s'imbriquer
                    For row_i_noeud = 1 To row_max_noeud
                        If noeud(row_i_noeud).noeud_existe Then
                            ' At a transfer node that pass 1 reached, the second-mode potential is
                            ' the start-mode potential plus a fixed transfer cost, and the node is
                            ' marked reached. For example, a start-mode cost of 120 with a
                            ' transfer cost of 30 seeds the second mode at 150.
                            If noeud_est_correspondance_VP_TC_ou_TC_VP(row_i_noeud, scenario_i) Then
                                'cas 1 : vp flexible au milieu et bouts piétons, ne peut être pris que l'un ou l'autre durant le trajet
                                If potentiel_du_row_noeud_depuis_O(row_i_noeud, sub_mode_de_debut_du_trajet) < cout_gen_trajet_max Then
                                    potentiel_du_row_noeud_depuis_O(row_i_noeud, type_sub_parent_i) = potentiel_du_row_noeud_depuis_O(row_i_noeud, sub_mode_de_debut_du_trajet) + cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie
                                    noeud_a_deja_ete_atteint(row_i_noeud) = True
                                End If
                            End If
                        End If
                    Next row_i_noeud
                End If
            End If

            ' autoriser a utiliser les links ouverts au type de veh analayse (sub_mode_de_debut_du_trajet) ou a la VP1 et la VP2
            For row_link_i = 1 To row_max_link
                ' A link is used in this pass only if it is open to the sub-mode and it does not
                ' start at a zone node, unless that node is the origin. This keeps paths from
                ' passing through other zones.
                troncon_a_utilise(row_link_i) = False
                If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then
                    If (Not noeud(noeud_row_depart_du_row_link(row_link_i)).est_une_zone) Or noeud_row_depart_du_row_link(row_link_i) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                        'cas 1 : vp flexible au milieu et bouts piétons = marche donc ne reste marche d'un bout a l'autre, que l'un ou l'autre durant le trajet
                        'ou si le necud de depart est en fait la zone origine = cas depart en voiture ou on peut y aller qu'en voiture et non en marchant 
                        '   ou en TC comme nouveau permis d'utilisateur
                        'si on part de la zone origine, seule la voiture peut en bougeer, les autres modes rattachés a la zone ne bougent pas
                        troncon_a_utilise(row_link_i) = True
                    End If
                End If
            Next row_link_i

            ' loop_i counts sweeps. derniere_loop_avec_modif records the last sweep that lowered
            ' any potential and drives the stop rule below.
            loop_i = 0
            derniere_loop_avec_modif = 1
            Do
                loop_i += 1
                aucun_cout_acces_noeud_modifie = True
                For row_link_i = 1 To row_max_link
                    If troncon_a_utilise(row_link_i) Then
                        ' A link whose start node is unreached cannot give a useful cost, so it is
                        ' skipped.
                        If noeud_a_deja_ete_atteint(noeud_row_depart_du_row_link(row_link_i)) Then
                            'Si le potentiel du noeud de départ du link integrent depuis la zone d'origine est inferieur au cout actuel le long de la route
                            pipo_potentiel_debut_int = potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), type_sub_parent_i)
                            ' This pre-check skips the cost lookup when the end node's potential
                            ' is already no greater than the start node's.
                            If potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) > pipo_potentiel_debut_int Then
                                pipo_cout_troncon_int = cout_generalise_troncon_ds_trafic(row_link_i)
                                ' A transit sub-mode on a link closed to VL/PL traffic uses the
                                ' dedicated-lane cost instead of the in-traffic cost. The backward
                                ' tracing applies the same rule, so both passes see the same
                                ' values.
                                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC And Not link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                                    pipo_cout_troncon_int = cout_generalise_troncon_TC_site_propre(row_link_i)
                                End If

                                ' The end node is lowered only on a strict improvement. For
                                ' example, a start of 100 and a link cost of 25 against an end of
                                ' 140 sets the end to 125 and marks it reached.
                                If pipo_potentiel_debut_int + pipo_cout_troncon_int < potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) Then
                                    'on peut atteindre le noeud de fin du link par le noeud de debut
                                    potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) = pipo_potentiel_debut_int + pipo_cout_troncon_int
                                    noeud_a_deja_ete_atteint(Me.noeud_row_arrivee_du_row_link(row_link_i)) = True
                                    aucun_cout_acces_noeud_modifie = False
                                End If
                            End If
                        End If
                    End If
                Next row_link_i
                ' longueur_max_chemin_atteinte keeps the largest sweep count seen across all
                ' calls. It is not reset here.
                If loop_i > longueur_max_chemin_atteinte Then
                    longueur_max_chemin_atteinte = loop_i
                End If
                If Not aucun_cout_acces_noeud_modifie Then
                    derniere_loop_avec_modif = loop_i
                End If
            Loop Until (loop_i > derniere_loop_avec_modif + 3) Or (loop_i > nb_max_loop)
            ' loop_max records the largest final sweep count over all passes and calls.
            If Me.loop_max < loop_i Then
                loop_max = loop_i
            End If
        Next pipo4

    End Sub
    ''' <summary>
    ''' Clears every path flag for every link and sub-mode. The tracing routine only ever sets flags
    ''' to True. Without this reset, links from earlier O-D pairs would stay flagged and would
    ''' receive this pair's flow in the flow update.
    ''' </summary>
    Public Sub Reinit_de_la_liste_des_links_du_plus_court_chemin()
        For row_link_i = 1 To row_max_link
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = False
            Next type_sub_parent_i
        Next row_link_i
    End Sub
	''' <summary>
	''' Walks back from the destination node to the origin. At each node it takes an incoming link
	''' whose start potential plus cost equals the current potential exactly, and flags that link
	''' for the active sub-mode.
	''' </summary>
	Public Sub Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O()
		' A count of 0 means a single leg is traced. A count of 1 means a second-mode leg is
		' traced first, then a start-mode leg.
		nombre_de_correspondance_pour_cet_O_D = 0

		'Potentiel de la zone de destination
        If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) > 1 Then
            ' The second sub-mode is used at the destination only if it is strictly cheaper. On a
            ' tie, the trip is treated as having no transfer and uses the start sub-mode.
            If potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), second_sub_mode_de_fin_de_trajet_possible) < potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet) Then
                potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), second_sub_mode_de_fin_de_trajet_possible)
                nombre_de_correspondance_pour_cet_O_D = 1 'une correspondance dans ce trajet
            Else
                potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet)
                nombre_de_correspondance_pour_cet_O_D = 0
            End If
        Else
            ' For single-mode matrices, the destination cost always comes from the start sub-mode.
            potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet)
            nombre_de_correspondance_pour_cet_O_D = 0
        End If

        'pas de trajet possible, donc pas de remontée intéressante pour déterminer les links utilisés est intéressante
        If flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) > 0 Then
            ' The walk starts at the destination zone node, with its chosen potential as the cost
            ' still to explain.
            noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_de_la_zone_row_zone(row_zone_arrivee)
            potentiel_row_noeud_en_cours_int = potentiel_de_la_zone_de_destination

            origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False

            '2eme sub_mode de fin de trajet s'il y en a un ou celui de debut s'il y a qu'un mode possible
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

                ' Leg 1 ends at the transfer node because no incoming link matches there. That
                ' node's second-mode potential came from the transfer seed, not from a link, so
                ' the "no link added" exit hands over to leg 2 at that node.
                If Not origine_chemin_atteinte_en_remontant_de_la_zone_arrivee Then
                    'intègration de la correspondance su sub_mode_de_debut_du_trajet si incomplete
                    If pipo4 = 2 Then
                        If type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                            If noeud_est_correspondance_VP_TC_ou_TC_VP(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, scenario_i) Then
                                pipo_potentiel_avant_correspondance_int = potentiel_du_row_noeud_depuis_O(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, sub_mode_de_debut_du_trajet)
                                If potentiel_row_noeud_en_cours_int = pipo_potentiel_avant_correspondance_int + cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie Then
                                    potentiel_row_noeud_en_cours_int = pipo_potentiel_avant_correspondance_int
                                End If
                            End If
                        End If
                    End If

                    loop_i = 0
                    ' Each pass of this outer loop moves the walk back one link. It ends at the
                    ' origin, when no matching link is found, or once nb_max_loop is passed.
                    Do
                        loop_i = loop_i + 1

                        aucun_link_ajoute_bool = True
                        If Not origine_chemin_atteinte_en_remontant_de_la_zone_arrivee Then
                            'recherche si link arrivant a se noeud 
                            '   a fait partie du plus court chemin
                            '   et prise en compte de ses troncons
                            '  --> end of loop loop_i
                            '  --> begin loop_i+1 recherchant le link du plus court chemin parmi 
                            'les links amenant au noeud_row_depart_du_row_link(lien_precedent)
                            'et le troncon precedent prend la valeur de lien_precedent
                            loop_j = 0
                            link_arrivant_a_ce_noeud_ajoute_bool = False
                            ' Incoming links are scanned in list order, and the first exact match
                            ' is taken. When several predecessors give equal-cost paths, only the
                            ' first one listed is flagged.
                            Do
                                loop_j = loop_j + 1
                                pipaf = nbre_de_troncons_arrivant_au_row_noeud(noeud_row_en_cours_du_chemin_en_partant_de_la_fin)
                                ' A node with no incoming links logs a non-critical warning. With
                                ' pipaf = 0, the inner loop ends after one pass, and since no link
                                ' was added, the outer loop ends too.
                                If pipaf = 0 Then
                                    Proc_warning_non_critical_without_termination("jkhgdfjhgdqfjkgqsjkdfhg")
                                Else

                                    ' loop_j indexes this node's list of incoming links, from 1 up
                                    ' to its count, pipaf.
                                    row_troncon_en_cours = row_troncons_arrivants_au_row_noeud(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, loop_j)

                                    If link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) Then
                                        pipo_potentiel_debut_int = potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_troncon_en_cours), type_sub_parent_i)
                                        ' Only predecessors with a strictly lower potential are
                                        ' considered. A predecessor reached over a zero-cost link
                                        ' is therefore never stepped back to, which prevents
                                        ' walking in circles.
                                        If pipo_potentiel_debut_int < potentiel_row_noeud_en_cours_int Then
                                            pipo_cout_troncon_int = cout_generalise_troncon_ds_trafic(row_troncon_en_cours)
                                            ' This applies the same cost choice as the forward
                                            ' sweeps, so the equality test can match the values
                                            ' they produced.
                                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC And Not link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                                                pipo_cout_troncon_int = cout_generalise_troncon_TC_site_propre(row_troncon_en_cours)
                                            End If
                                            ' Exact equality is required. Any difference between
                                            ' the cost used here and the cost used in the forward
                                            ' pass leaves the walk stuck at this node.
                                            If pipo_potentiel_debut_int + pipo_cout_troncon_int = potentiel_row_noeud_en_cours_int Then
                                                noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_depart_du_row_link(row_troncon_en_cours)
                                                potentiel_row_noeud_en_cours_int = pipo_potentiel_debut_int

                                                ' The flag is set per sub-mode, which lets the flow
                                                ' update apply each sub-mode's own coefficients to
                                                ' its own leg.
                                                est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_troncon_en_cours, type_sub_parent_i) = True
                                                aucun_link_ajoute_bool = False
                                                link_arrivant_a_ce_noeud_ajoute_bool = True

                                                ' Reaching the origin zone node ends both loops and
                                                ' skips any remaining leg.
                                                If noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                                    origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Loop Until (link_arrivant_a_ce_noeud_ajoute_bool = True) Or loop_j >= pipaf
                        End If
                    Loop Until origine_chemin_atteinte_en_remontant_de_la_zone_arrivee Or aucun_link_ajoute_bool Or loop_i > nb_max_loop
                End If
            Next pipo4
        End If

		'Vérification si arborescence ne part pas en boucle
		If loop_i > longueur_max_chemin_parametre Then
			' At this point loop_i holds the step count of the last traced leg, not the forward
			' sweep count. The message is logged when that count exceeds the configured maximum
			' path length.
			Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Length max of path (" & longueur_max_chemin_parametre & ") a ete atteinte beetwen the zones " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " (row " & row_zone_depart & " et " & row_zone_arrivee & ") pour type veh " & num_veh_matrice_trips_i)
			Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        End If
    End Sub
    ''' <summary>
    ''' Sizes the calibration arrays only when calibration is on. ReDim without Preserve drops
    ''' earlier contents. Zone, link, calibration-point and iteration counts must already be set.
    ''' </summary>
    Public Sub Redim_redressement_flux()
        If avec_recalage Then

            ' This holds the flow per origin zone, destination zone and calibration point, so its
            ' size grows with the square of the zone count.
            ReDim link_de_calage_flux_od(row_max_zone, row_max_zone, nombre_total_de_points_de_calage)

            ' The step-1 copy adds an iteration dimension, which multiplies the per-point O-D
            ' array by Nbre_d_iterations_max_each_step.
            ReDim link_step1_iteration_de_calage_flux_od(Nbre_d_iterations_max_each_step, row_max_zone, row_max_zone, nombre_total_de_points_de_calage)
            ReDim link_de_calage_flux_tot(nombre_total_de_points_de_calage)

            ReDim matrices_a_caler_input_total_Origine(row_max_zone)
            ReDim matrices_a_caler_input_total_Destination(row_max_zone)
            ReDim matrices_type_veh_input_calee(row_max_zone, row_max_zone)
            ' This holds one correction coefficient per link, which the reset routine sets to 1.
            ReDim coeff_redressement_du_troncon(row_max_link)
        End If
    End Sub
    ''' <summary>
    ''' Zeroes the calibration sums and sets each link coefficient to 1, the neutral factor. It must
    ''' follow Redim_redressement_flux, since it indexes arrays sized there.
    ''' </summary>
    Public Sub Remise_a_zero_calage_redressement_flux()
        If avec_recalage Then
            ' The origin and destination total arrays are indexed by zone row.
            For row_i_zone = 1 To row_max_zone
                matrices_a_caler_input_total_Origine(row_i_zone) = 0
                matrices_a_caler_input_total_Destination(row_i_zone) = 0
            Next row_i_zone

            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    ' The calibrated matrix is cleared cell by cell over all zone pairs.
                    matrices_type_veh_input_calee(row_i_zone, row_j_zone) = 0
                Next row_j_zone
            Next row_i_zone

            'attention taille variable de link_de_calage_flux_od...
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    ' The inner bound uses nombre_total_de_points_de_calage, which must match the
                    ' size used in Redim.
                    For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                        'calage par link
                        link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage) = 0

                        ' iteration_i is a class field used here as the loop counter. After this
                        ' loop, it holds Nbre_d_iterations_max_each_step + 1, and the step-1 flow
                        ' update indexes with that same field.
                        For iteration_i = 1 To Nbre_d_iterations_max_each_step
                            link_step1_iteration_de_calage_flux_od(iteration_i, row_i_zone, row_j_zone, row_link_de_calage) = 0
                        Next iteration_i
                    Next row_link_de_calage
                Next row_j_zone
            Next row_i_zone

            'calage total
            For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                'non lié aux zones et au couple OD
                link_de_calage_flux_tot(row_link_de_calage) = 0
            Next row_link_de_calage

            ' A coefficient of 1 leaves link flows unchanged until calibration changes it.
            For row_link_i = 1 To row_max_link
                coeff_redressement_du_troncon(row_link_i) = 1
            Next row_link_i

        End If
    End Sub
	''' <summary>
	''' Adds the current O-D flow to every flagged link under each allowed sub-mode. Vehicles are
	''' weighted by coeff_tv, equivalent units by coeff_uvp, and the raw count goes to the per-mode
	''' output. For example, a flow of 50 with coeff_uvp 2 adds 100 to the link's equivalent-unit
	''' total.
	''' </summary>
	Public Sub Mise_a_jour_debits_apres_chaque_plus_court_chemin_OD()

        '    -------------------------------------------------------------
        '    | Affectation du trafic dans le link
        '    -------------------------------------------------------------
        For row_link_i = 1 To row_max_link

            ' If a link is flagged for two sub-mode legs, the flow is added once under each of
            ' them.
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                    If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) Then
                        'arbo 0 (mono)
                        debits_tv_link(scenario_i, 0, row_link_i) = debits_tv_link(scenario_i, 0, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                        debits_uvp_link(scenario_i, 0, row_link_i) = debits_uvp_link(scenario_i, 0, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                        ' The per-mode output takes the unweighted flow, so it counts trips rather
                        ' than vehicle or equivalent units.
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)

                        'arbo multiples
                        If creer_les_fichiers_arbo_0_1_2 > 0 Then
                            ' For each selected link (arbo), this path's flow is also stored under
                            ' that arbo's index, but only when the path uses that arbo's link
                            ' under the same sub-mode. This builds per-link select-link loads.
                            For row_arbo_i = 1 To nombre_d_arbo
                                'arbo d'ecant ou de jonction
                                If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_de_l_arbo(row_arbo_i), type_sub_parent_i) Then
                                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = debits_tv_link(scenario_i, row_arbo_i, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = debits_uvp_link(scenario_i, row_arbo_i, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                End If
                            Next row_arbo_i
                        End If

                    End If
                End If
            Next type_sub_parent_i

        Next row_link_i

        ' For the matrix being calibrated, the O-D flow is recorded against each calibration point
        ' whose link this path uses, per O-D pair. Later calibration can then tell which pairs
        ' feed each count point.
        If avec_recalage Then
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                    If num_veh_matrice_trips_i = num_matrice_a_caler Then
                        'Le calage 
                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            '    -------------------------------------------------------------
                            '    | determination des liens de calage parcourusppour le 
                            '    | pour le trajet O-D
                            '    -------------------------------------------------------------
                            If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_du_point_de_calage(row_link_de_calage), type_sub_parent_i) Then
                                'calage par link
                                link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_link_de_calage) = link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_link_de_calage) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                            End If
                        Next row_link_de_calage
                    End If
                End If
            Next type_sub_parent_i
        End If

        'pour a matrice avec voyage, on ajoute pour les débits entre coefficiement de redressement
		If step_affectation = 1 Then
			' In assignment step 1, the same loads are also stored per iteration, under the shared
			' iteration_i field, separately from the running scenario totals.
			For row_link_i = 1 To row_max_link
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                        If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) Then
                            debits_step1_iteration_tv_link(iteration_i, 0, row_link_i) = debits_step1_iteration_tv_link(iteration_i, 0, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                            debits_step1_iteration_uvp_link(iteration_i, 0, row_link_i) = debits_step1_iteration_uvp_link(iteration_i, 0, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                            debits_step1_iteration_mode_veh_output_link(iteration_i, type_sub_parent_i, 0, row_link_i) = debits_step1_iteration_mode_veh_output_link(iteration_i, type_sub_parent_i, 0, row_link_i) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)

                            ' The per-iteration arbo loads follow the same rule as the scenario
                            ' totals: a link counts for an arbo only if the path also uses that
                            ' arbo's link.
                            If creer_les_fichiers_arbo_0_1_2 > 0 Then
                                For row_arbo_i = 1 To nombre_d_arbo
                                    If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_de_l_arbo(row_arbo_i), type_sub_parent_i) Then
                                        debits_step1_iteration_tv_link(iteration_i, row_arbo_i, row_link_i) = debits_step1_iteration_tv_link(iteration_i, row_arbo_i, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                        debits_step1_iteration_uvp_link(iteration_i, row_arbo_i, row_link_i) = debits_step1_iteration_uvp_link(iteration_i, row_arbo_i, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                        debits_step1_iteration_mode_veh_output_link(iteration_i, type_sub_parent_i, row_arbo_i, row_link_i) = debits_step1_iteration_mode_veh_output_link(iteration_i, type_sub_parent_i, row_arbo_i, row_link_i) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    End If
                                Next row_arbo_i
                            End If

                        End If
                    End If
                Next type_sub_parent_i
			Next row_link_i

            ' The per-iteration calibration sums mirror the scenario-level ones, keyed
            ' additionally by iteration_i.
            If avec_recalage Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) Then
                        If num_veh_matrice_trips_i = num_matrice_a_caler Then
                            'Le calage 
                            For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                '    -------------------------------------------------------------
                                '    | determination des liens de calage parcourusppour le 
                                '    | pour le trajet O-D
                                '    -------------------------------------------------------------
                                If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_du_point_de_calage(row_link_de_calage), type_sub_parent_i) Then
                                    'calage par link
                                    link_step1_iteration_de_calage_flux_od(iteration_i, row_zone_depart, row_zone_arrivee, row_link_de_calage) = link_step1_iteration_de_calage_flux_od(iteration_i, row_zone_depart, row_zone_arrivee, row_link_de_calage) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                End If
                            Next row_link_de_calage
                        End If
                    End If
                Next type_sub_parent_i
            End If

        End If

    End Sub

End Class
