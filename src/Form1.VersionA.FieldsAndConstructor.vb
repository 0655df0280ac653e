' Holds the main form's shared state and its minimal startup and shutdown code. Constants fix
' input folder and file names, column positions in the network, zone and correspondence-node
' tables, and row offsets in the parameter and matrix files. Public fields hold paths, counters,
' flow arrays and node data that the form's methods read and write. When the form loads, the
' embedded folder-name text is copied into a field, and disposing releases the designer's
' component container before the base form.
Imports System.IO
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Déclaration et dimension des variables"
    ''' <summary>
    ''' Upper bound on the number of trip matrices, kept separate from the vehicle-category and
    ''' scenario limits below.
    ''' </summary>
    Private Const nbr_max_of_trips_matrix As Integer = 16

    Private Const car_guillemet As String = """"
    Private Const car_separateur_decimal As String = "."

    ''' <summary>
    ''' Input folder name with a backslash at each end, so it sits between a parent path and the
    ''' subfolder names that follow.
    ''' </summary>
    Private Const dossier_input_base As String = "\_in_traffic_model_data\"
    Private Const sous_dossier_des_parametres_csv As String = "parameters_csv\"
    Private Const sous_dossier_des_vehicles_csv As String = "vehicles_csv\"
    Private Const file_name_param_scenarios As String = "scenarios_parameters"
    Private Const file_name_param_calcul As String = "calcul_parameters"
    Private Const file_name_other_param As String = "other_parameters"
    ''' <summary>
    ''' Unlike the three parameter file names above, this name and the next carry their own leading
    ''' backslash.
    ''' </summary>
    Private Const file_name_messages As String = "\messages"
    Private Const file_name_noms_des_repertoires_et_fichiers As String = "\folders_name"

    Private Const string_de_fin_de_ligne = vbNewLine
    ''' <summary>
    ''' Column indexes are 1-based positions in the input tables; several share the values 1 and 2
    ''' because each reads a different file (network, zones or correspondence nodes).
    ''' </summary>
    Private Const col_reseau_wkt As Integer = 1
    Private Const col_zone_wkt As Integer = 1
    Private Const col_noeud_correspondance_wkt As Integer = 1
    Private Const col_id_QGis As Integer = 2
    Private Const col_num_zone_QGis As Integer = 2
    Private Const col_num_noeud_correspondance_QGis As Integer = 2
    Private Const col_existence_noeud_correspondance_QGis As Integer = 4
    Private Const col_longueur As Integer = 5
    Private Const col_category As Integer = 6
    Private Const col_cost_factor_x100_VL As Integer = 7
    Private Const col_cost_factor_x100_PL As Integer = 8
    Private Const col_cost_factor_x100_TC As Integer = 9
    Private Const col_arbo As Integer = 10
    ''' <summary>
    ''' The period columns are spaced two apart (11, 13, 15), which leaves columns 12 and 14 between
    ''' them.
    ''' </summary>
    Private Const col_hpm As Integer = 11
    Private Const col_hps As Integer = 13
    Private Const col_jo As Integer = 15

    Private Const nombre_de_colonnes_max_des_fichiers_csv As Integer = 340
    ''' <summary>
    ''' Declared without bounds, so it stays Nothing until it is sized with ReDim.
    ''' </summary>
    Public contenu_du_fichier_txt_csv_en_tableau(,) As String

    Private Const nombre_max_categories_de_vehicules As Integer = 4
    Private Const nombre_max_de_scenarios As Integer = 41

    ''' <summary>
    ''' Fixed row positions in the parameter file. The first network row comes 48 rows after the
    ''' first scenario row, and the first matrix row comes 32 rows after that.
    ''' </summary>
    Private Const num_ligne_premier_scenario As Integer = 47
    Private Const num_ligne_premier_reseau As Integer = 95
    Private Const num_ligne_premiere_matrice As Integer = 127

    ''' <summary>
    ''' Matrix layout: zone numbers sit in row 2 and column 2, and values start at row 4.
    ''' </summary>
    Private Const ligne_premiere_valeur_matrice As Integer = 4
    Private Const ligne_des_numeros_zones As Integer = 2
    Private Const colonne_des_numeros_zones As Integer = 2
    Private Const Premiere_ligne_de_donnees_du_fichier_excel_reseau_troncon As Integer = 2
    Private Const Premiere_ligne_de_donnees_du_fichier_excel_zone As Integer = 2

    ''' <summary>
    ''' Form-level counters. Every method of the form shares them, so a method that changes one
    ''' changes the value the others see.
    ''' </summary>
    Public i As Integer
    Public j As Integer
    Public m As Integer
    Public pipo_1 As Integer
    Public id As Integer
    Public num_colonne_du_premier_reseau_dans_fichier_reseau As Integer
    Public num_colonne_du_premier_reseau_dans_fichier_zone As Integer

    Public nbre_max_de_noeuds As Integer
    Public num_id_noeud_max_limite As Integer
    Public distance_min_entre_2_noeuds_en_metre As Integer

    ''' <summary>
    ''' Calls GetDirectoryName twice on the running assembly's path, which gives the parent of the
    ''' executable's folder. For example, C:\app\bin\prog.exe gives C:\app.
    ''' </summary>
    Public dossier_parent_initial As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)) 'nom du dossier parent au runsvp par rapport au dossier contenant les EXEs donc .. GetDirectoryName (GetDirectoryName (exe
    Public dossier_parent_identifie As String  'dossiers par rapport au dossier initial contenant run_number.txt
    Public nom_du_fichier_csv_sans_l_extension As String
    Public directory_avec_chemin_complet As String

    Public repertoire_donnees_reseau_csv As String  ' "\_in_traffic_model_data\vehicles_csv\reseau_Nouvelle_Caledonie.xlsx"   ce programme utilise le fichier xlsx, pas le csv: "\vehicles_csv\reseau_Nouvelle_Caledonie.xlsx"
    Public repertoire_donnees_matrices_csv As String    ' donnees_matrices_VL_HPM.csv  //
    Public dossier_results_wkt As String   'le répertoire par default des données d'entrées sous Qgis. ds ce programme ce sera le reps sources/results/_in_traffic_model_data
    Public dossier_parent_des_fichiers_output_svg As String
    Public contenu_du_Fichier_folders_name_en_txt As String
    Public file_name_zones_csv As String
    Public file_name_noeuds_de_correspondance_csv As String
    Public file_name_categories_troncons As String

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so it can be joined into a path before it is
    ''' assigned.
    ''' </summary>
    Public nom_complet_du_dossier_numero_du_run As String = ""

    ''' <summary>
    ''' Array of 121 strings, indexes 0 to 120, because a VB array bound is the last index.
    ''' </summary>
    Public column_folder_text(120) As String

    Public choix_procedure As Integer
    Public Nbre_d_iterations_max_each_step As Integer
    Public nbre_steps As Integer
    Public step_affectation As Integer

    Public coeff_largeur_trait_x As Integer
    Public cout_total_scenario(,) As Double

    Public la_date_epoch_4_fin_des_calculs As Double
    Public la_date_epoch_5_fin_creation_fichiers_svg As Double
    Public nombre_de_lignes_du_fichier As Integer
    Public char_est_chiffre As Boolean ' plusieurs
    Public longueur_max_chemin_parametre As Integer
    Public longueur_max_chemin_atteinte As Integer
    Public row_link_de_calage As Integer

    Public id_noeud As Integer

    Public nbre_max_de_parent_types_modes As Integer
    Public nbre_max_de_sub_parent_modes As Integer  'toutes extensions confondues
    Public nbr_of_parent_type_modes As Integer
    Public nbr_of_sub_parent_modes As Integer  'pour la pièce jointe contenant tout les modes utilisés
    Public num_veh_matrice_trips_i As Integer

    ''' <summary>
    ''' Flow arrays have no bounds yet; code that reads them before a ReDim gets a
    ''' NullReferenceException.
    ''' </summary>
    Public matrice_somme_veh_de_chaque_origine(,) As Double
    Public flux_deja_affecte_pour_type_veh_input(,,) As Double
    Public total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input() As Double
    Public flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations As Double '//dble à cause des valeurs calees / ajouté pour le prog dawah
    Public flux_restant_a_affecter_pour_l_OD As Double
    Public flux_a_affecter_a_cette_iteration As Double
    Public flux_a_affecter_input_veh(,) As Double
    Public nombre_total_de_points_de_calage As Integer      'a affiner pour que ce ne soit que les points de calage ouverts aux modes étudiés (VL et PL par exemple)

    Public sous_dossier_5_arbo_troncons As String
    Public sous_dossier_6_arbo_generals_toutes As String
    Public sous_dossier_8_arbo_zones As String
    Public suffixe_nom_fichier_troncons_csv_qgis As String

    Private charge_intermediaire_en_pourcent_integer As Integer

    Public noeud_row_de_la_zone_row_zone() As Integer
    Public provisoire_row_noeud_depart_du_link_id_qgis() As Integer
    Public provisoire_row_noeud_arrivee_du_link_id_qgis() As Integer
    Public provisoire_row_noeud_id_noeud() As Integer
    Public chaine_sub_modes_autorises As String
    Public noeud_id_depart_du_row_link() As Integer
    Public noeud_id_arrivee_du_row_link() As Integer
    Public noeud_row_depart_du_id_link() As Integer   'les 2 derniers sont utiles lors du calage pour retrouver le noeud de départ et/ou darrivée du link à partir du row_link de calage DONC IL FAUDRA LES COMPLETER DANS OUVERTURES DES LINKS
    Public noeud_row_arrivee_du_id_link() As Integer
    ''' <summary>
    ''' Four-dimensional link flows, kept alongside three-dimensional totals and passenger-car-unit
    ''' totals per link.
    ''' </summary>
    Public debits_step1_iteration_mode_veh_output_link(,,,) As Double
    Public debits_step1_iteration_tv_link(,,) As Double
    Public debits_step1_iteration_uvp_link(,,) As Double

    Public block_de_flux_OD_min_a_affecter As Double

    Public nbre_links As Integer    'dimensionné plus loin
    Public row_max_link As Integer    'dimensionné plus loin

    Public x As Integer
    Public y As Integer
    Public x1 As Double
    Public y1 As Double
    Public x2 As Double
    Public y2 As Double
#End Region

#Region "Structures et types des variables"

    ''' <summary>
    ''' Node table of the Noeuds structure, also unsized until a ReDim.
    ''' </summary>
    Public noeud() As Noeuds

#End Region

    Public dist_min_en_m As Double 'distance minimale entre 2 points géographiques pour que ce soit des noeuds distincts

    'les variables ci-dessous sont dimensionnées dans "procedure_calage_des_fichiers_de_trips_et_affectation_des_arbos_par_sub_parent__matrix_calee()"
    Public link_step1_iteration_de_calage_flux_od(,,,) As Double

    ''' <summary>
    ''' Highest link id read from the network file without connectors, kept next to the id of the
    ''' link being processed.
    ''' </summary>
    Public id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv As Integer
    Public id_qgis_du_link_en_cours As Integer

    ''' <summary>
    ''' WithEvents is required so that methods can attach to these controls' events with Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button_run_fr As System.Windows.Forms.Button
    Friend WithEvents Button_run_en As System.Windows.Forms.Button

    ''' <summary>
    ''' Shows a modal information box with the program's credits line.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button_credits.Click

        MsgBox("Paul Martin 2014-2025 - @contact.example", MsgBoxStyle.Information, "Designer Programmer")

    End Sub

    ''' <summary>
    ''' Copies the embedded folders_name resource into a field at load time, so the folder-name text
    ''' is ready before any button runs.
    ''' </summary>
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        contenu_du_Fichier_folders_name_en_txt = My.Resources.folders_name
    End Sub

    ''' <summary>
    ''' InitializeComponent creates the designer controls, so it must run before any control on the
    ''' form is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Designer disposal: the components container is released only for an explicit Dispose when it
    ''' exists, and the base form is disposed in every case.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
