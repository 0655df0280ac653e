' Checks the road network for ends that are close but not joined, duplicate links and busy end
' nodes, and resets and sizes the arrays used for each scenario. The checks compare links pairwise
' through noeud_row_depart_du_row_link, noeud_row_arrivee_du_row_link and link_1_fixe, and write
' counts and a capped list of sample ids through Affichage_verbose_log_fenetre_log_retour_ligne.
' Nombre_de_troncons_vers_et_depuis_noeuds builds the table of links arriving at each node, and
' Calcul_de_la_dimension_brute_du_reseau_a_refaire derives nb_max_loop from a reachability count.
' Declaration_Redim_des_variables_matrices_et_autres needs the zone, matrix, scenario and mode
' counts set first.
Imports System.Globalization.CultureInfo
Imports System.Math

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Tests every ordered pair (i, k) of link rows up to row_max_des_links_hors_connecteurs,
    ''' comparing the start node of i with the end node of k. The work therefore grows with the
    ''' square of the link count, and one link can be counted several times, once for each nearby
    ''' end.
    ''' </summary>
    Public Sub List_links_trop_proches()
        nbre_links_0_1_m = 0
        nbre_links_1_2_m = 0
        nbre_links_2_3_m = 0
        nbre_links_3_4_m = 0

        ' Sized 0..20 with index 0 unused, so the running count doubles as the storage index.
        ReDim liste_des_20_links_0_1(20)
        ReDim liste_des_20_links_1_2(20)
        For i = 1 To 20
            liste_des_20_links_0_1(i) = 0
            liste_des_20_links_1_2(i) = 0
        Next

        For row_link_i = 1 To row_max_des_links_hors_connecteurs
            For row_link_k = 1 To row_max_des_links_hors_connecteurs
                If row_link_i <> row_link_k Then
                    ' Pairs that share the node row are already connected and are skipped.
                    If noeud_row_depart_du_row_link(row_link_i) <> noeud_row_arrivee_du_row_link(row_link_k) Then
                        ' Each axis is squared and tested against 16, which is 4 m squared, before
                        ' the other axis is computed, so most distant pairs are rejected early.
                        pipotage_double_1 = (Nodes(noeud_row_arrivee_du_row_link(row_link_k)).x_qgis - Nodes(noeud_row_depart_du_row_link(row_link_i)).x_qgis) ^ 2
                        If pipotage_double_1 <= 16 Then
                            pipotage_double_2 = (Nodes(noeud_row_arrivee_du_row_link(row_link_k)).y_qgis - Nodes(noeud_row_depart_du_row_link(row_link_i)).y_qgis) ^ 2
                            If pipotage_double_2 <= 16 Then
                                ' The bands compare squared distance, so no square root is needed:
                                ' (0,1] is under 1 m, (1,4] is 1–2 m, (4,9] is 2–3 m and (9,16] is
                                ' 3–4 m. For example, dx = 1.5 and dy = 1 give 2.25 + 1 = 3.25,
                                ' which is the 1–2 m band. With dx = dy = 3.5 both axes pass but
                                ' the sum is 24.5, which matches no band, and neither does a sum
                                ' of exactly 0.
                                pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                                If pipotage_double_4 > 0 And pipotage_double_4 <= 1 Then
                                    nbre_links_0_1_m = nbre_links_0_1_m + 1
                                    ' The count keeps growing for the report, but the id of link i
                                    ' is stored only while the count is at most 20.
                                    If nbre_links_0_1_m <= 20 Then
                                        liste_des_20_links_0_1(nbre_links_0_1_m) = link_1_fixe(row_link_i).id_link
                                    End If
                                End If
                                If pipotage_double_4 > 1 And pipotage_double_4 <= 4 Then
                                    nbre_links_1_2_m = nbre_links_1_2_m + 1
                                    If nbre_links_1_2_m <= 20 Then
                                        liste_des_20_links_1_2(nbre_links_1_2_m) = link_1_fixe(row_link_i).id_link
                                    End If
                                End If
                                If pipotage_double_4 > 4 And pipotage_double_4 <= 9 Then nbre_links_2_3_m = nbre_links_2_3_m + 1
                                If pipotage_double_4 > 9 And pipotage_double_4 <= 16 Then nbre_links_3_4_m = nbre_links_3_4_m + 1
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' With every band empty, this check writes nothing to the log.
        If nbre_links_0_1_m > 0 Or nbre_links_1_2_m > 0 Or nbre_links_2_3_m > 0 Or nbre_links_3_4_m > 0 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "___________________________________________________")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Links ends not connected but very close :")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "  (note that all the coordinates are truncated to the meter)")

            If nbre_links_0_1_m > 0 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    " & CStr(nbre_links_0_1_m) & " links less than 1 meter apart (probably errors - Check the road links layer)")
            If nbre_links_1_2_m > 0 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    " & CStr(nbre_links_1_2_m) & " links between 1 and 2 meters apart")
            If nbre_links_2_3_m > 0 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    " & CStr(nbre_links_2_3_m) & " links between 2 and 3 meters apart")
            If nbre_links_3_4_m > 0 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    " & CStr(nbre_links_3_4_m) & " links between 3 and 4 meters apart (probably roundabouts and intersections)")

            If nbre_links_0_1_m > 0 Then
                ' At 20 or more, exactly 20 ids are listed; below that the loop stops at the
                ' count, so empty slots are never printed.
                If nbre_links_0_1_m >= 20 Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "First 20 links less than 1 meter apart : ")
                    For i = 1 To 20
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_20_links_0_1(i)))
                    Next
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

                Else
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(nbre_links_0_1_m) & " links less than 1 meter apart : ")
                    For i = 1 To nbre_links_0_1_m
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_20_links_0_1(i)))
                    Next
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

                End If
            End If
            If nbre_links_1_2_m > 0 Then
                If nbre_links_1_2_m >= 20 Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "First 20 links separated by 1 to 2 meters : ")
                    For i = 1 To 20
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_20_links_1_2(i)))
                    Next
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
                Else
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(nbre_links_1_2_m) & " links separated by 1 to 2 meters : ")
                    For i = 1 To nbre_links_1_2_m
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_20_links_1_2(i)))
                    Next
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports pairs of links with equal start and end coordinates, category, three cost factors
    ''' and est_arbo, and vertex counts within 2. Because k starts at i + 1, each unordered pair is
    ''' tested once, and the id of the earlier link i is stored. The coordinates are compared by
    ''' direction, so a copy with start and end swapped is not reported.
    ''' </summary>
    Public Sub List_links_identiques()
        nbre_links_identiques = 0

        ReDim liste_des_50_links_identiques(50)
        For i = 1 To 50
            liste_des_50_links_identiques(i) = 0
        Next
        For row_link_i = 1 To row_max_des_links_hors_connecteurs - 1

            For row_link_k = row_link_i + 1 To row_max_des_links_hors_connecteurs

                If row_link_i <> row_link_k Then

                    ' The last two tests accept a vertex difference of up to 2: 10 against 12
                    ' passes, and 10 against 13 fails because 10 + 3 > 13 is false.
                    If link_1_fixe(row_link_i).debut_X = link_1_fixe(row_link_k).debut_X AndAlso
                        link_1_fixe(row_link_i).debut_Y = link_1_fixe(row_link_k).debut_Y AndAlso
                        link_1_fixe(row_link_i).fin_X = link_1_fixe(row_link_k).fin_X AndAlso
                        link_1_fixe(row_link_i).fin_Y = link_1_fixe(row_link_k).fin_Y AndAlso
                        link_1_fixe(row_link_i).row_category = link_1_fixe(row_link_k).row_category AndAlso
                        link_1_fixe(row_link_i).cost_factor_x100_troncon_VL = link_1_fixe(row_link_k).cost_factor_x100_troncon_VL AndAlso
                        link_1_fixe(row_link_i).cost_factor_x100_troncon_PL = link_1_fixe(row_link_k).cost_factor_x100_troncon_PL AndAlso
                        link_1_fixe(row_link_i).cost_factor_x100_troncon_TC = link_1_fixe(row_link_k).cost_factor_x100_troncon_TC AndAlso
                        link_1_fixe(row_link_i).est_arbo = link_1_fixe(row_link_k).est_arbo AndAlso
                        (link_1_fixe(row_link_i).vertices_count < link_1_fixe(row_link_k).vertices_count + 3 And
                        link_1_fixe(row_link_i).vertices_count + 3 > link_1_fixe(row_link_k).vertices_count) Then

                        ' Three identical links form three pairs and add 3, so this counts pairs
                        ' rather than distinct links.
                        nbre_links_identiques = nbre_links_identiques + 1
                        ' Only the first 50 ids are kept, so that index stays within the array.
                        If nbre_links_identiques <= 50 Then liste_des_50_links_identiques(nbre_links_identiques) = link_1_fixe(row_link_i).id_link
                    End If

                End If
            Next
        Next

        If nbre_links_identiques > 0 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "___________________________________________________")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - " & CStr(nbre_links_identiques) & " duplicate links :")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "  (note that all the coordinates are truncated to the meter)")
            ' The "First 50" heading is written only when the list is full. The loop always runs
            ' 50 times but prints only up to the count.
            If nbre_links_identiques >= 50 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "First 50 duplicate links : ")
            For i = 1 To 50
                If i <= nbre_links_identiques Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_50_links_identiques(i)))
            Next
        End If
        ReDim liste_des_50_links_identiques(0)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
    End Sub

    ''' <summary>
    ''' For each link, counts the other links that start at the node where it ends, and builds a
    ''' histogram with buckets 0 to 5 plus bucket 6 for six or more. Up to 20 ids are kept for
    ''' bucket 5 and up to 20 for bucket 6.
    ''' </summary>
    Public Sub Nombre_links_from_links()
        Dim nbre_links_du_noeud_arrivee_link() As Integer
        Dim nbre_de_link_depuis_5_links(6) As Integer
        Dim liste_des_20_links_6_ou_5() As Integer
        Dim liste_des_20_links_avec_noeud_a_5_links() As Integer
        ReDim nbre_links_du_noeud_arrivee_link(row_max_des_links_hors_connecteurs)

        For i = 0 To 6
            nbre_de_link_depuis_5_links(i) = 0
        Next
        ReDim liste_des_20_links_6_ou_5(20)
        ReDim liste_des_20_links_avec_noeud_a_5_links(20)
        For i = 1 To 20
            liste_des_20_links_6_ou_5(i) = 0
            liste_des_20_links_avec_noeud_a_5_links(i) = 0
        Next

        For row_link_i = 1 To row_max_des_links_hors_connecteurs
            nbre_links_du_noeud_arrivee_link(row_link_i) = 0
            For row_link_k = 1 To row_max_des_links_hors_connecteurs
                If row_link_i <> row_link_k Then
                    If noeud_row_depart_du_row_link(row_link_k) = noeud_row_arrivee_du_row_link(row_link_i) Then nbre_links_du_noeud_arrivee_link(row_link_i) = nbre_links_du_noeud_arrivee_link(row_link_i) + 1
                End If
            Next

            If nbre_links_du_noeud_arrivee_link(row_link_i) <= 5 Then
                nbre_de_link_depuis_5_links(nbre_links_du_noeud_arrivee_link(row_link_i)) = nbre_de_link_depuis_5_links(nbre_links_du_noeud_arrivee_link(row_link_i)) + 1
            Else
                nbre_de_link_depuis_5_links(6) = nbre_de_link_depuis_5_links(6) + 1
            End If
            ' Math.Min folds every count above 6 into bucket 6, so the index stays within 0..6.
            ' The bucket was just incremented, so its value is this link's position in the list.
            ' For example, the 3rd link whose end node has 7 outgoing links is stored at position
            ' 3.
            If nbre_de_link_depuis_5_links(Math.Min(nbre_links_du_noeud_arrivee_link(row_link_i), 6)) <= 20 Then
                If nbre_links_du_noeud_arrivee_link(row_link_i) >= 6 Then liste_des_20_links_6_ou_5(nbre_de_link_depuis_5_links(6)) = link_1_fixe(row_link_i).id_link
                If nbre_links_du_noeud_arrivee_link(row_link_i) = 5 Then liste_des_20_links_avec_noeud_a_5_links(nbre_de_link_depuis_5_links(nbre_links_du_noeud_arrivee_link(row_link_i))) = link_1_fixe(row_link_i).id_link
            End If
        Next

        ' Buckets 3 and 4 also open the warning block, but they have no lines of their own, so in
        ' that case only the header is written.
        If nbre_de_link_depuis_5_links(3) > 0 Or nbre_de_link_depuis_5_links(4) > 0 Or nbre_de_link_depuis_5_links(5) > 0 Or nbre_de_link_depuis_5_links(6) > 0 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "___________________________________________________")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "  (note that all the coordinates are truncated to the meter)")
            If nbre_de_link_depuis_5_links(6) > 0 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    " & CStr(nbre_de_link_depuis_5_links(6)) & " links connected to 6 or more links (probably errors - Check the road links layer)")
            If nbre_de_link_depuis_5_links(5) > 0 Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    " & CStr(nbre_de_link_depuis_5_links(5)) & " links connected to 5 links")
            If nbre_de_link_depuis_5_links(6) > 0 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Links connected to 6 or more links : ")
                For i = 1 To 20
                    If i <= nbre_de_link_depuis_5_links(6) Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_20_links_6_ou_5(i)))
                Next
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
            End If
            If nbre_de_link_depuis_5_links(5) > 0 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "links connected to 5 links : ")
                For i = 1 To 20
                    If i <= nbre_de_link_depuis_5_links(5) Then Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(liste_des_20_links_avec_noeud_a_5_links(i)))
                Next
            End If
        End If

        ' The local arrays are shrunk before returning, so the histogram is not kept after the
        ' call.
        ReDim nbre_links_du_noeud_arrivee_link(0)
        ReDim liste_des_20_links_6_ou_5(0)
        ReDim liste_des_20_links_avec_noeud_a_5_links(0)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

    End Sub

    ''' <summary>
    ''' For each node row, gathers the link rows arriving at it, up to
    ''' row_max_link_dont_connecteurs. The first pass counts arrivals, and the largest count sets
    ''' the second dimension of row_troncons_arrivants_au_row_noeud. The second pass fills each
    ''' node's row from column 1 in link-row order. Both passes scan all links for every node, so
    ''' the cost is nodes times links.
    ''' </summary>
    Public Sub Nombre_de_troncons_vers_et_depuis_noeuds()

        ReDim nbre_de_troncons_arrivant_au_row_noeud(row_max_noeud)
        For row_i_noeud = 1 To row_max_noeud
            nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) = 0
        Next
        For row_i_noeud = 1 To row_max_noeud
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If noeud_row_arrivee_du_row_link(row_link_i) = row_i_noeud Then
                    nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) = nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) + 1
                End If
            Next
        Next
        nbre_max_de_troncons_arrivants_a_un_noeud = 0
        For row_i_noeud = 1 To row_max_noeud
            If nbre_max_de_troncons_arrivants_a_un_noeud < nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) Then nbre_max_de_troncons_arrivants_a_un_noeud = nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud)
        Next
        ' Example: with a maximum of 4, a node reached by links 3 and 8 gets (3, 8, 0, 0). A 0
        ' entry marks the end of a node's list.
        ReDim row_troncons_arrivants_au_row_noeud(row_max_noeud, nbre_max_de_troncons_arrivants_a_un_noeud)

        For row_i_noeud = 1 To row_max_noeud
            For i = 1 To nbre_max_de_troncons_arrivants_a_un_noeud
                row_troncons_arrivants_au_row_noeud(row_i_noeud, i) = 0
            Next
        Next

        For row_i_noeud = 1 To row_max_noeud
            ' i restarts for each node and ends at that node's count, which never exceeds the
            ' maximum, so the column stays in range.
            i = 0
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If noeud_row_arrivee_du_row_link(row_link_i) = row_i_noeud Then
                    i = i + 1
                    row_troncons_arrivants_au_row_noeud(row_i_noeud, i) = row_link_i
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Acts on the scenario in scenario_i, which the caller must set first. Loaded time and speed
    ''' restart from their free-flow values. A link without a positive free speed gets
    ''' cout_gen_trajet_max as its time and keeps its previous loaded speed. All of the scenario's
    ''' flows are then zeroed for every mode and for every arbo index from 0 to nombre_d_arbo.
    ''' </summary>
    Public Sub Mise_a_zero_debits_pour_le_scenario_i()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            If link_1_fixe(row_link_i).vitesse_en_ms_a_vide > 0 Then
                link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = link_1_fixe(row_link_i).tps_s_parcours_a_vide
                link_2_suite(scenario_i, row_link_i).vitesse_en_ms_en_charge = link_1_fixe(row_link_i).vitesse_en_ms_a_vide
            Else
                link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = cout_gen_trajet_max
            End If
        Next

        For row_link_i = 1 To row_max_link_dont_connecteurs
            For row_arbo_i = 0 To nombre_d_arbo
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = 0
                Next
                debits_tv_link(scenario_i, row_arbo_i, row_link_i) = 0
                debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = 0
            Next
        Next

        ' Iteration flows carry no scenario index, so all iterations are cleared each time a
        ' scenario is prepared.
        For iteration_i = 1 To Nbre_d_iterations_max
            For row_link_i = 1 To row_max_link_dont_connecteurs
                For row_arbo_i = 0 To nombre_d_arbo
                    debits_iteration_tv_link(iteration_i, row_arbo_i, row_link_i) = 0
                    debits_iteration_uvp_link(iteration_i, row_arbo_i, row_link_i) = 0
                Next
            Next
        Next

    End Sub
    ''' <summary>
    ''' Uses no scenario index, because these arrays are per link only.
    ''' </summary>
    Public Sub Remise_a_zero_tps_parcours_attention_pour_scenario_i()
        For row_link_i = 1 To row_max_link_dont_connecteurs
            cout_generalise_troncon_ds_trafic(row_link_i) = cout_gen_trajet_max
            cout_generalise_troncon_TC_site_propre(row_link_i) = cout_gen_trajet_max
        Next
        For row_link_i = 1 To row_max_link_dont_connecteurs
            Tps_parcours_en_charge_des_troncons_en_s(row_link_i) = link_1_fixe(row_link_i).tps_s_parcours_a_vide
        Next

    End Sub

    ''' <summary>
    ''' Converts a coordinate string to an Integer by removing text until no decimal separator is
    ''' left. Commas are turned into dots first, so both separators are handled the same way. The
    ''' loop ends only when no dot remains or the string is empty, so the conversion on return never
    ''' sees a fractional part. An empty input returns 0 without any conversion.
    ''' </summary>
    Public Function Tronque_au_metre_une_coordonnee_string(ma_coord_locale As String) As Integer
        Tronque_au_metre_une_coordonnee_string = 0
        If ma_coord_locale.Length > 0 Then
            ma_coord_locale = ma_coord_locale.Replace(",", ".")
            If ma_coord_locale.Contains(".") Then
                Do While ma_coord_locale.Contains(".") And ma_coord_locale.Length > 0
                    ma_coord_locale = Supprime_le_dernier_char(ma_coord_locale)
                Loop
            End If
            Tronque_au_metre_une_coordonnee_string = ma_coord_locale
        End If

    End Function

    ''' <summary>
    ''' For each link row, reads ligne_wkt_expurgee as follows: the start X is the text before the
    ''' first space, and the start Y runs up to the next comma. Everything up to the last comma is
    ''' then dropped, and the final pair gives the end X and end Y. For "10 20,30 40,50 60" this
    ''' yields 10, 20, 50 and 60, skipping the middle vertices. If a space or comma is missing,
    ''' IndexOf returns -1 and Remove throws.
    ''' </summary>
    Public Sub Recupere_coord_X_Y_debut_fin_troncon_seconde_methode_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet_pas_utilise()

        For row_link_i = 1 To row_max_link_dont_connecteurs
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(" "), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(" "))
            link_1_fixe(row_link_i).debut_X = coord_en_string
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.IndexOf(" ") + 1)
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(","), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(","))
            link_1_fixe(row_link_i).debut_Y = coord_en_string
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.LastIndexOf(",") + 1)
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(" "), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(" "))
            link_1_fixe(row_link_i).fin_X = coord_en_string
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.IndexOf(" ") + 1)
            coord_en_string = ligne_wkt_expurgee
            link_1_fixe(row_link_i).fin_Y = coord_en_string

        Next
    End Sub

    ''' <summary>
    ''' For each existing zone, starts from the node row with the same index as the zone row. It
    ''' then repeatedly scans all links, marking the end node of any link whose start is already
    ''' marked. loop_i counts the scans, including the final one that changes nothing, and the
    ''' largest count over all zones becomes diametre_du_reseau.
    ''' </summary>
    Public Sub Calcul_de_la_dimension_brute_du_reseau_a_refaire()
        diametre_du_reseau = 0

        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_deja_atteint(row_i_noeud) = False
                Next
                noeud_deja_atteint(row_zone_depart) = True
                loop_i = 0
                Do
                    loop_i = loop_i + 1
                    aucun_cout_acces_noeud_modifie = True
                    For i = 1 To row_max_link_dont_connecteurs
                        ' Marks take effect within the same scan. With zone→A listed before A→B,
                        ' one scan marks both and the count is 2. In the reverse order, A is not
                        ' yet marked when A→B is checked, so the count is 3. The count is
                        ' therefore at most the deepest hop count plus one and depends on link
                        ' order.
                        If noeud_deja_atteint(noeud_row_depart_du_row_link(i)) Then
                            If Not noeud_deja_atteint(noeud_row_arrivee_du_row_link(i)) Then
                                noeud_deja_atteint(noeud_row_arrivee_du_row_link(i)) = True
                                aucun_cout_acces_noeud_modifie = False
                            End If
                        End If
                    Next
                Loop Until aucun_cout_acces_noeud_modifie Or loop_i > 199

                ' Zones that hit the 200-scan limit, or need 190 or more scans, are left out of
                ' the diameter.
                If loop_i < 190 Then
                    If diametre_du_reseau < loop_i Then diametre_du_reseau = loop_i
                End If
            End If
        Next

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Diameter of the network between zones : " & CStr(diametre_du_reseau) & " links (shortest paths between x 1,5 et x 2,7)")

        ' Example: a diameter of 40 scans gives nb_max_loop = 120.
        nb_max_loop = 3 * diametre_du_reseau
        ' Path tracing (Form1.ShortestPathFlows.vb) stops after nb_max_loop passes and logs that
        ' stop against this limit, so the limit is the same.
        longueur_max_chemin_en_links_sans_correspondance_sans_effet = nb_max_loop
    End Sub

    ''' <summary>
    ''' ReDim without Preserve drops earlier contents. The loops then zero scenario and mode indices
    ''' from 1, while index 0 keeps the default that ReDim gives.
    ''' </summary>
    Public Sub Declaration_Redim_des_variables_matrices_et_autres()
        ' One zone-by-zone table per matrix in use, so the memory needed grows with the square of
        ' the zone count.
        ReDim matrices_type_veh_input(row_max_matrices_trips_input_utilisees, row_max_zone, row_max_zone)
        ReDim matrice_somme_veh_de_l_origine(row_max_matrices_trips_input_utilisees, row_max_zone)
        ReDim flux_a_affecter_veh_OD(row_max_zone, row_max_zone)
        ReDim nombre_de_modes_autorises_dans_la_matrice(row_max_matrices_trips_input_utilisees)
        ReDim coeff_mult_largeur_trait_dbl(nbre_de_scenarios)
        ReDim somme_matrice_input_total(nbre_de_scenarios, row_max_matrices_trips_input_utilisees)
        ReDim somme_matrice_input_zones_autorisees(nbre_de_scenarios, row_max_matrices_trips_input_utilisees)


        ReDim le_fichier_matrice_existe(row_max_matrices_trips_input_utilisees)

        'Affectation Trafic 
        ReDim nbre_trajets_pour_sub_parent_veh(row_max_of_sub_parent_modes, nbre_de_scenarios)
        ReDim nbre_trajets_all(nbre_de_scenarios)
        ReDim nbre_trajets_tv(nbre_de_scenarios)
        ReDim nbre_trajets_uvp(nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_par_sub_parent(row_max_of_sub_parent_modes, nbre_de_scenarios)
        ReDim temps_total_trajets_par_sub_parent_en_s(row_max_of_sub_parent_modes, nbre_de_scenarios)
        ReDim temps_total_trajets_par_sub_parent_en_h(row_max_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_voies_reseau_ouvertes_au_sub_parent_en_km(row_max_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_moy_trajet_en_m(row_max_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_voies_reseau_en_km(nbre_de_scenarios)
        ReDim longueur_bandes_reseau_en_km(nbre_de_scenarios)
        ReDim IK_voie(nbre_de_scenarios)
        ReDim IK_bande(nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_TV(nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_uvp(nbre_de_scenarios)
        For scenario_i = 1 To nbre_de_scenarios
            nbre_trajets_all(scenario_i) = 0
            nbre_trajets_tv(scenario_i) = 0
            nbre_trajets_uvp(scenario_i) = 0
            longueur_voies_reseau_en_km(scenario_i) = 0
            longueur_bandes_reseau_en_km(scenario_i) = 0
            IK_voie(scenario_i) = 0
            IK_bande(scenario_i) = 0
            dist_totale_parcourue_en_km_TV(scenario_i) = 0
            dist_totale_parcourue_en_km_uvp(scenario_i) = 0
        Next

        For scenario_i = 1 To nbre_de_scenarios
            For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
                somme_matrice_input_total(scenario_i, row_veh_matrice_trips_i) = 0
                somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i) = 0
            Next
        Next

        For scenario_i = 1 To nbre_de_scenarios
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) = 0
                dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) = 0
                temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) = 0
                temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i) = 0
                longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i) = 0
                longueur_moy_trajet_en_m(type_sub_parent_i, scenario_i) = 0
            Next
        Next

    End Sub

End Class
