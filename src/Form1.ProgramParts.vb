Imports System.IO
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Chantier Declaration variables"

    ' Variables déclarées afin de créer / tester les dossiers directory des résultats / output

    ' Variables déclarées Afin d'afficher la date et l'heure (dans display debug) et de calculer "écoulé" et "estimé"
    Private Const extension_geojson As String = ".geojson"

    ' Variables déclarées liées aux paramétrages

    ' Types de modes

#End Region

#Region "Chantier -2 et -1 Appels private selon court and long stand-alone ou QGIS ; définition de variables "
    Public Sub Save_run_number_dans_le_tableau_parametres()
        multiple_col = 2
        ' Column 2 of row 1 holds the run number that Part 3 reads and increments on the next
        ' start.
        var_array_parameters_string(1, multiple_col) = Numero_du_run_as_str
    End Sub

    Public Sub Force_lang_and_labels_construits_de_lang_nom_matrice_dans_le_tableau_parametres()

        multiple_col = 2
        ' The integer language is stored as text ("1" or "2"), which is the form Part 3 reads
        ' back.
        var_array_parameters_string(2, multiple_col) = column_lang                  ' langue postée en tonge 2 par l utilisateur
        ' les labels des périodes (lignes 33 à 36) prennent la langue
        multiple_col = 3                                                            ' au cas où il les remplirait aussi en tonge 3 de VB

        ' Period labels in rows 33 to 36 use translation keys 96 to 99, the same keys that map
        ' period choices 1 to 4 to the period name, so the labels and the chosen period stay in
        ' step.
        var_array_parameters_string(33, multiple_col) = array_translation_string(96, column_lang)
        var_array_parameters_string(34, multiple_col) = array_translation_string(97, column_lang)
        var_array_parameters_string(35, multiple_col) = array_translation_string(98, column_lang)
        var_array_parameters_string(36, multiple_col) = array_translation_string(99, column_lang)

        ' The example name is built from rows 78, 81 and 206 and the current period name. The
        ' period name must be set before this call, otherwise the example ends with an empty or
        ' stale part.
        cell_string = "The matrix files names must be : "
        cell_string &= """Part_1""_""Part_2""_""Part_3""_""Part_4"".(csv or geojson), "
        cell_string &= "For instance here : "
        cell_string &= var_array_parameters_string(78, 2) & "_"
        cell_string &= var_array_parameters_string(81, 2) & "_"
        cell_string &= var_array_parameters_string(206, 2) & "_"
        cell_string &= periode_hpm_hps_jo_as_string
        cell_string &= ".(csv or geojson)"

        multiple_col = 3
        var_array_parameters_string(81, multiple_col) = cell_string

    End Sub

    Public Sub Force_labels_vitesse_choix_periode_dans_le_tableau_parametres()

        If speed_in_kph_unit Then
            ' il a choisi les Km/h, il faut forcer la tonge 2 à 1 car autrement on risque d'avoir une spécificité de vitesse supérieure à 130 km/h par exemple
            multiple_col = 2
            ' Row 3 holds "1" for km/h and "0" for mi/h, the same values Part 3 tests. Any other
            ' value there leaves the unit unchanged on the next read.
            var_array_parameters_string(3, multiple_col) = "1" ' Forçage de l'unité de vitesse
            multiple_col = 4
            var_array_parameters_string(227, multiple_col) = "Free-flow Speed (km/h)"
        Else
            multiple_col = 2
            var_array_parameters_string(3, multiple_col) = "0" ' Forçage de l'unité de vitesse
            multiple_col = 4
            var_array_parameters_string(227, multiple_col) = "Free-flow Speed (mi/h)"
        End If
    End Sub

    Public Sub Save_le_tableau_parameter_dans_le_file_parameter_HDD(fichier As String)

        ' Supprime le fichier à remplir dans HDD s'il existe
        If IO.File.Exists(fichier) Then IO.File.Delete(fichier)
        Dim écriture_du_file_result_csv As New System.IO.StreamWriter(fichier)

        Dim row_de_cell_to_replace_i, col_de_cell_to_replace_j As Integer
        For row_de_cell_to_replace_i = 1 To nbre_de_lignes_du_file_parameter

            ligne_as_string = ""
            For col_de_cell_to_replace_j = 1 To nbre_de_colonnes_du_file_parameter

                If var_array_parameters_string(row_de_cell_to_replace_i, col_de_cell_to_replace_j) <> "" Then
                    ligne_as_string &= """" & var_array_parameters_string(row_de_cell_to_replace_i, col_de_cell_to_replace_j) & """" & car_separateur_colonne_csv_output_files
                Else
                    ligne_as_string &= var_array_parameters_string(row_de_cell_to_replace_i, col_de_cell_to_replace_j) & car_separateur_colonne_csv_output_files
                End If
            Next
            ' Every one of the 20 columns appends a separator, so the last one is cut off.
            ' Non-empty cells are wrapped in quotes and empty ones are left bare, so a row with
            ' only column 1 filled looks like "x" followed by 19 separators.
            If Not String.IsNullOrEmpty(ligne_as_string) Then If ligne_as_string.EndsWith(car_separateur_colonne_csv_output_files) Then ligne_as_string = ligne_as_string.Substring(0, ligne_as_string.Length - 1)

            écriture_du_file_result_csv.WriteLine(ligne_as_string)    ' sauve cette ligne
        Next
        écriture_du_file_result_csv.Close()                 ' Ferme le fichier
    End Sub

    Public Sub Affectation_et_actualisation_du_nom_de_la_periode_retenue_lang()

        ' A choice outside 1 to 4 keeps the previous period name.
        If choix_periode_jour_as_byte = 1 Then periode_hpm_hps_jo_as_string = array_translation_string(96, column_lang)
        If choix_periode_jour_as_byte = 2 Then periode_hpm_hps_jo_as_string = array_translation_string(97, column_lang)
        If choix_periode_jour_as_byte = 3 Then periode_hpm_hps_jo_as_string = array_translation_string(98, column_lang)
        If choix_periode_jour_as_byte = 4 Then periode_hpm_hps_jo_as_string = array_translation_string(99, column_lang)
    End Sub

    Public Sub Programme_Part_0_de_7_init()

        ' Etape obligatoire de lancement de l'application : Initialisation de certaines variables
        texte_complet_de_la_fenetre_verbose = ""
        texte_complet_du_fichier_log_str = ""

        ' Enregistre la date au départ du programme
        la_date_epoch_1_depart_programme = Microsoft.VisualBasic.Timer

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Program version : Vers 1.408 mars 2026")     ' Affichage de la version
        Recupere_la_date_actuelle()
        ' The column separator has to be set before any output file is written, because every CSV
        ' writer in the program uses it.
        Choix_separateur_colonnes_pour_output_files_from_Os_system_en_US_or_fr_FR_formatting_convention()
    End Sub

    Public Sub Programme_Part_2b_de_7_lit_parameters_file_ds_parameters_array()

        Dim row_de_cell_to_replace_i, col_de_cell_to_replace_j As Integer

        ' S'assure que le fichier parameters existe afin de le lire
        If Not IO.File.Exists(folder_de_l_application_et_folder_root & "\" & adresse_locale_du_fichier_parameters_csv) Then
            Proc_warning_non_critical_without_termination("There is no file " & folder_de_l_application_et_folder_root & "\" & adresse_locale_du_fichier_parameters_csv)
            ' Only indices from 1 are filled and read. Row 0 and column 0 stay unused.
            ReDim var_array_parameters_string(nbre_de_lignes_du_file_parameter, nbre_de_colonnes_du_file_parameter)
            For row_de_cell_to_replace_i = 1 To nbre_de_lignes_du_file_parameter
                For col_de_cell_to_replace_j = 1 To nbre_de_colonnes_du_file_parameter
                    var_array_parameters_string(row_de_cell_to_replace_i, col_de_cell_to_replace_j) = ""
                Next
            Next
        End If

        ' >>>>>>>>>>>>>>>>>>> Charge les données du fichier csv file parameters dans un array
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours_avec_choix_delimiter(nbre_de_lignes_du_file_parameter, nbre_de_colonnes_du_file_parameter, adresse_complete_du_fichier_parameters_csv)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded parameters file : " & adresse_complete_du_fichier_parameters_csv)

        ' Remplit le tableau parameter : Recopie ligne par ligne
        ReDim var_array_parameters_string(nbre_de_lignes_du_file_parameter, nbre_de_colonnes_du_file_parameter)
        For row_de_cell_to_replace_i = 1 To nbre_de_lignes_du_file_parameter
            For col_de_cell_to_replace_j = 1 To nbre_de_colonnes_du_file_parameter
                var_array_parameters_string(row_de_cell_to_replace_i, col_de_cell_to_replace_j) = array_du_fichier_txt_data_input(row_de_cell_to_replace_i, col_de_cell_to_replace_j)
            Next
        Next

    End Sub

    Public Sub Programme_Part_3_de_7_recupere_run_number_lang_choix_periode_jour_et_speed_depuis_array_parameters()

        ' >>>>>>>>>>>>>>>>> Remplit la variable  numero_run_str, la période de jour, la langue et le speed_in_kph_unit
        Numero_du_run_as_str = "0"                                  ' par défaut
        multiple_col = 2
        cell_string = var_array_parameters_string(1, multiple_col)  ' Cherche le numero du run
        If Cell_est_integer_strictement_positif(cell_string) Then
            Numero_du_run_as_str = cell_string                  ' sinon reste à 0 pour les logs
        End If
        ' The stored run number is incremented before use, so an empty or non-positive cell gives
        ' run 1 and a cell holding "7" gives run 8. Writing this value back into row 1 lets the
        ' next run continue the count.
        Numero_du_run_as_str = CInt(Numero_du_run_as_str) + 1

        multiple_col = 2
        cell_string = var_array_parameters_string(31, multiple_col)       ' Cherche le numeo de choix de période
        ' Any value other than empty or 1 to 4 keeps the previous period choice.
        If cell_string = "" Then choix_periode_jour_as_byte = 1           ' par défaut ici est HPM
        If cell_string = "1" Then choix_periode_jour_as_byte = 1
        If cell_string = "2" Then choix_periode_jour_as_byte = 2
        If cell_string = "3" Then choix_periode_jour_as_byte = 3
        If cell_string = "4" Then choix_periode_jour_as_byte = 4

        ' Fixe la langue courante
        cell_string = "1"                                           ' Par défaut
        multiple_col = 2
        cell_string = var_array_parameters_string(2, multiple_col)
        ' Values other than "1" and "2" leave the language and the radio buttons as they were.
        If cell_string = "1" Then
            column_lang = 1
            RadioButton_En.Checked = True
        ElseIf cell_string = "2" Then
            column_lang = 2
            RadioButton_Fr.Checked = True
        End If

        ' Fixe la vitesse courante en km/h ou mi/h
        cell_string = "1"
        multiple_col = 2
        cell_string = var_array_parameters_string(3, multiple_col)
        ' Values other than "1" and "0" leave the speed unit and the radio buttons as they were.
        If cell_string = "1" Then
            speed_in_kph_unit = True
            RadioButton_kmh.Checked = True
        ElseIf cell_string = "0" Then
            speed_in_kph_unit = False
            RadioButton_mih.Checked = True
        End If

    End Sub

    Public Sub Programme_Part_6_de_7_charge_reseaux_et_centroides()

        ' These folder and file names come from the translation table, so the same run writes to
        ' differently named folders depending on the chosen language.
        file_name_text_run = array_translation_string(36, column_lang)
        dossier_racine_output_result_qgis = adresse_complete_results_folder & "\" & file_name_text_run & "_" & Numero_du_run_as_str & "_" & periode_hpm_hps_jo_as_string & "_" & date_nom_fichier_sans_les_heures
        ' Appending "_" to the application root puts the SVG output in a sibling folder named
        ' after the root plus an underscore, not inside the root. The run number and period come
        ' in the opposite order to the QGIS folder name.
        dossier_reseau_output_svg = folder_de_l_application_et_folder_root & "_\" & array_translation_string(11, column_lang) & "\" & array_translation_string(39, column_lang) & "_" & periode_hpm_hps_jo_as_string & "_" & Numero_du_run_as_str & "_" & date_nom_fichier_avec_les_minutes
        dossier_reseau_output_arbos_svg = dossier_reseau_output_svg & "\" & array_translation_string(40, column_lang)
        prefixe_fichier_resultat_as_string = array_translation_string(42, column_lang)
        file_name_text_scen = array_translation_string(43, column_lang)
        file_name_text_res = array_translation_string(44, column_lang)
        file_name_text_mat = array_translation_string(45, column_lang)
        file_name_text_arbos = array_translation_string(29, column_lang)
        file_name_text_zones = array_translation_string(46, column_lang)
        file_name_text_columns = array_translation_string(48, column_lang)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Scenario(s) count :                " & nbre_de_scenarios)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' Affiche un avertissement si tous les arbos sont créés
        If creer_les_fichiers_arbo_0_1_2 = 2 Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                           <<  WARNING ! All arbo  >>")
        Else : Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                              << without arbo >>")
        End If

        ' The CRS lines are cleared before the geojson files are read, so none carries over from
        ' an earlier call.
        ligne_crs_du_file_geojson = ""
        ligne_4_zones_geojson_crs = ""                     : ligne_4_links_geojson_crs = "" : ligne_4_correspondance_geojson_crs = ""
        ' Field names have to be defined before any geojson file is read. Zones and exchange nodes
        ' are loaded before the matrices are dimensioned and before the links are loaded.
        Noms_des_fields_reseaux_dans_les_fichiers_qgis_geojson()           ' Définit les noms des fields dans les fichiers geojson ET différentiels
        Charge_le_fichier_zones_noeuds_geojson()                       ' C est ici que l'on créée le tableau des futurs noms de zones
        If avec_pole_d_echange Then Charge_le_fichier_noeuds_de_correspondance_geojson()
        Declaration_Redim_des_variables_matrices_et_autres()
        Charge_le_fichier_troncons_geojson() ' (troncons du réseau dans les files geojson)
        List_links_trop_proches()      ' vérifie l absence de links trop proches
        List_links_identiques()
        Calcul_et_affiche_le_temps_de_calcul_estime()  ' Entame le calcul du temps estimé
        Nombre_de_troncons_vers_et_depuis_noeuds() ' Compte le nombre de troncons entrant et sortant à chaque noeud
        Calcul_de_la_dimension_brute_du_reseau_a_refaire() ' Diamètre brut du réseau entre zones, et nb_max_loop = 3 x diamètre
        ' This timestamp is taken after the node counts but before the parameter checks and
        ' connector association, so those steps count as data preparation, not loading.
        la_date_epoch_2_fin_chargement_des_donnees = Microsoft.VisualBasic.Timer
        Verifications_des_valeurs_des_parametres_troncons_manquants()
        ' Connectors can only be tied to zones once both the zones and the links are loaded.
        Associe_troncon_connecteur_aux_zones()
        If avec_recalage Then Redim_redressement_flux()                                         ' Redim la variable redressement_flux
        la_date_epoch_3_fin_preparation_des_donnees = Microsoft.VisualBasic.Timer

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' A matrix index of 0 means no matrix is calibrated, so no calibrated-matrix folder is
        ' created even when recalibration is on.
        If avec_recalage And num_matrice_a_caler > 0 Then      ' Création du dossier des matrices calées
            Cree_dossier_des_matrices_calees()
        End If

        If creer_tous_les_fichiers_svg_bool Then
            Cree_dossier_des_resultats_svg()
        End If

        Cree_dossier_des_resultats_qgis()
        ' The result folder must already exist here. The used parameters are saved under the run
        ' number, for example parameters_run_8.csv for run 8.
        Save_le_tableau_parameter_dans_le_file_parameter_HDD(dossier_racine_output_result_qgis & "\" & "parameters_run_" & Numero_du_run_as_str & extension_csv) ' Sauve le fichier parameters

        ' Créé le dossier global des résultats qgis
        dossier_qgis_resultats_globaux = dossier_racine_output_result_qgis & "\" & array_translation_string(15, column_lang)
        Cree_directory_only_if_doesn_t_exist(dossier_qgis_resultats_globaux)

        ' Créé le dossier des matrices en colonnes
        dossier_qgis_9_matrices_columns = dossier_racine_output_result_qgis & "\" & array_translation_string(19, column_lang)
        Cree_directory_only_if_doesn_t_exist(dossier_qgis_9_matrices_columns)
    End Sub

    Public Sub Programme_part_7_de_7_charge_les_matrices_and_run()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "______________________________________________________")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "SCENARIO " & scenario_i & " : Network " & reseau_nom(scenario_i))

        ' Calibration state is reset for each scenario, so corrections from one scenario do not
        ' carry into the next.
        If avec_recalage And num_matrice_a_caler > 0 Then
            Remise_a_zero_calage_redressement_flux()
        End If

        ' Charge les matrices du scénario en cours (csv ou geojson)
        If Dernier_char_de(adresse_complete_trip_matrices_folder) = "v" Then
            Charge_les_matrices_csv_du_scenario_i_en_cours()
        Else
            Charge_les_matrices_geojson_du_scenario_i_en_cours()
        End If

        ' Créée les matrices_trips par modes au format geojson
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            ' Column files are written only for modes whose matrix was found. Indices run from 1
            ' to the number of input matrices used.
            If type_input_trips_mode(row_veh_matrice_trips_i).la_matrice_existe Then
                Fichier_qgis_geojson_par_scenario_matrices_colonne(dossier_qgis_9_matrices_columns & "\", prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(row_veh_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_columns & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            End If
        Next

        ' Flows and loaded travel times are reset before the assignment, so results do not add up
        ' across scenarios.
        Mise_a_zero_debits_pour_le_scenario_i()              ' Mise à zero des débits pour le scénario en cours
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

        Remise_a_zero_tps_parcours_attention_pour_scenario_i()
        Calcul_affectation()
        Enregistrement_nombre_de_trajet_total_du_scenario()
        Enregistrement_des_tps_de_parcours_en_charge()                 ' Enregistre le tps de trajet en minutes
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        ' Flows are rounded once here, before node loads, line widths and indicators are computed,
        ' so all of these use the same rounded values.
        Calcul_unique_arrondi_des_debits_affectes()        ' Attention : probleme arrondi lorsque voiture seule +4x4
        Mise_a_jour_charge_des_noeuds()            ' Addition des charges aux niveaux des noeuds (correspondance supprimée)
        ' The width base is the highest assigned flow, so it must be computed after the final
        ' flows are known.
        If creer_tous_les_fichiers_svg_bool Then Calcul_base_largeur_traits_pour_svg()  ' définit la Base_largeur_traits (le traffic le plus fort) et fixe les dimensions de la légende
        Calcul_indicateurs_globaux_base_pour_le_scenario()      ' Ecriture dans le fichier scenarios csv, Calcul_nombre_troncons_avec_flux

        If avec_recalage = True And num_matrice_a_caler > 0 Then
            ' Recalibration runs on the finished assignment. The corrected matrix is written only
            ' for the mode at index num_matrice_a_caler.
            Proc_de_recalage_apres_ttes_les_iterations()
            Creer_fichier_matrice_redresse(dossier_racine_output_matrices_calees, _
                prefixe_nom_fichier_matrice & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_matrice_a_caler).name_as_string & "_" & periode_hpm_hps_jo_as_string _
                , extension_csv)
        End If

    End Sub
#End Region

End Class
