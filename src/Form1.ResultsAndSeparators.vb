Imports System.Globalization

Partial Public Class Form1
    Inherits Form


#Region "Boucles sur les scnearios, les périodes, les bases de matrices etc ..."


    Public Sub Cree_tous_les_resultats()
        ' programme sub etape 5 de création des fichiers SVG et des fichiers QGis
        ' itération sur les types de de fichier

        If creer_tous_les_fichiers_svg_bool Then

            ' Période d'analyse est en dehors de cette sub, on est dans le programme principal
            ' itération sur les scenarios
            For scenario_i = 1 To nbre_de_scenarios
                ' ici on crée un préfixe standard de nom de fichier avec les éléments qui servent à donner du sens au fichier: 1/ sa nature avec "Traf", 2/ le scénario, ...
                prefixe_1_fichiers_generaux_svg = "Traf_" & prefixe_fichier_resultat_as_string + "_" & file_name_text_scen & "_" & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_"

                ' ici on écrit les fichiers SVG à la racine du scénario qui sont commun à toutes les pérides
                ' graphes SVG seulement pour la première période pour tous les scénarios
                If scenario_i = 1 Then
                    ' on fait les dessins de réseau uniquement pour le premier scénario et pour tous les modes tous confondus : sert de background
                    Dessin_svg_du_reseau_fil_de_fer(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & array_translation_string(61, column_lang) & extension_svg)
                    Dessin_svg_du_reseau_avec_categories_des_noeuds_et_troncons_et_grille(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & array_translation_string(62, column_lang) & extension_svg)
                    Dessin_svg_du_reseau_avec_vitesses_a_vide_des_troncons(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & array_translation_string(64, column_lang) & extension_svg)
                    Dessin_svg_du_reseau_avec_categorie_des_troncons(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & array_translation_string(81, column_lang) & extension_svg)
                    ' Index 2 of type_sub_parent_link_autorization_veh is read for every scenario
                    ' below, so entries 1 and 2 must exist even when fewer modes are in use.
                    Dessin_svg_du_reseau_base_et_comptages(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(1).name_as_string & "_" & array_translation_string(74, column_lang) & extension_svg)
                End If

                ' ici on écrit les fichiers SVG à la racine du scénario pour afficher des résultats
                ' affichage des vitesses en charge des troncons
                Dessin_svg_du_reseau_avec_vitesses_en_charge_des_troncons(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & array_translation_string(65, column_lang) & extension_svg)
                ' affichage des conditions de circulation en charge à l'aide de couleurs comme sur la carte Michelin des conditions de circulations
                Dessin_svg_du_reseau_des_charges_et_cond_circ_uvp(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & array_translation_string(67, column_lang) & extension_svg)
                ' affichage des conditions de circulation en charge à l'aide de couleurs comme sur la carte Michelin des conditions de circulations pour la comparaison TransModelier avec les pcu
                Dessin_svg_du_reseau_des_charges_et_cond_circ_tv(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(1).name_as_string & "_" & array_translation_string(67, column_lang) & extension_svg)
                ' ici on trace en rouge tous les troncons avec des charges supérieures à la capacité défini dans le tmv
                Dessin_svg_du_reseau_des_charges_en_rouge(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & array_translation_string(71, column_lang) & extension_svg)
                ' ici on dessine les charges liées aux modèles des noeuds pour les véhicules en uvp
                Dessin_svg_des_charges_des_noeuds(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & array_translation_string(68, column_lang) & extension_svg)
                ' Ici on fait des dessins pour chaque arborescence validée par letilisateur , ce n'est pas un scenario complet , donc on double criter le scenario_i et la période
                If creer_les_fichiers_arbo_0_1_2 > 0 Then
                    ' Row 0 is reserved and skipped, and nombre_d_arbo is an inclusive bound. With
                    ' nombre_d_arbo = 3, rows 1, 2 and 3 each give one drawing.
                    For row_arbo_i = 0 To nombre_d_arbo
                        ' on se fiche de la première arbo, c'est juste pour laisser la première ligne des arbo qui est réservée
                        If row_arbo_i > 0 Then
                            ' The name ends with the raw row_link_de_l_arbo value, while the
                            ' GeoJSON arbo files further down use link_1_fixe(...).id_link. The
                            ' SVG and GeoJSON of the same arbo may therefore carry different
                            ' numbers. Two rows holding the same link value produce the same path.
                            Dessin_svg_du_reseau_et_de_l_arborescence(dossier_reseau_output_svg & "\" & file_name_text_arbos & "\" & "Traf_" & prefixe_fichier_resultat_as_string + "_" & file_name_text_scen & "_" & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & array_translation_string(72, column_lang) & "_" & row_link_de_l_arbo(row_arbo_i) & extension_svg, row_arbo_i)
                        End If
                    Next
                End If

                ' Scenario 1 is the reference for these SVG deltas and gets none itself. The QGIS
                ' deltas below compare against scenario_de_comparaison_pour_delta instead, which
                ' need not be 1.
                If scenario_i > 1 Then
                    ' ici on est pas en première itération donc on a des scénarios de comparaison, donc on peut afficher les représentations des différences
                    ' affichage des delats de charges avec l'etat de base : un avec la base et un avec le test
                    Dessin_svg_du_reseau_diff_charges(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & array_translation_string(73, column_lang) & extension_svg)
                    ' ici on dessine les delta charges liées aux modèles des noeuds pour les véhicules en uvp
                    Dessin_svg_des_delta_charges_des_noeuds(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & array_translation_string(75, column_lang) & extension_svg)
                End If

            Next
        End If
        ' This stamp is taken even when the SVG step is skipped, in which case it only marks where
        ' QGIS writing starts. DateAndTime.Timer counts seconds since midnight, so a run crossing
        ' midnight gives a smaller value than an earlier stamp.
        la_date_epoch_6_fin_creation_fichiers_svg = DateAndTime.Timer

        ' ici on crée les sous dossiers pour faire tous les fichiers de sorties au format specifique qgis : troncons avec tous les résultats, troncons avec les arbo, avec les zones , avec les vitesses dans une période
        dossier_qgis_3_troncons = dossier_racine_output_result_qgis + "\" & array_translation_string(16, column_lang)
        ' These folders are created before any writer below targets them. An existing folder is
        ' left in place, so a rerun writes into the same folders.
        dossier_qgis_3_zones = dossier_racine_output_result_qgis + "\" & array_translation_string(17, column_lang)
        dossier_qgis_7_save_input = dossier_racine_output_result_qgis + "\" & array_translation_string(18, column_lang)
        Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_troncons)
        Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_zones)
        Cree_directory_only_if_doesn_t_exist(dossier_qgis_7_save_input)
        ' ici on écrit les fichiers gis en format geojson par commodité directe pour qgis ; 
        ' ici on crée un fichier avec un nom dédié, unique et indépendant du réseau étudié pour stocker les derniers réseaux traités
        ' le suffixe "_run-n" se justifie car il peut y avoir plusieurs exécutions sur le même réseau jusqu'au lancement réel des calculs
        Fichier_qgis_reseau_geojson(dossier_qgis_7_save_input + "\", Recupere_le_nom_du_fichier_ss_extension_depuis_l_adresse_complete(file_name_avec_extension_reseau_geojson) + "_" & Numero_du_run_as_str, extension_geojson)
        ' Three copies of the input network go to the save folder, distinguished by their prefix.
        ' All of them end with the run number, so each run keeps its own copies instead of
        ' replacing earlier ones.
        Fichier_qgis_reseau_geojson(dossier_qgis_7_save_input + "\", array_translation_string(32, column_lang) + "_" + Recupere_le_nom_du_fichier_ss_extension_depuis_l_adresse_complete(file_name_avec_extension_reseau_geojson) & "_" & Numero_du_run_as_str, extension_geojson)
        Fichier_qgis_reseau_geojson(dossier_qgis_7_save_input + "\", array_translation_string(33, column_lang) + "_" + Recupere_le_nom_du_fichier_ss_extension_depuis_l_adresse_complete(file_name_avec_extension_reseau_geojson) & "_" & Numero_du_run_as_str, extension_geojson)

        ' ICI il faut déterminer s'il y a deja un scenario avec calcul pour les modes de type parent
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ' ici c'est le premier scénario de calcul pour ce mode parent, donc on crée l'option pour la création du fichier de sortie qui va contenir les type_sub_parent + zone ou noeuds
            If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
            End If
        Next
        ' dossier_qgis_resultats_globaux is not created in this sub, unlike the folders above.
        ' This file and the next cover all scenarios at once, so they sit outside both scenario
        ' loops and are written once per call.
        Fichier_txt_csv_resultats_generaux(dossier_qgis_resultats_globaux + "\" & array_translation_string(82, column_lang) + "_" & file_name_text_run & "_" & Numero_du_run_as_str & extension_csv)

        ' ici on fabrique un seul geojson pour représenter un fichier de synthèse global 
        ' avec toutes les périodes pour tous les véhicules pour tous les scénarios en comparaison avec l'état de base
        Fichier_unique_geojson_troncons_resultats_colonnes_debits_charge_tps_vitesses(dossier_qgis_resultats_globaux + "\", array_translation_string(66, column_lang) & "_" + file_name_text_run & "_" & Numero_du_run_as_str, extension_geojson)

        ' on ecrit ici tous les fichiers Qgis
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Writing QGis files ...")
        ' This is the second pass over the same scenarios. Names here drop the "Traf_" prefix and
        ' join file_name_text_scen to the scenario number without an underscore, which keeps full
        ' paths shorter than those of the SVG files.
        For scenario_i = 1 To nbre_de_scenarios
            ' on doit faire un nom de fichier court sinon on depasse les 256 caracteres du fullpath qui sont imposés par Windows pour la gestion des fichiers
            ' au dela, c'est impossible de lire ou ecrire en C ou Visual Basic les fichiers en lecture ou en ecriture ... la propriété est héritée de MsDos et Unix Apparemment
            suffixe_nom_fichier_troncons_geojson_qgis = file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str
            ' ici on renomme pour la lisibilité
            prefixe_4_nom_fichier_noeuds_pour_qgis = file_name_text_zones & "_" & file_name_text_scen & scenario_i & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string
            ' This is built from the same pieces, in the same order, as
            ' suffixe_nom_fichier_troncons_geojson_qgis, so both strings are equal. Only the zone
            ' prefix differs, and it carries neither the network name nor the run number.
            prefixe_4_nom_fichier_arbo_pour_qgis = file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str

            ' ici on crée tous les fichiers geojson en VL PL et TV et UVP et selon les différentes catégorise de véhicules et de TC de calcul pour le réseau troncons
            ' option no 2 raccourcis des conditions de circulation
            Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", array_translation_string(54, column_lang) + "_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)
            ' option no 1 toutes les colonnes sont avec des valeurs non nulles
            Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", array_translation_string(53, column_lang) + "_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)

            ' option no 3 on isole les conditions de circulation sans les records nuls 
            If choix_periode_jour_as_byte = 1 Or choix_periode_jour_as_byte = 2 Then
                ' Period choices 1 and 2 reuse the option 1 label for the zoom file; any other
                ' value uses the option 2 label.
                tv_ou_uvp = array_translation_string(53, column_lang)
            Else
                tv_ou_uvp = array_translation_string(54, column_lang)
            End If
            ' The troncons calls around here share one writer and one folder and differ only by
            ' their name prefix. If two prefixes, including mode names, become equal, the later
            ' file replaces the earlier one.
            Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", tv_ou_uvp + "_" + "zoom" + "_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)

            ' option no 4 on fait les time aux longueurs maximales du réseau pour representer les vitesses de remplissage des tronçons
            Fichier_qgis_geojson_par_scenario_troncons_vitesses_time(dossier_qgis_3_troncons & "\", array_translation_string(100, column_lang) & "_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)

            ' option no 5 pour tous les types de véhicules de base = par défaut meme si les modèles sont nuls
            ' definition comme dans le TMV : TC avec code habituel qui sont definis dans le fichier tmv et distribution_parent_mode
            For type_parent_mode_i = 1 To row_max_parent_type_modes
                ' seulement s'il y a au moins une matrice de calculée dans le fichier des matrices et si les modèles ne sont pas nuls
                If mode_parent_mode_utilise_dans_les_matrices(type_parent_mode_i) = True Then
                    ' Only parent modes flagged as used in the matrices get a file; an unused mode
                    ' leaves no file at all.
                    Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", "class_" & type_parent_mode(type_parent_mode_i).name_x + "_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)
                End If
            Next

            ' option no 6 pour tous les mode_types de base pour les véhicules sur les voies publiques 
            ' TC dont le calibrage n'est pas nul
            ' definition comme dans le TMV 
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                ' seulement s'il y a au moins une matrice de calculée dans le fichier des matrices et si les types de TC ne sont pas nuls
                If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                    Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)
                End If
            Next

            'option no 7 Meme fichier que l'option 2 mais avec le taux de PL de fond et ihm
            Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", "Taux_PL_fond_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)

            'option no 8 Meme fichier que l'option 2 mais avec le taux de PL
            Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\", "Taux_PL_" + suffixe_nom_fichier_troncons_geojson_qgis, extension_geojson)

            ' ici on crée des fichiers geojson pour afficher les arborescences sur le réseau troncons des différents modes
            If creer_les_fichiers_arbo_0_1_2 > 0 Then ' au dela, en 1 ou en 2 dans le menu déroulant, on écrit les fichiers arbo geojson
                ' création des sous dossiers pour l'affichage des arborescences sur le réseau troncons
                dossier_qgis_3_arbo_generals_toutes = dossier_racine_output_result_qgis + "\" & array_translation_string(22, column_lang)
                ' The arbo folders are checked again on every scenario pass; only the first pass
                ' actually creates them.
                dossier_qgis_3_arbo_troncons = dossier_racine_output_result_qgis + "\" & array_translation_string(23, column_lang)
                Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_arbo_generals_toutes)
                Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_arbo_troncons)
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    ' seulement s'il y a au moins une matrice de calculée dans le fichier des matrices et si les types de TC ne sont pas nuls
                    If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                        ' The writer below appends "\" to this exact path, so both spellings of
                        ' the per-mode folder must stay identical.
                        Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_arbo_troncons + "\" & array_translation_string(23, column_lang) + "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string)
                    End If
                Next
            End If

            ' écriture des fichiers dans les sous dossiers créés
            If creer_les_fichiers_arbo_0_1_2 > 0 Then ' au dela de la ligne de limite traf dll fermé soit en 1 ou en 2 si on veut créer les fichiers arbo 
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    ' seulement s'il y a au moins une matrice de calculée dans le fichier des matrices et si les types de TC ne sont pas nuls
                    If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                        For row_arbo_i = 0 To nombre_d_arbo
                            ' The writer receives the arbo row index to select the arbo. The file
                            ' name instead uses the id of the link whose row is stored in
                            ' row_link_de_l_arbo.
                            If row_arbo_i > 0 Then ' pour laisser la première row de la matrice vide pour afficher tous les résultats
                                ' on ecrit les fichiers troncons geojson pour qgis, faire un remove du dernier "\" dans la fonction en dessous, transformation du nom du fichier matrice
                                Fichier_qgis_geojson_par_scenario_csv_link_arbo_TV_VL_PL_si_non_nul(dossier_qgis_3_arbo_troncons + "\" & array_translation_string(23, column_lang) + "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\", "arbo_" + prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + array_translation_string(20, column_lang) + "link_" & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).id_link, extension_geojson, row_arbo_i, type_sub_parent_i)
                            End If
                        Next

                        If creer_les_fichiers_arbo_0_1_2 > 0 Then ' au cas ou, on peut toujours changr d'avis ! - si le réseau existe, autre que réseau 0
                            ' Creation d'un sous dossier pour écrire toutes les arbos depuis toutes les zones sur toutes les zones pour tous les modes 
                            dossier_qgis_3_arbo_zones = dossier_racine_output_result_qgis + "\" & array_translation_string(24, column_lang) ' creation du lieu où sont stockées les données de calcul des zones et des noeuds
                            Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_arbo_zones)
                            ' The per-mode zone folder is created before the zone loop, because
                            ' all three writers inside it target that folder.
                            Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_arbo_zones + "\" & array_translation_string(24, column_lang) + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string) ' creation du sous sous répertoire pour un réseau donné

                            ' Zone rows run from 1 to row_max_zone, and rows without a zone are
                            ' skipped. Each existing zone gives three files, one per last argument
                            ' 1, 2 and 3. With 2 used modes and 50 zones, that makes 300 files per
                            ' scenario.
                            For row_i_zone = 1 To row_max_zone
                                If zone_existe_row(row_i_zone) = True Then
                                    ' On creer un fichier pour chaque arborescence en geojson vers chaque zone ( chaque zone alimente les autres zones )
                                    Fichier_qgis_par_scenario_geojson_tableau_zone_arbo_TV_VL_PL_proc_lente(dossier_qgis_3_arbo_zones + "\" & array_translation_string(24, column_lang) + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\",
                                        prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & array_translation_string(24, column_lang) & "_" & array_translation_string(102, column_lang) & "_" & noeud_id_de_la_zone_row_zone(row_i_zone), extension_geojson, row_i_zone, type_sub_parent_i, 1)
                                    ' On creer un fichier en geojson pour chaque arborescence en geojson depuis une zone vers les autres zones
                                    Fichier_qgis_par_scenario_geojson_tableau_zone_arbo_TV_VL_PL_proc_lente(dossier_qgis_3_arbo_zones + "\" & array_translation_string(24, column_lang) + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\",
                                            prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & array_translation_string(24, column_lang) & "_" & array_translation_string(103, column_lang) & "_" & noeud_id_de_la_zone_row_zone(row_i_zone), extension_geojson, row_i_zone, type_sub_parent_i, 2)
                                    ' on affiche l'arbo de la zone dans les deux directions avec une valeur incrémentée sur chacun des noeuds pour montrer le trajet et le nombre d'empilement sur chaque noeud par '0'
                                    Fichier_qgis_par_scenario_geojson_tableau_zone_arbo_TV_VL_PL_proc_lente(dossier_qgis_3_arbo_zones + "\" & array_translation_string(24, column_lang) + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "\",
                                       prefixe_4_nom_fichier_arbo_pour_qgis + "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" & array_translation_string(24, column_lang) & "_" & noeud_id_de_la_zone_row_zone(row_i_zone), extension_geojson, row_i_zone, type_sub_parent_i, 3)
                                End If
                            Next
                        End If
                        ' création d'un fichier de la matrice symétrique des arborescences pour chaque mode de type 'parent' 
                        ' plusieurs fichiers pourront etre crée à chaque run : type_parent 1 vers type_parent 1 : VL , type_parent 1 vers type_parent 2 : PL Cat 1, etc ...
                        If creer_les_fichiers_arbo_0_1_2 > 0 Then
                            ' ici on après choisi de créer tous les fichiers servant à l'affichage de l'arbo
                            Fichier_qgis_par_scenario_csv_matrice_symetrique_arbo_TV_VL_PL(dossier_qgis_3_arbo_generals_toutes + "\", file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" + file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + "symetrical_matrix_of_arbos", extension_csv, type_sub_parent_i)
                            ' creation des fichiers csv pour faire des jointures et des affichages sur les différentes arbos
                            Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_TV_VL_PL(dossier_qgis_3_arbo_generals_toutes + "\", file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" + file_name_text_run & Numero_du_run_as_str & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + "arbos_table", extension_csv, type_sub_parent_i)
                            ' These tables and the symmetric matrix share one folder and one name
                            ' stem, and differ only by their final label. One set is written per
                            ' used mode and scenario, so the labels must stay distinct.
                            Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_vers_zone_TV_VL_PL(dossier_qgis_3_arbo_generals_toutes + "\", file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" + file_name_text_run & Numero_du_run_as_str & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + "table_des_arbos_troncons_vers_zones", extension_csv, type_sub_parent_i)
                            Fichier_qgis_par_scenario_csv_tableau_arbo_zone_vers_troncon_TV_VL_PL(dossier_qgis_3_arbo_generals_toutes + "\", file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" + file_name_text_run & Numero_du_run_as_str & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + "table_des_arbos_zones_vers_troncons", extension_csv, type_sub_parent_i)
                            Fichier_qgis_par_scenario_csv_tableau_arbo_zone_TV_VL_PL(dossier_qgis_3_arbo_generals_toutes + "\", file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" + file_name_text_run & Numero_du_run_as_str & "_" + type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string + "_" + "table_des_arbos_zones", extension_csv, type_sub_parent_i)
                        End If
                    End If
                Next
            End If

            ' Création d'un sous dossier pour stocker les fichiers du delta trafic
            If scenario_de_comparaison_pour_delta > 0 Then
                ' The delta folder is created on every pass, including the reference scenario's,
                ' which writes no delta file.
                sous_dossier_4_troncons_delta = dossier_racine_output_result_qgis + "\" & array_translation_string(28, column_lang)
                Cree_directory_only_if_doesn_t_exist(sous_dossier_4_troncons_delta)
            End If
            ' affichage des differences de déplacements et de conditions de circulations avec les scénarios ajoutés ou retirés en charge avec écriture au format csv
            If scenario_de_comparaison_pour_delta > 0 AndAlso scenario_i <> scenario_de_comparaison_pour_delta Then
                ' Every scenario except the reference gets four delta files, told apart only by
                ' their final translated label. With 3 scenarios and reference 2, scenarios 1 and
                ' 3 get them. Unlike the SVG deltas, scenario 1 can receive deltas here.
                Fichier_qgis_par_scenario_geojson_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(113, column_lang) & "_" & array_translation_string(43, column_lang) & scenario_de_comparaison_pour_delta & "_" & array_translation_string(87, column_lang), extension_geojson)
                Fichier_qgis_par_scenario_geojson_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(113, column_lang) & "_" & array_translation_string(43, column_lang) & scenario_de_comparaison_pour_delta & "_" & array_translation_string(90, column_lang), extension_geojson)
                Fichier_qgis_par_scenario_geojson_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(113, column_lang) & "_" & array_translation_string(43, column_lang) & scenario_de_comparaison_pour_delta & "_" & array_translation_string(88, column_lang), extension_geojson)
                Fichier_qgis_par_scenario_geojson_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(113, column_lang) & "_" & array_translation_string(43, column_lang) & scenario_de_comparaison_pour_delta & "_" & array_translation_string(89, column_lang), extension_geojson)
            End If

            ' ici on crée des exports optionnels des comptages deipuis le tmv et ne font pas partie des résultats
            ' on peut le faire qu'une seule fois sur le scénario de base depuis le tmv (ou init)
            If scenario_i = 1 Then 'seulement pour les comptages venant du tmv niveau QTraf
                ' Count exports are written on scenario 1 only, and the three files differ only by
                ' their _base, _minus and _plus suffix.
                Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(92, column_lang) & "_base", extension_csv)
                Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(92, column_lang) & "_minus", extension_csv)
                Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons + "\", suffixe_nom_fichier_troncons_geojson_qgis + "_" & array_translation_string(92, column_lang) & "_plus", extension_csv)
            End If

            ' ici on peut faire avec zone venant du tmv dans la table crée qui s'affichent systématiquement dans le fihcier des résultats noeuds
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis, extension_geojson)
            'ne fonctionne que avec un zoom au niveau 40000 ...
            ' option no 1 des noeuds 
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(54, column_lang) & "_" & array_translation_string(102, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            ' Each node option writes three variants tagged by translations 102, 103 and 104, all
            ' carrying the run number. The untagged file written just above has no run number, so
            ' each new run replaces it.
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(54, column_lang) & "_" & array_translation_string(103, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(54, column_lang) & "_" & array_translation_string(104, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)

            ' option no 2 des noeuds
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(50, column_lang) & "_" & array_translation_string(102, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(50, column_lang) & "_" & array_translation_string(103, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(50, column_lang) & "_" & array_translation_string(104, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)

            ' option no 3 des noeuds
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(nbre_max_category, column_lang) & "_" & array_translation_string(102, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(nbre_max_category, column_lang) & "_" & array_translation_string(103, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)
            Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(dossier_qgis_3_zones + "\", prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & array_translation_string(nbre_max_category, column_lang) & "_" & array_translation_string(104, column_lang) & "_" & file_name_text_run & Numero_du_run_as_str, extension_geojson)

        Next

    End Sub

#End Region

#Region "Fonctions globales de calcul et d'affichage"
    ''' <summary>
    ''' Parses a cell against computer_system_decimal_separator as recorded by
    ''' Choix_separateur_colonnes_pour_output_files_from_Os_system_en_US_or_fr_FR_formatting_convention,
    ''' so that sub must have run first. If the recorded separator is neither ',' nor '.', no
    ''' replacement is made and the text goes to the conversion unchanged.
    ''' </summary>
    Public Function Recupere_un_double_decimal_a_partir_d_une_cell_string(ByVal string_locale As String) As Double
        ' cette fonction retourne un double qui a été importé depuis une chaine de caractère utf8 et qui prend en compte le format de représentation du séparateur décimal
        ' par exemple "123,45" pour la France ou "123.45" pour les USA
        Dim CultureFormatDefinitionDansCemputer As CultureInfo = CultureInfo.CurrentCulture
        Dim double_decimal_trouve_as_double As Double = 0
        If string_locale <> "" Then ' si c'est pas vide
            ' Every ',' and '.' in the text becomes the machine's separator, so "123.45" and
            ' "123,45" both give 123.45 on either kind of machine. The text must therefore hold at
            ' most one of these characters, since each one is turned into a decimal separator.
            If computer_system_decimal_separator = "," Then ' on a un format de séparation décimal de type francais donc ',' qu'il faut convertir en point
                string_locale = string_locale.Replace(".", ",")
            End If
            If computer_system_decimal_separator = "." Then ' on a un format de séparation décimal de type américain donc '.' qu'il faut convertir en virgule
                string_locale = string_locale.Replace(",", ".")
            End If
            ' ici on fait la conversion car on est sur de la représentation décimale du libcalibrée avec un séparateur compatible
            double_decimal_trouve_as_double = Convert.ToDouble(string_locale, CultureFormatDefinitionDansCemputer)
        Else
            double_decimal_trouve_as_double = 0
        End If
        Return double_decimal_trouve_as_double
    End Function


    ''' <summary>
    ''' This must run before any CSV output and before any call to
    ''' Recupere_un_double_decimal_a_partir_d_une_cell_string, since both depend on the separators
    ''' it sets.
    ''' </summary>
    Public Sub Choix_separateur_colonnes_pour_output_files_from_Os_system_en_US_or_fr_FR_formatting_convention()
        ' cette fonction lit le systeme d'exploitation pour definir sur quel type de machine le programme tourne, 
        ' on cause ici pour lire la machine pour trouver le séparateur décimal 
        ' si on est en , on est en France : on lit la machine en francais et on écrit en francais 'fr-FR', donc comma separator
        ' si on est en . on est en usa : on lit en usa et on écrit en usa ;
        Dim CultureFormatDefinitionDansCemputer As CultureInfo = CultureInfo.CurrentCulture ' on lit la machine en francais et on écrit en francais 'fr-FR', donc comma separator
        ' The separator is captured from CurrentCulture at this call. A later change of the thread
        ' culture is not seen until this sub runs again.
        computer_system_decimal_separator = CultureFormatDefinitionDansCemputer.NumberFormat.NumberDecimalSeparator
        If computer_system_decimal_separator = "," Then
            ' A comma-decimal machine gets ';' columns so that decimal commas do not split cells.
            ' Any other decimal separator gets ',' columns.
            car_separateur_colonne_csv_output_files = ";"
        Else
            car_separateur_colonne_csv_output_files = ","
        End If
    End Sub

    Public Sub Choix_commas_ou_semicolons_du_fichier_d_entree_csv_en_cours(ByVal nom_fichier_csv_adresse_complete_local As String)
        ' ici on lit le fichier lightcount pour evaluer si c'est un fichier avec , ou ; en lisant le nbr max de , et de ; du foncier de zone qui est pris comme référence 
        ' quand c'est possible, càd index 5 sinon 1 ou même pas du tout s'il est vide
        ' The chosen input file is a el.light.count file
        Compte_les_car_speciaux_hors_quotes_du_fichier_csv(nom_fichier_csv_adresse_complete_local)
        ' ici on vient de lire le nombre de , et de ; du premier fichier qui doit etre le fichier des fonciers de zones ! 
        If semicolonCount < lineCount Then
            ' The counts come from Compte_les_car_speciaux_hors_quotes_du_fichier_csv just above.
            ' Fewer semicolons than lines means ',', so 10 lines with 9 semicolons give ','. Equal
            ' counts, including both zero, give ';'.
            car_separateur_colonne_csv_input_files = ","
        Else
            car_separateur_colonne_csv_input_files = ";"
        End If
    End Sub

    ''' <summary>
    ''' Counts over the file with quoted text included, unlike the '_hors_quotes_' variant. It
    ''' writes to the same shared counters, so whichever count runs last decides the separator.
    ''' </summary>
    Public Sub Compte_les_car_speciaux_y_compris_quotation_du_fichier_csv_ne_sert_pas(ByVal nbr_max_de_lignes_local2 As Integer, ByVal nom_fichier_csv_adresse_complete_local As String)
        ' cette fonction compte le nombre de caractères spéciaux par ligne qui sert ensuite à identifier le séparateur de réference 
        ' c'est très loin d'etre le plus pertinent des séparateurs
        ' ici le compte est fait pour l'ensemble du fichier
        If System.IO.File.Exists(nom_fichier_csv_adresse_complete_local) Then
            ' The counters are reset only when the file exists. For a missing file they keep the
            ' values of the previous count, and the separator choice then uses those.
            Dim reader_do As New System.IO.StreamReader(nom_fichier_csv_adresse_complete_local)
            commaCount = 0 ' on fait un reset des compteurs pour commencer 
            semicolonCount = 0
            pointCount = 0
            lineCount = 0
            Do Until reader_do.Peek = -1 Or lineCount = nbr_max_de_lignes_local2
                Ligne_en_cours_as_string = reader_do.ReadLine()
                ' Splitting on one character gives one more piece than there are occurrences, so
                ' "a,b,c" splits into 3 pieces and adds 2 to commaCount.
                commaCount = commaCount + Ligne_en_cours_as_string.Split(CType(",", Char())).Length - 1
                semicolonCount = semicolonCount + Ligne_en_cours_as_string.Split(CType(";", Char())).Length - 1
                pointCount = pointCount + Ligne_en_cours_as_string.Split(CType(".", Char())).Length - 1
                ' lineCount counts lines actually read, which is the figure semicolonCount is
                ' compared against when the input separator is chosen.
                lineCount += 1
            Loop
            reader_do.Close()
        End If
    End Sub


#End Region

End Class
