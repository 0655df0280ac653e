Partial Public Class Form1

    Inherits System.Windows.Forms.Form

    Const version_du_programme_as_str As String = "Vers 1.408 mars 2026"

    'Constant parameters used to dimensioning table and arrays
    Const nbr_max_of_trips_matrix_const As Integer = 16      'Cela représente le nombre maximal de matrix TV ou UVP permis, en tout
    Const nombre_max_matrices_groupe_part_2_const As Integer = 42

    Const nbre_max_de_parent_types_modes_const As Integer = 6
    Const nbre_max_de_sub_parent_modes_autorization_const As Integer = 9

    ''' <summary>
    ''' As constants, these switches are fixed when the program is built. Changing one means
    ''' rebuilding, and code guarded by a switch set to False does not run.
    ''' </summary>
    Const save_le_fichier_csv_pour_voir As Boolean = False

    Const mon_debug As Boolean = False

    Const afficher_messages_en_cours_programme_bool As Boolean = False

    Const indiquer_les_chemins_inexistants As Boolean = True

    Const coeff_taille_txt As Integer = 3
    Const car_point_virgule As String = ";"
    Const car_espace As String = " "
    Const car_point As String = "."
    Const car_virgule As String = ","
    ''' <summary>
    ''' Chr(34) is the double quote. It is written this way because a quote inside a Visual Basic
    ''' string literal must be doubled.
    ''' </summary>
    Const car_guillemet As String = Chr(34)
    Const car_tiret As String = "_"
    Const car_rien As String = ""
    ''' <summary>
    ''' The GeoJSON separators are fixed and do not follow the CSV separator settings or the system
    ''' culture. JSON numbers accept only "." as the decimal mark and "," between values.
    ''' </summary>
    Const car_separateur_champ_geojson As String = ","
    Const car_sep_decimal_geojson As String = "."

    ''' <summary>
    ''' This is the Windows folder separator, matching the platform of .NET Framework and Windows
    ''' Forms.
    ''' </summary>
    Const car_separateur_dossier As String = "\"

    Const nbre_de_colonnes_du_file_parameter As Integer = 20
    ''' <summary>
    ''' Every tab start line below must stay under this line count.
    ''' </summary>
    Const nbre_de_lignes_du_file_parameter As Integer = 380
    Const nbre_max_category As Integer = 51

    'Path of folders
    Const extension_xlsx As String = ".xlsx"
    Const extension_txt As String = ".txt"
    Const extension_svg As String = ".svg"
    ''' <summary>
    ''' This path starts and ends with a backslash. The folder it follows must not end with one, or
    ''' the result holds a doubled separator.
    ''' </summary>
    Const dossier_input_data As String = "\_traffic_model_data\"
    Const folder_run_number As String = "run_number"
    ''' <summary>
    ''' This ends with a backslash, so a file name can follow it directly.
    ''' </summary>
    Const sous_dossier_des_parametres_du_program As String = "program_parameters\"
    Const file_name_parameters As String = "parameters"
    Const file_name_log_txt As String = "log"
    ''' <summary>
    ''' vbCrLf is the Windows carriage return and line feed pair.
    ''' </summary>
    Const string_de_fin_de_ligne As String = vbCrLf

    Const nom_col_reseau_wkt_ne_sert_plus As String = ""

    'String Names of columns in input data files
    Const nom_col_id_link As String = "Row_id"
    Const nom_col_category As String = "Category"
    Const nom_col_cost_factor_x100_VL As String = "PEN_VLx100"
    Const nom_col_cost_factor_x100_PL As String = "PEN_PLx100"
    Const nom_col_cost_factor_x100_BUS As String = "PEN_Tcx100"
    Const nom_col_arbo As String = "With_arbo"
    Const nom_col_hpm_count As String = "Aph_count"
    Const nom_col_hpm_est As String = "Aph_est"
    Const nom_col_hps_count As String = "Pph_count"
    Const nom_col_hps_est As String = "Pph_est"
    Const nom_col_jo_count As String = "Aat_count"
    Const nom_col_jo_est As String = "Aat_est"
    Const nom_col_du_premier_reseau_dans_fichier_reseau_geojson As String = "Net_01"

    'Numero de colonne du programme de nos colonnes importantes
    Public num_col_id_link, num_col_category,
    num_col_cost_factor_x100_VL, num_col_cost_factor_x100_PL, num_col_cost_factor_x100_BUS,
    num_col_arbo,
    num_col_hpm_count, num_col_hpm_est, num_col_hps_count, num_col_hps_est,
    num_col_jo_count, num_col_jo_est As Integer
    Const Premiere_ligne_de_donnees_du_tableau_import_links_troncon As Integer = 1       ' Indique la ligne de départ des données dans le fichier .csv
    Const Premiere_ligne_de_donnees_du_tableau_import_nodes As Integer = 1
    Const nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson As Integer = 120

    'nombre de colonnes du fichier geojson des zones
    Const nom_col_zones_geojson_id_zone_QGis As String = "Id"
    'nom de la colonne du numéro de la correspondance calculé par code et donné par QGis
    Const nom_col_geojson_num_correspondance_QGis As String = "Id"
    'n° de colonne de la donnée dans le tableau des zones du fichier .geojson
    Public num_col_zones_geojson_id_zone_QGis, num_col_geojson_num_correspondance_QGis As Integer

    Const ligne_premiere_valeur_matrice_csv As Integer = 4
    Const colonne_premiere_valeur_matrice As Integer = 4
    Const ligne_des_numeros_zones As Integer = 1
    Const colonne_des_numeros_zones As Integer = 1

    Const ligne_premiere_valeur_matrice_geojson As Integer = 1
    ''' <summary>
    ''' The O, D and flow column numbers below (2, 4 and 6) must stay under this maximum of 15.
    ''' </summary>
    Const nombre_de_colonnes_max_des_fichiers_matrix_geojson As Integer = 15
    Const col_O_matrix_geojson As Integer = 2       'Colonne ou se trouve nos O dans le fichier de données du format geojson des TRIP MATRIX. 
    Const col_D_matrix_geojson As Integer = 4       'Colonne ou se trouve nos D dans le fichier de données du format geojson des TRIP MATRIX. 
    Const col_flow_matrix_geojson As Integer = 6    'Colonne ou se trouve nos Flow dans le fichier de données du format geojson des TRIP MATRIX. Ce sont les flux
    '   lus dans les fichiers TRIP MATRIX.csv, ils sont en vehicule = flow (sic) sans mention de parts d'UVP ou TV !!

    Const taille_cercle_OD As Integer = 6   'A mon omble le parametre en pixel de la localisation des zones Origine-Destination


    'Coeffficients des roads Geometry dans le viewer
    Const coeff_correcteur_longueur_link_a_vol_d_oiseau As Double = 1.15

    Const separation_inter_colonne As Integer = 25
    Const hauteur_min_de_ligne As Integer = 0 'Ca c'est la hauteur de ligne minimale à afficher dans le tableau
    '                                                                                                de tes charges (et débit ) de links ainsi que dans les contraintes
    Const nbre_max_curves As Integer = 3

    'Cte sur le numero de ligne  de départ de la visualisation des parameters_from file dans les ui_cell()
    Const premiere_ligne_du_tab_log As Integer = 1
    Const premiere_ligne_du_tab_files As Integer = 4

    'Cte sur le numero de ligne  de départ de la visualisation des parameters_from file dans les ui_cell()
    Const premiere_ligne_du_sub_tab_sub_class As Integer = 184
    Const premiere_ligne_du_sub_tab_sub_sub_class As Integer = 201

    Const dimension_tooltip As Integer = 20

    Const mon_saut_de_ligne_perso As String = vbCrLf

    Public nom_field_des_reseaux_ds_les_fichiers_qgis_geojson() As String
    Public num_col_des_reseaux_ds_le_fichier_links_geojson() As Integer
    Public num_col_des_reseaux_ds_le_fichier_zones_geojson() As Integer
    Public num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson() As Integer

    Public noeud_du_reseau_le_plus_proche_de_la_zone As Integer

    Public intervertion_realisee As Boolean
    Public sommet_i As Integer
    Public strValue As String
    Public exponent As Integer
    Public mantissa_str As String
    Public mantissa_est_negatif As Boolean

    Public position_du_separateur_de_dossier_dans_la_chaine As Integer
    Public nom_fichier_local As String      'Pour faire machin = nom_sans_le_dossier_I de Shortest Pathsv01.csv
    Public adresse_locale_local As String

    Public power_weight_of_i As Double

    'Modif V1.027 Ajout de array_du_fichier_txt_data_input , qui me sert de temporaire stockage des data du fichier input txt pour pouvoir les afficher puis les copier dans le array ad hoc
    'Le primitif  String array de lecture du fichier .txt A chaque ligne du fichier correspond une line dans ce array
    ' Modif V1.015 remplacement eventuel du caract separateur. : çàçàçàçà sera remplaçé par la valeur de virgule ou de point virgule
    Public array_du_fichier_txt_data_input(,) As String
    Public var_array_parameters_string(,) As String

    ''' <summary>
    ''' The input and output CSV separators are kept apart, so files can be read with one separator
    ''' and written with another.
    ''' </summary>
    Public car_separateur_colonne_csv_input_files As String
    Public car_separateur_colonne_csv_output_files As String

    'Les variables entières générales
    'iiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiiii
    Public i, j, k, l, m As Integer
    Public pipo_int_1, pipo_int_2, ilouf, valeur_int, pipaf, pipotage As Integer
    Public pipo1, pipo2, pipo3, pipo4, id As Integer

    'Variables double
    Public pipo_double_0, pipo_double_1, pipo_double_2, pipo_double_3 As Double
    Public pipotage_double_1, pipotage_double_2, pipotage_double_4, pipouf_dble, pipa_dble As Double
    Public pippox_double, piko_double As Double

    'variables string
    'sssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssss
    Public pipo_str_1 As String
    Public pipo_string As String
    'variable boolean
    'bbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbbb
    Public pipo_bool As Boolean
    ' variable mixées pour le reading du fichier data text line par line
    Public nbre_d_enregistrements As Integer, est_premiere_ligne As Boolean, colonne_coordinates As Integer
    Public my_string_coordonnees_line_geojson, reste_de_la_ligne As String
    Public ligne_crs_du_file_geojson, ligne_4_zones_geojson_crs As String
    Public ligne_4_links_geojson_crs, ligne_4_correspondance_geojson_crs, ligne_4_matrix_geojson_crs As String

    Public texte_complet_de_la_fenetre_verbose As String
    Public car_suivant As String
    Public position_du_premier_point_dans_la_chaine, position_du_premier_pt_virgule_dans_la_chaine, position_du_premier_lr_fin_de_ligne As Integer
    Public ligne_wkt_expurgee As String
    Public coord_en_string As String
    Public scenario_de_comparaison_pour_delta As Integer
    Public annee_as_string, month_as_string, day_as_string, hour_as_string, min_as_string As String
    Public nbre_max_de_noeuds_premiere_approximation As Integer
    Public id_max_categories As Integer
    Public nbre_max_links_fields_et_vertices As Integer
    Public nombre_de_colonnes_max_des_fichiers_reseaux_links_geojson As Integer
    Public cout_gen_trajet_max As Integer
    Public potentiel_de_la_zone_de_destination As Integer               'Potentiel à l'arrivée lorsqu 'on doit chercher l'origine
    'd'un chemin de part les links_a_vide_avec_branches
    Public tolerance_cout_gen_parcours_troncon As Double
    Public cout_gener_troncon_max_par_defaut As Integer
    Public noeud_isochrone As Integer
    Public seuil_min_tracage_ligne_desir As Integer
    Public taille_supp_de_fichier_matrice As Integer

    ' ***** ********DEBUTS DES VARIABLES PROVISOIRES POUR CODER **********************
    Public flux_texte As System.IO.StreamWriter
    Public Ligne_en_cours_as_string As String
    Public capacite_max_link As Integer
    'Variable adresse des folders on va commencer a les placer ici, puisqu une bonne partie de ces adresses
    'existent en au début de m_Shortestpaths non ce n est pas idiot
    'sssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssssss

    'Variable Fichiers
    Public string_reste_du_fichier As String
    'le nom et le parcours de fichier
    Public folder_parameters As String
    Public folder_de_l_application_et_folder_root As String
    Public folder_matrices_calees_csv As String
    'Le fichier input text dans le tableau des données du fichier text .txt
    Public fichier_txt, file_name_text_run As String

    'Adresses complètes des fichiers ou dossiers 
    Public adresse_complete_du_fichier_csv, adresse_complete_du_fichier_parameters_csv, adresse_complete_du_fichier_geojson,
        adresse_complete_reseau_geojson, adresse_complete_zones_geojson As String
    Public adresse_complete_poles_d_echange_geojson, adresse_complete_trip_matrices_folder, adresse_complete_results_folder As String

    'Adresses locales des fichiers utilisés par le programme
    Public adresse_locale_du_fichier_csv, adresse_locale_du_fichier_parameters_csv, adresse_locale_du_fichier_geojson,
        adresse_locale_reseau_geojson, adresse_locale_zones_geojson As String
    Public adresse_locale_poles_d_echange_geojson, adresse_locale_trip_matrices_folder, adresse_locale_results_folder As String

    'Noms des fichiers avec extensions utilisés par le programme
    Public file_name_avec_extension_reseau_geojson, file_name_avec_extension_zones_geojson,
        file_name_avec_extension_noeuds_de_correspondance_geojson As String
    Public file_name_avec_extension_matrix_geojson As String

    Public prefixe_nom_fichier_matrice As String
    '*********************************************************************************
    'Pour tester l'existence des fichiers et dossiers (plus de variables )
    Public le_fichier_existe As Boolean

    'les variables date
    Public date_nom_fichier_avec_les_minutes, date_nom_fichier_sans_les_minutes, date_nom_fichier_sans_les_heures As String

    'Les noms des fichiers output_text du programme
    Public file_name_text_scen As String
    Public file_name_text_res As String
    Public file_name_text_mat As String
    Public file_name_text_arbos As String
    Public file_name_text_zones As String
    Public file_name_text_columns As String
    Public prefixe_fichier_resultat_as_string As String
    Public Numero_du_run_as_str As String
    Public program_Directory As String

    'Nbre d'iterations
    Public Nbre_d_iterations_max, derniere_ligne_provisoire_troncon As Integer
    Public creer_les_fichiers_arbo_0_1_2 As Integer
    Public avec_recalage As Boolean
    'Pourr ceux qui sont zarbos
    Public coeff_largeur_trait_troncons_dbl As Double
    Public seuil_affichage_des_variations_en_pc, seuil_affichage_des_variations_en_debit_min As Integer
    'Les compteurs
    Public row_i_curve As Integer
    Public row_max_curve As Integer
    Public row_j_zone As Integer
    Public row_i_zone As Integer
    Public row_zone_depart, row_zone_arrivee As Integer
    Public id_noeud_depart, id_noeud_arrivee As Integer
    Public row_du_link As Integer
    Public row_i_pole_correspondance As Integer

    'Les variables pour calcul des chemins
    Public longueur_max_chemin_min_entre_zones_A_B, longueur_max_chemin_min_de_zone_A, longueur_max_chemin_min_vers_zone_B As Integer
    Public nbre_max_troncons As Integer
    Public longueur_du_1er_troncon_en_m, longueur_du_2d_troncon_en_m As Integer
    Public longueur_du_troncon_resultant_en_m As Integer
    'Variable date
    Public la_date_epoch_1_depart_programme As Double
    Public la_date_epoch_2_fin_chargement_des_donnees As Double
    Public la_date_epoch_3_fin_preparation_des_donnees As Double
    Public la_date_epoch_4_debut_des_calculs As Double
    Public la_date_epoch_5_fin_des_calculs As Double
    Public la_date_epoch_6_fin_creation_fichiers_svg As Double
    Public la_date_epoch_6_fin_creation_fichiers_qgis As Double
    Public la_date_epoch_fin_en_seconde As Double
    'La variable de confort pour dimensioner le tableau reseau
    Public nombre_de_lignes_data_du_fichier_geojson As Integer
    Public nombre_de_lignes_du_fichier_csv As Integer
    Public nombre_de_colonnes_du_fichier As Integer
    Public nbre_car As Integer
    Public cellule_string, cell_string As String
    Public premier_caractere_de_la_chaine, dernier_caractere_de_la_chaine As String
    Public origine_chemin_atteinte_en_remontant_de_la_zone_arrivee As Boolean
    Public longueur_max_chemin_en_links_sans_correspondance_sans_effet As Integer
    Public longueur_max_chemin_atteinte_pas_encore_affiche As Integer
    Public aucun_link_ajoute_bool As Boolean
    Public tps_en_s_de_parcours_min_d_un_troncon_a_vide As Integer
    Public row_category As Integer
    Public row_link_i As Integer
    Public row_link_k As Integer
    Public row_link_l As Integer
    Public row_point_de_calage As Integer
    Public id_qgis_link_i As Integer
    Public row_arbo_i As Integer
    Public row_arbo_j As Integer
    Public numero_de_row_ordre_du_link As Integer

    Public noeud_i As Integer
    Public i_noeud As Integer
    Public id_noeud As Integer
    Public iteration_i As Integer
    Public scenario_i As Integer
    Public nbre_de_scenarios As Integer
    Public reseau_num() As Integer
    Public reseau_nom() As String
    Public num_matrice As Integer
    Public nom_horizon_mat_as_string() As String
    Public choix_periode_jour_as_byte As Byte
    Public matrice_numero_du_scenar() As Integer
    Public ligne, colonne As Integer
    Public ligne_0_du_tab As Integer
    Public ligne_en_cours As Integer
    Public abscisse_ligne As Integer
    Public ordonnee_ligne As Integer           'Modif Translate
    Public noeud_row_en_cours_du_chemin_en_partant_de_la_fin As Integer
    Public nombre_de_branches_du_carrefour(,) As Integer
    Public Ce_noeud_mouvement_est_interdit As Boolean
    'Variables concernant les matrices origine-desination
    Public diametre_du_reseau As Integer
    Public row_max_matrices_trips_input_utilisees As Integer
    Public nbr_of_modes_trips_base As Integer
    Public nbre_max_de_modes_trajet_base As Integer
    Public trajet_bi_sub_mode_parent As Boolean
    Public row_max_parent_type_modes As Integer
    Public row_max_of_sub_parent_modes As Integer
    Public type_parent_mode_i As Integer
    Public type_sub_parent_i, type_sub_parent_j As Integer
    Public row_parent_type_veh As Integer
    Public row_sub_parent_veh As Integer
    Public row_veh_matrice_trips_i As Integer
    Public submode_base_bis As Integer
    Public sub_mode_de_debut_du_trajet As Integer
    Public second_sub_mode_de_fin_de_trajet_possible As Integer
    Public row_sub_parent_et_autorisation_1 As Integer
    Public row_sub_parent_et_autorisation_2 As Integer
    Public somme_matrice_input_total(,) As Double
    Public matrice_somme_veh_de_l_origine(,) As Double
    Public somme_matrice_input_zones_autorisees(,) As Double

    Public le_fichier_matrice_existe() As Boolean
    Public nbre_trajets_pour_sub_parent_veh(,) As Double
    Public nbre_trajets_all() As Double, nbre_trajets_tv() As Double, nbre_trajets_uvp() As Double
    Public matrices_type_veh_input(,,) As Double
    Public tv_ou_uvp As String
    Public nombre_de_modes_autorises_dans_la_matrice() As Integer
    Public flux_de_la_zone_depart_a_affecter As Double
    Public flux_a_affecter_veh_OD(,) As Double
    'Pour connaitre le numéro de row des 3 links partant de ce link
    Public row_link_de_l_arbo() As Integer
    'Pour créer les fichiers d'arbos
    Public nombre_total_de_links_de_calage As Integer
    Public est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(,) As Boolean
    Public loop_max, loop_i, nb_max_loop As Integer

    Public ligne_as_string, la_notice As String
    Public dossier_qgis_resultats_globaux, dossier_qgis_3_troncons, dossier_qgis_3_zones As String
    Public sous_dossier_4_troncons_delta As String
    Public dossier_qgis_3_arbo_troncons, dossier_qgis_3_arbo_generals_toutes As String
    Public dossier_qgis_7_save_input, dossier_qgis_9_matrices_columns As String
    Public dossier_qgis_3_arbo_zones As String
    Public prefixe_1_fichiers_generaux_svg As String
    Public suffixe_nom_fichier_troncons_geojson_qgis As String
    'Le préfixe du nom des fichiers. le premier est constant, l'autre prend la valeur  "Links" ou "Noeuds" geojson output
    Public prefixe_4_nom_fichier_arbo_pour_qgis As String
    Public prefixe_4_nom_fichier_noeuds_pour_qgis As String

    Public delta_x, delta_y As Integer
    'Pour compenser le matherror de la function ATan2 qui utilisait des doubles qui donnait parfois 91 ou 89
    Public angle_as_int As Integer
    'Il dois y avoir une meilleure façon de traiter ce problème de division par 0 de my_math
    'Modif V018 Ajout caclcul de l'angle maximal à droite et à gauche, entre tous les troncons sens unique arrivant
    Public angle_absolu_du_link As Double
    Public angle_max_droite_en_deg_as_int, angle_max_gauche_en_deg_as_int As Integer
    Public row_troncon_angle_max_droite, row_troncon_angle_max_gauche As Integer
    Public nbre_de_link_sens_unique_partant As Integer
    Public courbure_exposant, decalage, proportionalite, coeff_multiplicateur As Double
    'Les temps de parcours des troncons et des noeuds, donc du cout généralisé Origine vers Destination
    Public charge_intermediaire_double As Double
    Public Tps_parcours_en_charge_des_troncons_en_s() As Double
    Public coeff_tps_pour_cout_generalise_trajet As Integer
    Public cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie As Integer
    'A qui je vais baser les cout gen de l'OD donnet
    Public existence_chemin_od(,,) As Boolean
    Public longueur_min_chemin_od_a_vide(,,) As Integer
    Public derniere_loop_avec_modif As Integer
    'Le cout geneneralisé du troncon aller simple, voiture particulière
    'Le cout geneneralisé du troncon aller simple, Transports Collectifs sur voie réservée
    'Le cout geneneralisé du troncon aller simple, Marche à pied
    Public cout_generalise_troncon_ds_trafic() As Integer
    Public cout_generalise_troncon_TC_site_propre() As Integer
    Public cout_generalise_troncon_marche_a_pied() As Integer
    Public nombre_de_correspondance_pour_cet_O_D As Integer
    Public periode_hpm_hps_jo_as_string As String

    ' Les variables de numéros de colonnes du tableau input des file.csv , utiles au parcours du button_verify_as_date
    Public col As Integer

    Public row_link_du_point_de_calage() As Integer
    Public row_de_la_id_category() As Integer
    Public row_noeud_du_id_noeud() As Integer
    Public noeud_id_de_la_zone_row_zone() As Integer
    Public row_zone_du_id_zone() As Integer
    Public id_max_zone As Integer
    Public id_max_pole_d_echange As Integer
    Public nouveau_noeud_a_creer As Boolean
    Public id_noeud_trouver As Boolean
    Public id_noeud_a_utiliser As Integer
    Public coordonnees_du_troncon_en_cours_as_string As String
    Public coordonnees_du_point_en_cours_as_string As String
    Public coord_du_link_X1, coord_du_link_Y1, coord_du_link_X2, coord_du_link_Y2 As Integer
    Public provisoire_row_noeud_x_qgis(), provisoire_row_noeud_y_qgis() As Integer
    Public provisoire_id_noeud_du_noeud_row() As Integer
    Public chaine_tout_sub_modes_autorises As String
    Public point_de_correspondance_a_utiliser_dans_scenario(,) As Boolean
    Public noeud_est_correspondance_VP_TC_ou_TC_VP(,) As Boolean
    Public noeud_est_correspondance_TC_TC(,) As Boolean
    Public noeud_row_depart_du_row_link(), noeud_row_arrivee_du_row_link() As Integer

    Public troncon_a_utilise() As Boolean
    Public link_ouvert_au_sub_parent(,,) As Boolean
    Public zone_ouverte_au_sub_parent(,,) As Boolean
    Public zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(,) As Boolean
    Public debits_mode_veh_output_link(,,,) As Double
    Public debits_tv_link(,,) As Double
    Public debits_uvp_link(,,) As Double
    Public debits_iteration_tv_link(,,) As Double
    Public debits_iteration_uvp_link(,,) As Double
    Public nbre_max_de_modes As Integer
    Public categorie_modes_autorises As Integer
    'variables concernant les modes de transports
    Public sub_parent_mode_utilise_dans_les_matrices() As Boolean
    Public mode_parent_mode_utilise_dans_les_matrices() As Boolean
    Public zone_existe_row() As Boolean
    Public nombre_d_arbo As Integer
    'Les autres variables concernant le calage   
    Public nombre_de_points_de_calage As Integer
    'les variables concernant le calcul des chemins a vide
    Public charge_row_noeud(,) As Double
    Public noeud_row_xx_atteint() As Boolean
    Public potentiel_du_row_noeud_depuis_O(,) As Integer
    Public noeud_a_deja_ete_atteint() As Boolean
    Public noeud_deja_atteint() As Boolean
    Public pipo_potentiel_avant_correspondance_int As Integer
    Public potentiel_row_noeud_en_cours_int As Integer
    Public pipo_potentiel_debut_int As Integer
    Public pipo_cout_troncon_int As Integer
    Public cout_tps_pour_isochrone_atteinte_du_row_noeud() As Double
    Public mystring As String
    Public row_troncon_en_cours As Integer

    Public nbre_max_de_troncons_arrivants_a_un_noeud As Integer
    Public nbre_de_troncons_arrivant_au_row_noeud() As Integer
    Public row_troncons_arrivants_au_row_noeud(,) As Integer
    Public link_arrivant_a_ce_noeud_ajoute_bool As Boolean
    Public loop_j As Integer
    Public aucun_cout_acces_noeud_modifie As Boolean

    Public num_id_noeud_max As Integer

    Public row_max_zone As Integer
    Public row_max_pole_correspondance As Integer
    Public row_max_link_dont_connecteurs As Integer
    Public nbre_lignes_fichier_excel_troncons As Integer
    Public row_i_noeud As Integer
    Public row_i_en_cours_noeud As Integer
    Public row_max_noeud As Integer
    Public nbre_noeuds_penalises As Integer
    Public nbre_categories As Integer
    Public row_max_category As Integer
    'La variable concernant le cadre du réseau tracé dans les fichiers de visualisation .svg
    Public cadre_reseau_x1_egal_0, cadre_reseau_x2_positif, cadre_reseau_y1_egal_0, cadre_reseau_y2_positif As Integer

    Public taille_texte As Integer
    Public couleur_trait As String
    Public couleur_du_noeud As String
    Public noeud_x_min, noeud_x_max, noeud_y_min, noeud_y_max As Integer
    Public amplitude_x_reseau As Integer
    Public amplitude_y_reseau As Integer
    Public CanvasX As Integer
    Public CanvasY As Integer
    Public deplacement_noeuds_x As Integer
    Public deplacement_noeuds_y As Integer
    Public demi_largeur_trait_dbl As Double
    Public demi_largeur_du_noeud As Integer
    Public longueur_du_troncon_dbl As Double
    Public StartX, StartY, EndX, EndY As Double
    Public decalage_x As Double
    Public decalage_y As Double
    Public coord_x As Double
    Public coord_y As Double
    Public coeff_mult_largeur_trait_dbl() As Double

    Public speed_in_kph_unit As Boolean
    Public estimated_calc_time As String
    ''' <summary>
    ''' This can be "," on some systems. It can therefore differ from car_sep_decimal_geojson, which
    ''' stays "." because JSON allows no other decimal mark.
    ''' </summary>
    Public computer_system_decimal_separator As String

    Public Nodes() As Node
    Public link_1_fixe() As Links_part_1_fixe 'Tout ce qui est "unique" par link (pas "variable" selon les arbos): les attributs et nom de liens, tables "Links" et "Types_troncons"
    Public link_1_sommet(,) As Links_1_sommet       ' Les nodes_of_a_link_as_wkt, les coord des noeuds concernés par le lien
    '                                            c'est à dire le parcours (décalcage des coordonnees du centre du link)
    'En cours, création du tableau qui va remplacer links_part_1 et 3
    Public link_2_suite(,) As Links_2_suite

    'Variable  concernant les 4 matrices triées sur les 4 type de matrices contenues dans les fichiers trips
    Public type_input_trips_mode() As Types_input_trips_modes
    'variable des types de modes de transports origine==>destination
    Public sub_mode_parent_autorise_dans_la_matrice(,) As Boolean
    Public est_mode_parent_autorise_dans_matrice(,) As Boolean
    ' A titre indicatif prendre note du nombre de Destination autorisées sur la matrice de chaque type de transp Input
    'variable des types de modes de transports
    Public nombre_de_destinations_de_la_matrice_csv() As Integer
    Public type_parent_mode() As Types_parent_mode
    Public type_sub_parent_link_autorization_veh() As Types_sub_parent_veh
    'variable des types de zones
    Public zone() As Zones
    'variable pour les pole_d_echange ou correspondances
    Public pole_d_echange() As Pole_d_echanges
    Public categorie_troncons() As Categories_troncon
    Public oulipoupo As Integer         ' une variable d'essai
    Public nombre_de_troncons_connecteurs As Integer

    Public dist_min_au_carre_en_m As Double
    'Les variables de calage
    Public num_matrice_a_caler As Integer
    Public link_de_calage_flux_od(,,) As Double
    Public link_de_calage_flux_tot() As Double
    Public matrices_a_caler_input_total_Origine() As Double
    Public matrices_a_caler_input_total_Destination() As Double
    Public matrices_type_veh_input_calee(,) As Double
    Public coeff_redressement_du_troncon() As Double
    Public valeur_od_min_dans_matrice_calee As Double
    Public coeff_d_augmentation_de_l_OD_1, coeff_d_augmentation_de_l_OD_2 As Double
    Public ecart_avant, ecart_apres As Double
    Public somme_des_ecarts_au_carre_avant, somme_des_ecarts_au_carre_apres As Double
    Public iteration_nbre_points_de_calage As Integer
    Public nbre_pts_de_calage_concernes_par_l_OD_1, nbre_pts_de_calage_concernes_par_l_OD_2 As Integer
    Public nbre_pts_de_calage_ameliores As Integer
    Public tous_pts_de_calage_ameliore As Boolean
    Const nbre_max_points_de_calage As Integer = 5
    Public valeur_a_troquer As Double
    Public matrices_type_veh_input_calee_de_test_OD_1, matrices_type_veh_input_calee_de_test_OD_2 As Double

    'Les variables concernant le fichier debit du fichier links geojson coming from QGIS
    Public id_qgis_max_des_links_avec_les_connecteurs As Integer
    Public id_max_des_links_du_fichier_reseau_ss_connecteurs_csv As Integer
    Public row_du_link_en_cours As Integer
    Public row_max_des_links_hors_connecteurs As Integer
    Public continuer_la_boucle As Boolean
    Public noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs() As Boolean

    ' les variables de controle de la coherence des fichiers din et dout
    Public dist_totale_parcourue_en_km_TV() As Double
    Public dist_totale_parcourue_en_km_uvp() As Double
    Public dist_totale_parcourue_en_km_par_sub_parent(,) As Double
    Public temps_total_trajets_par_sub_parent_en_s(,) As Double
    Public temps_total_trajets_par_sub_parent_en_h(,) As Double
    Public longueur_voies_reseau_ouvertes_au_sub_parent_en_km(,) As Double
    Public longueur_moy_trajet_en_m(,) As Integer
    Public longueur_voies_reseau_en_km() As Double
    Public longueur_bandes_reseau_en_km() As Double
    Public IK_voie() As Integer
    Public IK_bande() As Integer

    'Varible ajoutées pour reprendre le code rapidement
    Public commaCount As Integer
    Public semicolonCount As Integer
    Public pointCount As Integer
    Public lineCount As Integer
    Public Est_entre_Quotes As Boolean
    Public ligne_sans_entre_quotes As String
    Public quote_est_ouverte As Boolean
    Public nombre_de_points_ds_la_chaine As Integer
    Public nombre_de_virgules_ds_la_chaine As Integer
    Public largeur_label As Integer
    Public hauteur_de_ligne As Integer
    Public decalage_y_affichage As Integer
    Public decalage_x_en_colonnes As Integer
    Public compteur_int As Integer
    Public le_numero_de_ligne_int, le_numero_de_colonne_int As Integer
    Public un_char As Char
    Public exemple_nom_de_matrice() As String
    Public my_string_locale_public_de_merde_2 As String
    Public coeff_a_dble As Double
    Public coeff_b_dble As Double
    Public convergence_diff_relative_km_double As Double
    Public convergence_standard_deviation_km_double As Double
    Public percentage_links_traffic_rel_changed_1pc_int As Integer
    Public cout_total_de_l_iteration_double() As Double
    Public il_faut_ecrire_la_ligne As Boolean
    Public longueur_tot_plouf As Integer
    Public position_du_separateur_decimal_dans_la_chaine, position_du_e_dans_la_chaine As Integer
    Public multiple_col As Integer
    Public la_ligne_est_vide As Boolean

    Public alpha_beta_hour(,) As Double
    Public alpha_beta_day(,) As Double
    Public parameter_folder_is_selected_bool As Boolean
    Public parameters_loaded_bool As Boolean
    Public parameters_checked_and_ok_bool As Boolean
    Public est_ligne_de_separation_a_afficher_avant() As Boolean
    Public est_titre_a_afficher() As String
    Public affichage_decalage_vertical_supp_apres_la_ligne() As Integer
    Public ui_cell(,) As ui_cells

    ''' <summary>
    ''' These panels are not declared WithEvents, so Handles clauses cannot bind to them. Their
    ''' events have to be attached with AddHandler.
    ''' </summary>
    Public dynamicPanel_Parameters_Files_1 As Panel
    Public dynamicPanel_Parameters_Scenarios_2 As Panel
    Public dynamicPanel_Parameters_Vehicles_3 As Panel
    Public dynamicPanel_Parameters_Link_Categories_4 As Panel
    Public dynamicPanel_Parameters_Calculation_5 As Panel
    Public dynamicPanel_Curves_6 As Panel
    Public dynamicPanel_Parameters_Miscellaneous_7 As Panel

    ''' <summary>
    ''' WithEvents lets handler methods attach to these controls through Handles clauses.
    ''' </summary>
    Friend WithEvents Label_titre_programme As Label
    Friend WithEvents Button_run As Button
    Friend WithEvents Button_afficher_la_notice As Button
    Friend WithEvents Button_credits As Button

    '*************************************Panel1_tableau_log*************************************
    Friend WithEvents TextBox_text_log_AhAh As TextBox

    Friend WithEvents RadioButton_En As RadioButton
    Friend WithEvents RadioButton_Fr As RadioButton
    Friend WithEvents GroupBox_lang As GroupBox

    '*************************************Panel2_tableau_files_parameters*************************************
    Friend WithEvents Button_Load_parameters As Button
    Friend WithEvents Button_Save As Button

    Friend WithEvents GroupBox1_speed_unit As GroupBox
    Friend WithEvents RadioButton_kmh As RadioButton
    Friend WithEvents RadioButton_mih As RadioButton

    Friend WithEvents Label_Estimated_calculation_time As Label
    Friend WithEvents TextBox_Estimated_Calculation_Time As TextBox
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tabPage_Log As TabPage
    Friend WithEvents tabPage_Files As TabPage
    Friend WithEvents TabPage_Scenarios As TabPage
    Friend WithEvents TabPage_Vehicles As TabPage
    Friend WithEvents TabPage_Link_Categories As TabPage
    Friend WithEvents TabPage_Curves As TabPage
    Friend WithEvents TabPage_Calculation As TabPage
    Friend WithEvents TabPage_Miscellaneous As TabPage
    Friend WithEvents Label1 As Label
    Friend WithEvents Label_version As Label

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

End Class
