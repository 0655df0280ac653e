' Loads the current scenario's origin-destination trip matrices from CSV files into per-mode
' zone-to-zone arrays, checks link data, and ties each zone to a connector link. The loader works
' in stages. It zeroes the arrays and reads each matrix file into the shared string table
' contenu_du_fichier_txt_csv_en_tableau. It keeps only zone ids that match existing zone nodes and
' scales each value by the mode's percentage coefficient. It then clears cells whose origin or
' destination zone is closed to the matrix's allowed sub-parent modes. It relies on shared form
' state (scenario_i, row_max_zone, the node tables, zone_ouverte_au_sub_parent) being set first,
' and writes totals per scenario and per-origin row sums.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Public Sub Charge_les_matrices_du_scenario_i_en_cours()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        ' Reset the per-matrix file flags so that a matrix whose file is missing on this run is
        ' not reported at the end, where the final log tests this flag.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            le_fichier_matrice_existe(num_veh_matrice_trips_i) = False
        Next num_veh_matrice_trips_i
        ' Zero every cell first, because later steps write only positive or blank cells. Anything
        ' never written (missing file, unknown zone, intrazonal pair, negative value) must already
        ' be 0.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    matrices_type_veh_input(num_veh_matrice_trips_i, row_i_zone, row_j_zone) = 0.0
                Next row_j_zone
            Next row_i_zone
        Next num_veh_matrice_trips_i

        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees  ' Type de véhicule i de la matrice iD
            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Matrix n° " & CStr(num_veh_matrice_trips_i) & " de " & nom_horizon_mat_as_string(scenario_i) & " - " & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string & " (" & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & extension_csv)
                ' The name is built as parent folder + input base + matrix folder + prefix +
                ' horizon + "_" + mode name + "_" + period, without the extension; the log line
                ' above shows the full name with extension_csv.
                nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & repertoire_donnees_matrices_csv & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string
                ' Fills the shared table with the file's content. It is sized row_max_zone plus
                ' taille_supp_de_fichier_matrice in each direction to leave room for the header
                ' rows and columns read below. It also sets the shared flag le_fichier_existe.
                Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(row_max_zone + taille_supp_de_fichier_matrice, row_max_zone + taille_supp_de_fichier_matrice, nom_du_fichier_csv_sans_l_extension)
                ' le_fichier_existe is overwritten by each read, so it is copied into the
                ' per-matrix flag that the final report uses.
                If le_fichier_existe = True Then le_fichier_matrice_existe(num_veh_matrice_trips_i) = True
                If le_fichier_matrice_existe(num_veh_matrice_trips_i) = True Then  '     Le fichier de la matrice existe !
                    ' on rend préablement tous les noeuds inexistants pour la matrice :
                    For id_noeud = 1 To num_id_noeud_max
                        noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud) = False
                    Next id_noeud

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "    Zones matrice absente(s) du reseau : Origine(s) : ")
                    nombre_de_destinations_de_la_matrice_csv(num_veh_matrice_trips_i) = 0
                    ' ************************** d'abord pour les noeuds générateurs en ligne ... ********************
                    For ligne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(4 + ligne, 2)) = True Then
                            ' Counts the non-empty origin rows; this count is what the log later
                            ' reports as the number of OD in the file.
                            nombre_de_destinations_de_la_matrice_csv(num_veh_matrice_trips_i) = nombre_de_destinations_de_la_matrice_csv(num_veh_matrice_trips_i) + 1
                            id_noeud_depart = CInt(contenu_du_fichier_txt_csv_en_tableau(4 + ligne, 2))
                            ' Ids above num_id_noeud_max cannot index the node lookup, so they are
                            ' only listed as absent from the network.
                            If id_noeud_depart <= num_id_noeud_max Then
                                ' Accepted only if the node both exists and is a zone; any other
                                ' id is appended to the "absent" list on the same log line.
                                If noeud(row_noeud_du_id_noeud(id_noeud_depart)).noeud_existe = True And noeud(row_noeud_du_id_noeud(id_noeud_depart)).est_une_zone = True Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_depart) & " ")
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_depart) & " ")
                            End If
                        End If
                    Next ligne
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - Destination(s) : ")
                    ' ************************** ensuite pour les noeud destinations en colonne ... ********************
                    For colonne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(2, 4 + colonne)) = True Then
                            id_noeud_arrivee = CInt(contenu_du_fichier_txt_csv_en_tableau(2, 4 + colonne))
                            If id_noeud_arrivee <= num_id_noeud_max Then
                                If noeud(row_noeud_du_id_noeud(id_noeud_arrivee)).noeud_existe = True And noeud(row_noeud_du_id_noeud(id_noeud_arrivee)).est_une_zone = True Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_arrivee) & " ")
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(id_noeud_arrivee) & " ")
                            End If
                        End If
                    Next colonne
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Number of OD in the file matrice csv : " & CStr(nombre_de_destinations_de_la_matrice_csv(num_veh_matrice_trips_i)))
                    ' Second pass, now that all flags are set: for each valid origin row and valid
                    ' destination column, the flow is read from table cell (4 + ligne, 4 +
                    ' colonne).
                    For ligne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(4 + ligne, 2)) = True Then
                            id_noeud_depart = CInt(contenu_du_fichier_txt_csv_en_tableau(4 + ligne, 2))
                            If id_noeud_depart <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) = True Then
                                row_zone_depart = noeud(row_noeud_du_id_noeud(id_noeud_depart)).row_zone
                                ' on remplit romantiquement les valeurs des cases :
                                For colonne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                                    If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(2, 4 + colonne)) = True Then
                                        id_noeud_arrivee = CInt(contenu_du_fichier_txt_csv_en_tableau(2, 4 + colonne))
                                        If id_noeud_arrivee <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) = True Then
                                            row_zone_arrivee = noeud(row_noeud_du_id_noeud(id_noeud_arrivee)).row_zone
                                            ' Intrazonal pairs are skipped and stay 0.
                                            If row_zone_depart <> row_zone_arrivee Then ' pour ne pas faire du véhicule en boucle sur la même zone
                                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(4 + ligne, 4 + colonne)) = True Then
                                                    pipo_double_0 = CDbl(contenu_du_fichier_txt_csv_en_tableau(4 + ligne, 4 + colonne))
                                                    ' coeff_mult_matrix is a percentage: a cell of 250
                                                    ' with a coefficient of 80 gives 250 * 80 / 100 =
                                                    ' 200.
                                                    pipo_double_0 = pipo_double_0 * type_input_trips_mode(num_veh_matrice_trips_i).coeff_mult_matrix / 100.0
                                                    ' Only positive results are stored. A negative one
                                                    ' raises a warning and leaves the cell as it was,
                                                    ' which is 0 after the reset unless the same zone
                                                    ' pair appeared earlier in the file. A zero result
                                                    ' is also not written.
                                                    If pipo_double_0 > 0.0 Then matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = pipo_double_0
                                                    If pipo_double_0 < 0.0 Then Proc_warning_non_critical_without_termination("OD flux negative in Matrix n° " & CStr(num_veh_matrice_trips_i) & " " & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string & "! (replaced by 0)")
                                                Else
                                                    ' A blank cell counts as zero flow.
                                                    matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0.0
                                                End If
                                            End If
                                        End If
                                    End If
                                Next colonne
                            End If
                        End If
                    Next ligne
                End If
            End If
        Next num_veh_matrice_trips_i
        '
        ' ***************************************************************************************************************************
        ' ******************** Pour chacune des matrices, on compte le nombre de types de véhicules autorises *******************
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            ' Counts the sub-parent modes allowed in each matrix. The authorization step below
            ' acts only on counts of 1 or 2, so a matrix with 0 or more than 2 allowed modes keeps
            ' all its cells; the latter case is only logged as an error.
            nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) = 0
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) = True Then nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) = nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) + 1
            Next type_sub_parent_i
            If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) > 2 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "ERROR : More than 2 modes autorized in the matrix " & CStr(num_veh_matrice_trips_i))
            End If
        Next num_veh_matrice_trips_i
        ' ***************************************************************************************************************************
        ' ******************** Pour chacune des matrices, on calcule la somme totale *******************
        ' ***************************************************************************************************************************
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                    If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                        somme_matrice_input_total(scenario_i, num_veh_matrice_trips_i) = somme_matrice_input_total(scenario_i, num_veh_matrice_trips_i) + matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    End If
                Next num_veh_matrice_trips_i
            Next row_zone_arrivee
        Next row_zone_depart
        '
        '
        ' ************* Traitement d'une autorisation de flux d'une matrice origine -> destination :
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees  ' mode de la matrice
                    ' Matrices with a coefficient of 0 or less are skipped. Their cells are
                    ' already all 0, since scaled values are stored only when positive.
                    If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True AndAlso type_input_trips_mode(num_veh_matrice_trips_i).coeff_mult_matrix > 0 Then
                        ' With one allowed mode, the trip is removed if either its origin or its
                        ' destination zone is closed to that mode.
                        If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) = 1 Then
                            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes  ' types de véhicules dans le modèle de trafic
                                If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) = True Then    ' s'il est autorisé dans la matrice
                                    If zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_i) = False Then matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0.0
                                    If zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_i) = False Then matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0.0
                                End If
                            Next type_sub_parent_i
                        End If
                        ' With two allowed modes, an end blocks the trip only if it is closed to
                        ' both. For example, with modes A and B, an origin open only to B and a
                        ' destination open only to A keep the trip. Each pair is visited twice
                        ' (i,j then j,i) with the same result.
                        If nombre_de_modes_autorises_dans_la_matrice(num_veh_matrice_trips_i) = 2 Then
                            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                                If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) = True Then
                                    For type_sub_parent_j = 1 To nbr_of_sub_parent_modes
                                        If sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_j) = True AndAlso type_sub_parent_j <> type_sub_parent_i Then
                                            If zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_i) = False And zone_ouverte_au_sub_parent(scenario_i, row_zone_depart, type_sub_parent_j) = False Then matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0.0
                                            If zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_i) = False And zone_ouverte_au_sub_parent(scenario_i, row_zone_arrivee, type_sub_parent_j) = False Then matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0.0
                                        End If
                                    Next type_sub_parent_j
                                End If
                            Next type_sub_parent_i
                        End If
                    End If  ' la matrice existe
                Next num_veh_matrice_trips_i
            Next row_zone_arrivee
        Next row_zone_depart
        '
        ' *** Puis on calcule les sommes de TOUTES les matrices aux zones autorisees !
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                For row_zone_depart = 1 To row_max_zone
                    For row_zone_arrivee = 1 To row_max_zone
                        somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i) = somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i) + matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    Next row_zone_arrivee
                Next row_zone_depart
            End If
        Next num_veh_matrice_trips_i
        ' ***************************************************************************************************************************
        ' ***************************************************************************************************************************
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                ' Row sum per origin. It is reset for each origin, so unlike the totals above it
                ' never carries over values from an earlier load.
                For row_zone_depart = 1 To row_max_zone
                    matrice_somme_veh_de_chaque_origine(num_veh_matrice_trips_i, row_zone_depart) = 0.0
                    For row_zone_arrivee = 1 To row_max_zone
                        matrice_somme_veh_de_chaque_origine(num_veh_matrice_trips_i, row_zone_depart) = matrice_somme_veh_de_chaque_origine(num_veh_matrice_trips_i, row_zone_depart) + matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    Next row_zone_arrivee
                Next row_zone_depart
            End If
        Next num_veh_matrice_trips_i
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            ' Reports only matrices whose file was actually found on this run.
            If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True AndAlso le_fichier_matrice_existe(num_veh_matrice_trips_i) = True Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Matrix n° " & CStr(num_veh_matrice_trips_i) & "  -  " & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i))
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "_" & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & ".csv   -   ")
                ' Both totals are after scaling by coeff_mult_matrix, which is why the percentage
                ' is printed beside them.
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " TOTAL (" & CStr(type_input_trips_mode(num_veh_matrice_trips_i).coeff_mult_matrix) & "%) : " & CStr(somme_matrice_input_total(scenario_i, num_veh_matrice_trips_i)))
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - Autorized (" & CStr(type_input_trips_mode(num_veh_matrice_trips_i).coeff_mult_matrix) & "%) : " & CStr(somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i)))
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " " & type_input_trips_mode(num_veh_matrice_trips_i).name_as_string)
            End If
        Next num_veh_matrice_trips_i
    End Sub

    ''' <summary>
    ''' Sanity check on link data that only logs warnings and changes nothing. The checks depend
    ''' only on row_link_i, so each faulty link is reported once per scenario and per arbo index,
    ''' that is nbre_de_scenarios × (nombre_d_arbo + 1) times.
    ''' </summary>
    Public Sub Verifications_des_valeurs_des_parametres_troncons_manquants()

        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link  ' pour tous les links du fichier csv
                For row_arbo_i = 0 To nombre_d_arbo
                    '***************************** on vérifie la cohérence des noeuds d'origine et de destinations !! *******
                    If noeud_row_depart_du_row_link(row_link_i) = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 1 Arghhh !!")
                    End If
                    If noeud_row_arrivee_du_row_link(row_link_i) = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 2 Arghhh !!")
                    End If
                    ' Flags lengths outside the range 0 to 700000 m.
                    If link_1_fixe(row_link_i).longueur_reelle_en_m < 0 Or link_1_fixe(row_link_i).longueur_reelle_en_m > 700000 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 3 Arghhh !!")
                    End If
                    If link_1_fixe(row_link_i).row_category = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - 44 Arghhh !!")
                    End If
                    ' The category table is read at row_category even when it is 0, so a link
                    ' without a category can raise warning 44 and warning 4 together. Warning 4
                    ' prints the link row and category row so the link can be located.
                    If categorie_troncons(link_1_fixe(row_link_i).row_category).id = 0 Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "WARNING - 4 Arghhh !! - Link row : ")
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(row_link_i))
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " category s row of link : " & CStr(link_1_fixe(row_link_i).row_category))
                    End If
                Next row_arbo_i
            Next row_link_i
        Next scenario_i

    End Sub

    ''' <summary>
    ''' For each zone, finds a link leaving its node and a link arriving at it by a linear scan over
    ''' all links, costing zones × links comparisons. A zone with no matching link keeps 0.
    ''' </summary>
    Public Sub Associe_troncon_connecteur_aux_zones()

        For row_i_zone = 1 To row_max_zone   ' pour tous les Zoness :
            zone(row_i_zone).row_troncon_partant = 0
            zone(row_i_zone).row_troncon_arrivant = 0
        Next row_i_zone
        ' recherche du link partant de chaque zone :
        For row_zone_depart = 1 To row_max_zone  ' pour toutes les zones de départ
            For row_link_i = 1 To row_max_link  ' pour tous les links du fichier csv
                If noeud_row_depart_du_row_link(row_link_i) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                    zone(row_zone_depart).row_troncon_partant = row_link_i
                End If
            Next row_link_i
        Next row_zone_depart
        ' recherche du troncons arrivant dans chaque zone :
        For row_zone_arrivee = 1 To row_max_zone
            For row_link_i = 1 To row_max_link  ' pour tous les links du fichier csv
                If noeud_row_arrivee_du_row_link(row_link_i) = noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then
                    zone(row_zone_arrivee).row_troncon_arrivant = row_link_i
                End If
            Next row_link_i
        Next row_zone_arrivee

    End Sub

End Class
