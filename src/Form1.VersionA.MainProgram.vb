' Runs one complete modelling job from start to finish: it loads the configuration and network CSV
' inputs, prepares the network, runs the traffic assignment for every scenario, then writes SVG
' drawings, QGIS CSV result files and a log. Everything flows through shared fields of Form1
' rather than parameters, so each step depends on fields set by the steps called before it, and
' the call order below must be kept. Six DateAndTime.Timer readings split the run into loading,
' preparation, calculation, SVG writing and QGIS writing, and are reported at the end. Scenarios
' are looped three times: once to compute, once to draw, and once to write CSV files.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "console_mode"


#Region "Programme principal"

    ''' <summary>
    ''' Entry point of the whole run, with no arguments and no return value. Its result is the set
    ''' of folders and files it creates plus the text passed to
    ''' Affichage_verbose_log_fenetre_log_retour_ligne. Because every step reads fields filled by
    ''' earlier steps, moving a call above the loader or builder that feeds it would hand it unset
    ''' data.
    ''' </summary>
    Public Sub Programme_principal()

        ' Clears both accumulated text buffers so a second run in the same process does not carry
        ' over text from the previous run.
        texte_complet_de_la_fenetre_verbose = ""
        texte_complet_du_fichier_log_str = ""


        ' Runs before the timer starts and before any loader, so every later step sees the model
        ' directory this call resolves.
        Recupere_automatiquement_le_repertoire_de_la_modelisation()


        ' DateAndTime.Timer gives seconds elapsed since midnight as a Double. Only differences
        ' between the six readings are used, in the timing report at the end.
        la_date_epoch_1_depart_programme = DateAndTime.Timer

        Recupere_la_version_du_programme()


        ' The version is logged first, so it heads both the verbose text and the log text
        ' collected from this point on.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Program version : " + version_du_programme_as_str)

        Verifie_que_le_prog_est_dans_le_bon_directory()

        ' Sets Numero_du_run_as_str. Together with the date strings from the next call, it goes
        ' into almost every output folder and file name, so two runs on the same day get separate
        ' names.
        Numero_du_run()


        Recupere_la_date_actuelle()

        ' For example, run "7" started at date string "d" logs the line "Run number 7 du d".
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number " & Numero_du_run_as_str & " du " & date_nom_fichier_avec_les_minutes)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")


        ' The loaders below run in a fixed order. The parameter files come first, and vehicle
        ' types load as 1, 2, 3, so each file can rely on the tables read before it.
        Charge_les_messages_csv()

        Charge_les_noms_lang_des_repertoires_csv()

        Charge_les_parametres_de_calcul_du_prog_csv()

        Charge_les_autres_parametres_du_prog_csv()

        Charge_les_parametres_des_scenarios_csv()

        Charge_les_1_veh_parent_types_csv()
        Charge_les_2_veh_sub_parent_types_link_autorization_csv()


        Charge_les_3_veh_types_trips_csv()

        ' column_folder_text is an indexed table of names filled by the loaders above. A backslash
        ' is appended here so later code can concatenate a file name directly onto these two
        ' folders.
        repertoire_donnees_reseau_csv = column_folder_text(3) + "\"
        repertoire_donnees_matrices_csv = column_folder_text(7) + "\"

        file_name_text_run = column_folder_text(36)


        ' Root of all QGIS output. For example, parent "C:\m", folder entry "out", run name "run",
        ' run number "7", period "P" and date string "d" give "C:\m\_out\run_7_P_d".
        dossier_racine_output_result_qgis = dossier_parent_identifie + "\" + "_" & column_folder_text(col_arbo) & "\" & file_name_text_run & "_" & Numero_du_run_as_str & "_" & periode_hpm_hps_jo_as_string + "_" + date_nom_fichier_sans_les_heures

        ' The "_" is added before the backslash, so this folder hangs under a sibling of the
        ' parent directory. For example, "C:\m" becomes "C:\m_\<entry>\<name>_P_7_<date with
        ' minutes>".
        dossier_reseau_output_svg = dossier_parent_identifie + "_" + "\" & column_folder_text(col_hpm) & "\" & column_folder_text(39) + "_" + periode_hpm_hps_jo_as_string + "_" + Numero_du_run_as_str + "_" + date_nom_fichier_avec_les_minutes
        ' Holds the per-link arbo SVG drawings written in the drawing loop further down.
        dossier_reseau_output_arbos_svg = dossier_reseau_output_svg + "\" + column_folder_text(demi_largeur_trait_legende_40)


        ' These name fragments are read once here and reused to build the scenario, network,
        ' matrix, zone and column parts of file names throughout the output phases.
        prefixe_fichier_resultat_as_string = column_folder_text(demi_largeur_14)

        file_name_text_scen = column_folder_text(43)
        file_name_text_res = column_folder_text(44)
        file_name_text_mat = column_folder_text(45)
        file_name_text_arbos = column_folder_text(29)
        file_name_text_zones = column_folder_text(46)
        file_name_text_columns = column_folder_text(48)


        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of scenario(s) :                " & nbre_de_scenarios)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")


        ' Only the value 2 logs the warning banner, and every other value logs the "without arbo"
        ' line. Later steps, however, test "> 0", so the value 1 also produces arbo drawings and
        ' arbo CSV files.
        If creer_les_fichiers_arbo_0_1_2 = 2 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                           <<  WARNING ! All arbo  >>")
        Else
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                              << without arbo >>")
        End If


        ' Link categories are loaded before the link file itself.
        Charge_le_fichier_categories_troncons()


        ' Called between loaders, once here and again after the links are loaded.
        Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv()


        ' Zones and transfer nodes are loaded before the arrays are dimensioned and before the
        ' links, which the per-node counts below depend on.
        Charge_le_fichier_zones_noeuds()


        Charge_le_fichier_noeuds_de_correspondance()


        ' Sizes the matrix arrays and other arrays. It must come after the zone and node loads and
        ' before the link file, which fills them.
        Declaration_Redim_des_variables_matrices_et_autres()


        ' ReDim without Preserve discards any earlier contents. The upper bounds are inclusive, so
        ' indices 1..nbre_de_scenarios and 1..nbre_steps exist for the step loop to fill and for
        ' the cost report to read. Index 0 of each dimension is never touched here.
        ReDim cout_total_scenario(nbre_de_scenarios, nbre_steps)

        Charge_le_fichier_troncons()

        ' Counts the links entering and leaving each node, after all links are loaded. Only then
        ' is the raw network size computed.
        Nombre_de_troncons_vers_et_depuis_noeuds()


        Calcul_de_la_dimension_brute_du_reseau()

        Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv()

        ' Marks the end of loading. The "Data loading" figure is this reading minus the start
        ' reading.
        la_date_epoch_2_fin_chargement_des_donnees = DateAndTime.Timer

        ' The checks and builders run in this order: missing link values, zone connectors,
        ' flow-correction arrays, construction nodes, then absolute link angles in degrees.
        Verifications_des_valeurs_des_parametres_troncons_manquants()


        Associe_troncon_connecteur_aux_zones()

        Redim_redressement_flux()

        Identifie_les_noeuds_de_construction()

        Calcul_angle_absolu_en_degre_des_links()

        ' Marks the end of preparation, which bounds the "Data checking and building" figure.
        la_date_epoch_3_fin_preparation_des_donnees = DateAndTime.Timer


        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' Output folders are created before the scenario loop, because Proc_de_recalage and the
        ' matrix-column writer run inside that loop.
        If avec_recalage = True Then
            Cree_dossier_des_matrices_calees()
        End If

        If creer_tous_les_fichiers_svg_bool = True Then
            Cree_dossier_des_resultats_svg()
        End If

        Cree_dossier_des_resultats_qgis()


        ' Created now, although its files are only written after all scenarios are done.
        dossier_qgis_resultats_globaux = dossier_racine_output_result_qgis & "\" & column_folder_text(15)

        Cree_directory_only_if_doesn_t_exist(dossier_qgis_resultats_globaux)

        ' This folder must exist before the scenario loop, because the loop writes one column file
        ' per existing trip matrix into it.
        dossier_qgis_9_matrices_columns = dossier_racine_output_result_qgis & "\" & column_folder_text(19)

        Cree_directory_only_if_doesn_t_exist(dossier_qgis_9_matrices_columns)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "CALCULS ASSIGNATION")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Time (sec) ponderation / dist (m) in generalised cost travel : " & coeff_tps_pour_cout_generalise_trajet)
        ' The iteration count shown is one less than the configured maximum. For example, a
        ' maximum of 5 is logged as "4 iteration(s)".
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Method of assignment (1..4) : " & choix_procedure & " (" & nbre_steps & " step(s) - " & Nbre_d_iterations_max_each_step - 1 & " iteration(s))")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Block_de_flux_OD_min_a_affecter : " & block_de_flux_OD_min_a_affecter)


        ' The calculation pass. If nbre_de_scenarios is 0, no assignment runs, and the later
        ' drawing and QGIS loops write no per-scenario files either.
        For scenario_i = 1 To nbre_de_scenarios


            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "______________________________________________________")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "SCENARIO " + CStr(scenario_i) + " : Network " & reseau_nom(scenario_i))


            ' Resets the calibration and flow-correction state at the start of each scenario,
            ' before that scenario's matrices are loaded.
            Remise_a_zero_calage_redressement_flux()


            Charge_les_matrices_du_scenario_i_en_cours()

            ' Only matrices flagged as existing get a column file. For example, matrix type "VL"
            ' in scenario 2 gives "<prefix><horizon of scenario 2>_VL_<period>_<columns name>"
            ' plus the CSV extension.
            For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                If type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True Then
                    Fichier_qgis_par_scenario_matrices_colonne(dossier_qgis_9_matrices_columns + "\" + prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) + "_" + type_input_trips_mode(num_veh_matrice_trips_i).name_as_string + "_" + periode_hpm_hps_jo_as_string + "_" + file_name_text_columns + extension_csv)
                End If
            Next num_veh_matrice_trips_i




            ' Flows are zeroed once per scenario, not once per step. Each later step therefore
            ' starts from the flows left by the previous step.
            Mise_a_zero_debits_pour_le_scenario_i()
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

            For step_affectation = 1 To nbre_steps

                If nbre_steps = 1 Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "1 Step")
                Else
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Step n° " + CStr(step_affectation))
                End If

                ' The first step starts from the zeroed flows. Every later step first passes the
                ' previous step's flows through
                ' Diminution_a_80pc_des_debits_a_la_fin_de_la_passe_1_a_2 before assigning again.
                If step_affectation > 1 Then
                    Diminution_a_80pc_des_debits_a_la_fin_de_la_passe_1_a_2()
                End If
                ' Travel times are reset at every step, unlike the flows, so each assignment
                ' computes them afresh.
                Remise_a_zero_tps_parcours_attention_pour_scenario_i()

                ' After each assignment, the trip total, the loaded travel times and the total
                ' cost are recorded in that order. The cost is kept per scenario and step in
                ' cout_total_scenario, which the report below reads.
                Calcul_affectation()

                Enregistrement_nombre_de_trajet_total_du_scenario()

                Enregistrement_des_tps_de_parcours_en_charge()

                Cout_total_tous_trajets_scenario_prendre_en_compte_uvp_et_tc_ss_penalites_ss_tps_correspondance()

            Next step_affectation


            ' The per-step cost list is printed only with several steps. Math.Round defaults to
            ' round-half-to-even, so 2.5 prints as 2 and 3.5 prints as 4.
            If nbre_steps > 1 Then

                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Total costs scenario " & scenario_i & " (experimental - In relative values) :")

                For step_affectation = 1 To nbre_steps
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & CStr(Math.Round(cout_total_scenario(scenario_i, step_affectation))))
                Next step_affectation

            End If
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")


            ' Post-processing runs once per scenario, after the last step: flows are rounded once,
            ' then node loads are updated, then SVG line widths are computed when SVG output is
            ' on, then global indicators are computed.
            Calcul_unique_arrondi_des_debits_affectes()

            Mise_a_jour_charge_des_noeuds()

            If creer_tous_les_fichiers_svg_bool = True Then
                Calcul_base_largeur_traits_pour_svg()
            End If

            Calcul_indicateurs_globaux_base_pour_le_scenario()

            ' Calibration runs last for the scenario, after the indicators are computed from the
            ' assigned flows.
            If avec_recalage = True Then
                Proc_de_recalage()

            End If

        Next scenario_i


        ' Marks the end of calculations for all scenarios. It bounds the "Calculation time"
        ' figure.
        la_date_epoch_4_fin_des_calculs = DateAndTime.Timer

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' The drawing pass runs only after every scenario has been computed, looping over the
        ' scenarios a second time.
        If creer_tous_les_fichiers_svg_bool Then
            For scenario_i = 1 To nbre_de_scenarios


                ' Shared name start for this scenario's drawings. For example, scenario 2 on
                ' network "N" with horizon "H" and period "P" gives
                ' "Traf_<prefix>_<scen>_2_<res>_N_<mat>_H_P_".
                prefixe_1_fichiers_generaux_svg = "Traf_" + prefixe_fichier_resultat_as_string + "_" + file_name_text_scen + "_" + CStr(scenario_i) + "_" + file_name_text_res + "_" + reseau_nom(scenario_i) + "_" + file_name_text_mat + "_" + nom_horizon_mat_as_string(scenario_i) + "_" + periode_hpm_hps_jo_as_string + "_"

                ' The base maps (wire frame, categories with grid, free-flow speeds, link
                ' categories, counts) are drawn only once, under scenario 1's prefix.
                If scenario_i = 1 Then
                    Dessin_du_reseau_fil_de_fer(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + column_folder_text(61) + extension_svg)


                    Dessin_du_reseau_avec_categories_des_noeuds_et_troncons_et_grille(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + column_folder_text(62) + extension_svg)

                    Dessin_du_reseau_avec_vitesses_a_vide_des_troncons(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + column_folder_text(64) + extension_svg)

                    Dessin_du_reseau_avec_categorie_des_troncons(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + column_folder_text(81) + extension_svg)

                    ' Entries 1 and 2 of type_sub_parent_link_autorization_veh supply the mode
                    ' names used in these drawing file names.
                    Dessin_du_reseau_base_et_comptages(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(1).name_as_string + "_" + column_folder_text(74) + extension_svg)
                End If

                ' The loaded-speed, load and node drawings are produced for every scenario.
                Dessin_du_reseau_avec_vitesses_en_charge_des_troncons(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + column_folder_text(65) + extension_svg)


                Dessin_du_reseau_des_charges_et_cond_circ_uvp(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(2).name_as_string + "_" + column_folder_text(67) + extension_svg)
                Dessin_du_reseau_des_charges_et_cond_circ_tv(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(1).name_as_string + "_" + column_folder_text(67) + extension_svg)


                Dessin_du_reseau_des_charges_en_rouge(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(2).name_as_string + "_" + column_folder_text(71) + extension_svg)

                Dessin_des_charges_des_noeuds(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(2).name_as_string + "_" + column_folder_text(68) + extension_svg)


                If creer_les_fichiers_arbo_0_1_2 > 0 Then
                    ' Index 0 is skipped, so arbo drawings go to 1..nombre_d_arbo. With
                    ' nombre_d_arbo at 0, no file is written. Each file name ends with the link
                    ' row row_link_de_l_arbo(row_arbo_i).
                    For row_arbo_i = 0 To nombre_d_arbo
                        If row_arbo_i > 0 Then
                            Dessin_du_reseau_et_de_l_arborescence(dossier_reseau_output_svg + "\" + file_name_text_arbos + "\" + "Traf_" + prefixe_fichier_resultat_as_string + "_" + file_name_text_scen + "_" + CStr(scenario_i) + "_" + file_name_text_res + "_" + reseau_nom(scenario_i) + "_" + file_name_text_mat + "_" + nom_horizon_mat_as_string(scenario_i) + "_" + periode_hpm_hps_jo_as_string + "_" + type_sub_parent_link_autorization_veh(2).name_as_string + "_" + column_folder_text(72) + "_" + CStr(row_link_de_l_arbo(row_arbo_i)) + extension_svg, row_arbo_i)

                        End If

                    Next row_arbo_i

                End If

                ' Difference drawings exist only from scenario 2 onward, because scenario 1 has no
                ' earlier scenario to compare with.
                If scenario_i > 1 Then
                    Dessin_du_reseau_diff_charges(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(2).name_as_string + "_" + column_folder_text(73) + extension_svg)


                    Dessin_des_delta_charges_des_noeuds(dossier_reseau_output_svg + "\" + prefixe_1_fichiers_generaux_svg + type_sub_parent_link_autorization_veh(2).name_as_string + "_" + column_folder_text(75) + extension_svg)


                End If

            Next scenario_i

        End If

        ' Taken even when SVG output is off. In that case almost no time separates it from the
        ' previous reading, and the SVG line is not printed.
        la_date_epoch_5_fin_creation_fichiers_svg = DateAndTime.Timer

        ' The link and zone result folders carry the period suffix. The input-copy folder does
        ' not.
        dossier_qgis_3_troncons = dossier_racine_output_result_qgis & "\" & column_folder_text(16) + "_" + periode_hpm_hps_jo_as_string
        dossier_qgis_3_zones = dossier_racine_output_result_qgis & "\" & column_folder_text(17) + "_" + periode_hpm_hps_jo_as_string
        dossier_qgis_7_save_input = dossier_racine_output_result_qgis & "\" & column_folder_text(18)


        Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_troncons)

        Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_zones)

        Cree_directory_only_if_doesn_t_exist(dossier_qgis_7_save_input)

        ' The same network writer runs three times. Only the folder-entry prefix differs: none,
        ' entry 32, and entry demi_largeur_11.
        Fichier_qgis_reseau(dossier_qgis_7_save_input + "\" + file_name_reseau_csv + Numero_du_run_as_str + "_" + date_nom_fichier_sans_les_minutes + extension_csv)
        Fichier_qgis_reseau(dossier_qgis_7_save_input + "\" + column_folder_text(32) + "_" + file_name_reseau_csv + Numero_du_run_as_str + "_" + date_nom_fichier_sans_les_minutes + extension_csv)
        Fichier_qgis_reseau(dossier_qgis_7_save_input + "\" + column_folder_text(demi_largeur_11) + "_" + file_name_reseau_csv + Numero_du_run_as_str + "_" + date_nom_fichier_sans_les_minutes + extension_csv)


        ' One network file per sub-parent mode, written only for modes that appear in the
        ' matrices.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) Then
                Fichier_qgis_reseau_par_mode(dossier_qgis_7_save_input + "\" + column_folder_text(34) + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + Numero_du_run_as_str + "_" + date_nom_fichier_sans_les_minutes + extension_csv)
            End If
        Next type_sub_parent_i


        ' These global files are named by run name and number only. They are written once, not
        ' once per scenario.
        Fichier_txt_csv_resultats_generaux(dossier_qgis_resultats_globaux + "\" + column_folder_text(82) + "_" + file_name_text_run + "_" + Numero_du_run_as_str + extension_csv)


        Fichier_unique_csv_troncons_resultats_colonnes_debits_charge_tps_vitesses(dossier_qgis_resultats_globaux + "\" + column_folder_text(66) + "_" + file_name_text_run + "_" + Numero_du_run_as_str + extension_csv)
        Fichier_unique_noeuds_zones_csv_resultats_TV_colonnes_emis_attires_total_a_verifier(dossier_qgis_resultats_globaux + "\" + column_folder_text(83) + "_TV_" + file_name_text_run + "_" + Numero_du_run_as_str + extension_csv)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Writing QGis files ...")

        ' Arbo folders are created before the per-scenario writes that fill them. The zone arbo
        ' folder is created only inside the mode loop, so it exists only if at least one mode is
        ' used, which is also the only case in which zone arbo files are written.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            sous_dossier_6_arbo_generals_toutes = dossier_racine_output_result_qgis & "\" & column_folder_text(22)
            sous_dossier_5_arbo_troncons = dossier_racine_output_result_qgis & "\" & column_folder_text(23)
            sous_dossier_8_arbo_zones = dossier_racine_output_result_qgis & "\" & column_folder_text(24)
            Cree_directory_only_if_doesn_t_exist(sous_dossier_6_arbo_generals_toutes)
            Cree_directory_only_if_doesn_t_exist(sous_dossier_5_arbo_troncons)
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) Then
                    Cree_directory_only_if_doesn_t_exist(sous_dossier_5_arbo_troncons + "\" & column_folder_text(26) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string)
                    Cree_directory_only_if_doesn_t_exist(sous_dossier_8_arbo_zones)
                    Cree_directory_only_if_doesn_t_exist(sous_dossier_8_arbo_zones + "\" & column_folder_text(27) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string)
                End If
            Next type_sub_parent_i

        End If

        ' The delta folder is needed only when a comparison scenario number above 0 is configured.
        If scenario_de_comparaison_pour_delta > 0 Then
            sous_dossier_4_troncons_delta = dossier_racine_output_result_qgis & "\" & column_folder_text(28)
            Cree_directory_only_if_doesn_t_exist(sous_dossier_4_troncons_delta)
        End If

        ' The QGIS pass, looping over the scenarios a third time.
        For scenario_i = 1 To nbre_de_scenarios


            ' Both strings are built identically, so link result files and link arbo files share
            ' one naming pattern. The node prefix below starts with the zones fragment and leaves
            ' out the network part.
            suffixe_nom_fichier_troncons_csv_qgis = file_name_text_scen + CStr(scenario_i) + "_" + file_name_text_res + "_" + reseau_nom(scenario_i) + "_" + file_name_text_mat + "_" + nom_horizon_mat_as_string(scenario_i) + "_" + periode_hpm_hps_jo_as_string + "_" + file_name_text_run + Numero_du_run_as_str

            prefixe_4_nom_fichier_arbo_pour_qgis = file_name_text_scen + CStr(scenario_i) + "_" + file_name_text_res + "_" + reseau_nom(scenario_i) + "_" + file_name_text_mat + "_" + nom_horizon_mat_as_string(scenario_i) + "_" + periode_hpm_hps_jo_as_string + "_" + file_name_text_run + Numero_du_run_as_str

            prefixe_4_nom_fichier_noeuds_pour_qgis = file_name_text_zones + "_" + file_name_text_scen + CStr(scenario_i) + "_" + file_name_text_mat + "_" + nom_horizon_mat_as_string(scenario_i) + "_" + periode_hpm_hps_jo_as_string + "_" + file_name_text_run + Numero_du_run_as_str

            ' The same link writer is called with different file names. Its output follows the
            ' name it receives, such as folder entries 54 and 53 here, the class and mode names,
            ' and the Taux_PL prefixes.
            Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" + column_folder_text(54) + "_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)
            Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" + column_folder_text(53) + "_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)

            ' A day period of 1 or 2 picks entry 53 for the "_zoom_" file. Any other value picks
            ' entry 54.
            If choix_periode_jour_as_byte = 1 Or choix_periode_jour_as_byte = 2 Then
                tv_ou_uvp = column_folder_text(53)
            Else
                tv_ou_uvp = column_folder_text(54)
            End If

            Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" + tv_ou_uvp + "_zoom_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)


            Fichier_qgis_par_scenario_csv_troncons_resultats_vitesses(dossier_qgis_3_troncons + "\" + column_folder_text(100) + "_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)


            For type_parent_mode_i = 1 To nbr_of_parent_type_modes

                ' One class file for each parent mode type that appears in the matrices.
                If mode_parent_mode_utilise_dans_les_matrices(type_parent_mode_i) Then
                    Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" & "class_" & type_parent_mode(type_parent_mode_i).name_x + "_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)

                End If

            Next type_parent_mode_i

            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) Then
                    Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)
                End If
            Next type_sub_parent_i

            ' Two extra link files are written whose names start with the literal prefixes
            ' "Taux_PL_fond_" and "Taux_PL_".
            Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" + "Taux_PL_fond_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)
            Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons + "\" + "Taux_PL_" + suffixe_nom_fichier_troncons_csv_qgis + extension_csv)


            If creer_les_fichiers_arbo_0_1_2 > 0 Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) Then
                        ' As in the drawing pass, arbo 0 is skipped. Each file is named by
                        ' id_qgis_link of the link at row row_link_de_l_arbo(row_arbo_i), not by
                        ' the arbo index.
                        For row_arbo_i = 0 To nombre_d_arbo
                            If row_arbo_i > 0 Then
                                Fichier_qgis_par_scenario_csv_troncons_arbo_TV_VL_PL_si_non_nul(sous_dossier_5_arbo_troncons + "\" & column_folder_text(26) & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\" + prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & column_folder_text(demi_largeur_4) & "_" + CStr(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).id_qgis_link) + extension_csv, row_arbo_i, type_sub_parent_i)
                            End If
                        Next row_arbo_i

                        ' Zone rows where zone_existe_row is False are skipped. Each existing zone
                        ' gets three files, told apart by the last argument 1, 2 or 3. Only the
                        ' first two add the name entries 102 or 103. All three are named by the
                        ' zone's node id.
                        For row_i_zone = 1 To row_max_zone
                            If zone_existe_row(row_i_zone) = True Then
                                Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(sous_dossier_8_arbo_zones + "\" & column_folder_text(27) & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\" + prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & column_folder_text(24) & "_" & column_folder_text(102) & "_" + CStr(noeud_id_de_la_zone_row_zone(row_i_zone)) + extension_csv, row_i_zone, type_sub_parent_i, 1)
                                Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(sous_dossier_8_arbo_zones + "\" & column_folder_text(27) & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\" + prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & column_folder_text(24) & "_" & column_folder_text(103) & "_" + CStr(noeud_id_de_la_zone_row_zone(row_i_zone)) + extension_csv, row_i_zone, type_sub_parent_i, 2)
                                Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(sous_dossier_8_arbo_zones + "\" & column_folder_text(27) & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\" + prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & column_folder_text(24) & "_" + CStr(noeud_id_de_la_zone_row_zone(row_i_zone)) + extension_csv, row_i_zone, type_sub_parent_i, 3)
                            End If
                        Next row_i_zone

                        If creer_les_fichiers_arbo_0_1_2 > 0 Then
                            ' Five summary arbo tables are written per used mode, told apart by
                            ' fixed name endings such as "_symetrical_matrix_of_arbos.csv" and
                            ' "_arbos_table.csv".
                            Fichier_qgis_par_scenario_csv_matrice_symetrique_arbo_TV_VL_PL(sous_dossier_6_arbo_generals_toutes + "\" & file_name_text_scen & CStr(scenario_i) & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string + "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_symetrical_matrix_of_arbos.csv", type_sub_parent_i)

                            Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_TV_VL_PL(sous_dossier_6_arbo_generals_toutes + "\" & file_name_text_scen & CStr(scenario_i) & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string + "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_arbos_table.csv", type_sub_parent_i)

                            Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_vers_zone_TV_VL_PL(sous_dossier_6_arbo_generals_toutes + "\" & file_name_text_scen & CStr(scenario_i) & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string + "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_table_des_arbos_troncons_vers_zones.csv", type_sub_parent_i)
                            Fichier_qgis_par_scenario_csv_tableau_arbo_zone_vers_troncon_TV_VL_PL(sous_dossier_6_arbo_generals_toutes + "\" & file_name_text_scen & CStr(scenario_i) & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string + "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_table_des_arbos_zones_vers_troncons.csv", type_sub_parent_i)

                            Fichier_qgis_par_scenario_csv_tableau_arbo_zone_TV_VL_PL(sous_dossier_6_arbo_generals_toutes + "\" & file_name_text_scen & CStr(scenario_i) & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string + "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_table_des_arbos_zones.csv", type_sub_parent_i)

                        End If
                    End If

                Next type_sub_parent_i
            End If

            ' Delta files are written for every scenario except the comparison scenario itself.
            ' The comparison number is joined with "&", so comparison scenario 1 puts "1" right
            ' after entry 43.
            If scenario_de_comparaison_pour_delta > 0 Then

                If scenario_i <> scenario_de_comparaison_pour_delta Then

                    ' Four delta files per scenario, differing only in the final name entry: 87,
                    ' 90, 88 and 89.
                    Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(113) & "_" & column_folder_text(43) & (scenario_de_comparaison_pour_delta) & "_" & column_folder_text(87) + extension_csv)
                    Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(113) & "_" & column_folder_text(43) & (scenario_de_comparaison_pour_delta) & "_" & column_folder_text(90) + extension_csv)
                    Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(113) & "_" & column_folder_text(43) & (scenario_de_comparaison_pour_delta) & "_" & column_folder_text(88) + extension_csv)
                    Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(113) & "_" & column_folder_text(43) & (scenario_de_comparaison_pour_delta) & "_" & column_folder_text(89) + extension_csv)

                End If

            End If

            ' The count comparison files exist only for scenario 1, in three variants ending
            ' "_base.csv", "_minus.csv" and "_plus.csv".
            If scenario_i = 1 Then
                Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(92) & "_base.csv")
                Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(92) & "_minus.csv")
                Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons + "\" + suffixe_nom_fichier_troncons_csv_qgis + "_" & column_folder_text(92) & "_plus.csv")


            End If


            ' Ten node and zone files per scenario: one plain file, then every pairing of entries
            ' 54, demi_largeur_17 and 51 with entries 102, 103 and 104.
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(54) & "_" & column_folder_text(102) + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(54) & "_" & column_folder_text(103) + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(54) & "_" & column_folder_text(104) + extension_csv)

            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(demi_largeur_17) & "_" & column_folder_text(102) + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(demi_largeur_17) & "_" & column_folder_text(103) + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(demi_largeur_17) & "_" & column_folder_text(104) + extension_csv)

            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(51) & "_" & column_folder_text(102) + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(51) & "_" & column_folder_text(103) + extension_csv)
            Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones + "\" + prefixe_4_nom_fichier_noeuds_pour_qgis + "_" & column_folder_text(51) & "_" & column_folder_text(104) + extension_csv)

        Next scenario_i


        ' Marks the end of all CSV writing. It is the end point for both the total time and the
        ' QGIS time.
        la_date_epoch_6_fin_creation_fichiers_qgis = DateAndTime.Timer


        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' Each figure is a difference of Timer readings rounded half-to-even. For example,
        ' readings 100.2 and 163.7 differ by 63.5, which is logged as 64.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Total execution time (" & nbre_de_scenarios & " scenario(s)) : " & CStr(Math.Round(la_date_epoch_6_fin_creation_fichiers_qgis - la_date_epoch_1_depart_programme)) & " second(s)")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Data loading : " & CStr(Math.Round(la_date_epoch_2_fin_chargement_des_donnees - la_date_epoch_1_depart_programme)) & " second(s)")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Data checking and building : " & CStr(Math.Round(la_date_epoch_3_fin_preparation_des_donnees - la_date_epoch_2_fin_chargement_des_donnees)) & " second(s)")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Calculation time : " & CStr(Math.Round(la_date_epoch_4_fin_des_calculs - la_date_epoch_3_fin_preparation_des_donnees)) & " second(s)")

        If creer_tous_les_fichiers_svg_bool Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Writing .svg files : " & CStr(Math.Round(la_date_epoch_5_fin_creation_fichiers_svg - la_date_epoch_4_fin_des_calculs)) & " second(s)")
        End If
        ' Measured from the SVG end reading, so the figure covers only QGIS writing, whether or
        ' not SVG output ran.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Writing QGIS .csv files : " + CStr(Math.Round(la_date_epoch_6_fin_creation_fichiers_qgis - la_date_epoch_5_fin_creation_fichiers_svg)) + " second(s)")

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Calculation completed")
        ' The folder named in this message is fixed text. It is not built from
        ' dossier_racine_output_result_qgis.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "The results are in the directory : ""_out_results_wkt""")

        ' The log is written after the final messages above, so they are included, and it goes
        ' into the root result folder.
        Fichier_qgis_log(dossier_racine_output_result_qgis & "\log_" + Numero_du_run_as_str + "_" + date_nom_fichier_sans_les_minutes + extension_txt)


        ' Called last, after every output file and the log have been written.
        Free_memory_ne_marche_pas()

    End Sub
#End Region

#End Region


End Class
