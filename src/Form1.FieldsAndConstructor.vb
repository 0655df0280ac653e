' Holds the state of the main window class, together with how the window is built and released.
' The public instance fields keep counters, flags, drawing sizes and output folder paths with
' their starting values, and each Form1 object has its own copy. All code of the class, and any
' code holding the form, reads and writes the same values for as long as that object lives. One
' shared read-only table pairs English and French texts, which are picked by row and column index.
' Field initializers run first, then the constructor builds the designer controls, and Dispose
' releases those controls before the base form cleans up.
Imports System.Drawing.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    'variables globales pour tester les erreurs dans le fichier des liens - json

    Public nbre_links_identiques As Integer = 0
    ''' <summary>
    ''' Like nbre_links_identiques above, these counters are instance fields that start at zero.
    ''' Each Form1 object therefore keeps its own totals, while array_translation_string below is
    ''' Shared and has one copy for all instances.
    ''' </summary>
    Public nbre_links_0_1_m As Integer = 0
    Public nbre_links_1_2_m As Integer = 0
    Public nbre_links_2_3_m As Integer = 0
    Public nbre_links_3_4_m As Integer = 0
    ''' <summary>
    ''' Each of these arrays is declared with upper bound 0, so it starts with exactly one element,
    ''' at index 0, whatever its name says. Storing at index 1 or higher first needs the array to be
    ''' resized, for example with ReDim Preserve; without that, the write throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public liste_des_50_links_identiques(0) As Integer
    Public liste_des_20_links_0_1(0) As Integer
    Public liste_des_20_links_1_2(0) As Integer
    ''' <summary>
    ''' Starts True, as does est_premiere_coord below. Every other Boolean flag in this declaration
    ''' block starts False, so code relying on these two sees True until it sets them itself.
    ''' </summary>
    Public premier_link_sans_vertice_bool As Boolean = True
    ''' <summary>
    ''' These three Integers start at 0. Any later count of one or more is larger than the starting
    ''' value.
    ''' </summary>
    Public nbre_max_max_de_vertices As Integer = 0
    Public nbre_de_sommets_max As Integer = 0
    Public row_link_avec_max_sommets As Integer = 0
    Public est_premiere_coord As Boolean = True
    Public avec_pole_d_echange As Boolean = False
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so text can be appended to it directly
    ''' without a null check.
    ''' </summary>
    Public texte_complet_du_fichier_log_str As String = ""
    Public y_inverses As Integer = 2
    ''' <summary>
    ''' These distances are declared As Integer and so hold whole values only. A fractional value
    ''' such as 12.5 assigned here is rounded to an integer, or rejected at compile time under
    ''' Option Strict On, and is never kept as 12.5.
    ''' </summary>
    Public decalage_origine_x_en_m As Integer = 0
    Public decalage_origine_y_en_m As Integer = 0
    Public marge_des_graphes_en_metre As Integer = 10
    Public taille_texte_numero_noeud As Integer = 10
    ''' <summary>
    ''' Starts False. Unlike the counters above, it is a switch that stays as set until code changes
    ''' it.
    ''' </summary>
    Public creer_tous_les_fichiers_svg_bool As Boolean = False
    Public coeff_largeur_trait_flux As Integer = 10
    Public coeff_taille_noeud As Integer = 10
    ''' <summary>
    ''' All four folder paths start empty and get no value in this declaration block. Code that
    ''' builds a file path from them before they are set works with an empty folder part.
    ''' </summary>
    Public dossier_reseau_output_svg As String = ""
    Public dossier_reseau_output_arbos_svg As String = ""
    Public dossier_racine_output_result_qgis As String = ""
    Public dossier_racine_output_matrices_calees As String = ""
    ''' <summary>
    ''' The default 2 matches the header row of array_translation_string, where row 1 labels column
    ''' 1 EN and column 2 FR. With this value, array_translation_string(14, column_lang) gives
    ''' "matrices_calees_csv" rather than "adjusted_matrix_csv".
    ''' </summary>
    Public column_lang As Integer = 2

    ''' <summary>
    ''' A two-dimensional table indexed (row, column). Column 0 is an empty string in every row,
    ''' column 1 holds the English text and column 2 the French one; for example, row 3 gives
    ''' "network_links_wkt_csv" in both languages. Rows with all three entries empty act as spacers.
    ''' Rows such as "DATA SUB FOLDERS" or "RESULTS SUB FOLDERS" have an English text but an empty
    ''' French one, so they work as section headings. Some texts, including arbo_links, arbos and
    ''' ref, appear in two rows, so a row cannot be identified by its text alone. ReadOnly only
    ''' fixes the array reference: its elements can still be assigned.
    ''' </summary>
    Public Shared ReadOnly array_translation_string As String(,) = {{"", "", ""},
                                                            {"", "EN", "FR"},
                                                            {"", "DATA SUB FOLDERS", ""},
                                                            {"", "network_links_wkt_csv", "network_links_wkt_csv"},
                                                            {"", "network_nodes_wkt_csv", "network_nodes_wkt_csv"},
                                                            {"", "link_categories", "link_categories"},
                                                            {"", "scenarios", "scenarios"},
                                                            {"", "matrices_csv", "matrices_csv"},
                                                            {"", "others", "others"},
                                                            {"", "RESULTS FOLDER", ""},
                                                            {"", "out_results", "out_results"},
                                                            {"", "out_svg", "out_svg"},
                                                            {"", "", ""},
                                                            {"", "RESULTS SUB FOLDERS", ""},
                                                            {"", "adjusted_matrix_csv", "matrices_calees_csv"},
                                                            {"", "global_results", "resultats_globaux"},
                                                            {"", "links_flows", "debits_troncons"},
                                                            {"", "zones", "zones"},
                                                            {"", "network", "reseau"},
                                                            {"", "matrices_columns", "matrices_colonnes"},
                                                            {"", "", ""},
                                                            {"", "RESULTS FILES PIECE OF TEXT", ""},
                                                            {"", "arbo_general", "arbo_general"},
                                                            {"", "arbo_links", "arbo_troncons"},
                                                            {"", "arbo_zones", "arbo_zones"},
                                                            {"", "", ""},
                                                            {"", "arbo_links", "arbo_troncons"},
                                                            {"", "arbo_zones", "arbo_zones"},
                                                            {"", "delta", "delta"},
                                                            {"", "arbos", "arbos"},
                                                            {"", "", ""},
                                                            {"", "", ""},
                                                            {"", "capa", "capa"},
                                                            {"", "free_flow_speed", "v_a_vide"},
                                                            {"", "Saved_network", "Reseau_save"},
                                                            {"", "", ""},
                                                            {"", "run", "run"},
                                                            {"", "", ""},
                                                            {"", "", ""},
                                                            {"", "output", "output"},
                                                            {"", "arbos", "arbos"},
                                                            {"", "", ""},
                                                            {"", "GN", "GN"},
                                                            {"", "Scen", "Scen"},
                                                            {"", "Net", "Res"},
                                                            {"", "mat", "mat"},
                                                            {"", "zones", "zones"},
                                                            {"", "", ""},
                                                            {"", "columns", "colonnes"},
                                                            {"", "", ""},
                                                            {"", "car", "vp"},
                                                            {"", "truck", "pl"},
                                                            {"", "bus", "bus"},
                                                            {"", "pce", "uvp"},
                                                            {"", "all_veh", "TV"},
                                                            {"", "", ""},
                                                            {"", "class_car", "type_VL"},
                                                            {"", "class_truck", "type_PL"},
                                                            {"", "class_bus", "type_TC"},
                                                            {"", "class_ped", "type_MaP"},
                                                            {"", "", ""},
                                                            {"", "reseau_fil_de_fer", "reseau_fil_de_fer"},
                                                            {"", "categories_noeuds_grille", "categories_noeuds_grille"},
                                                            {"", "lane_count", "nombre_voies"},
                                                            {"", "capacites_vitesses_a_vide_kmh", "capacites_vitesses_a_vide_kmh"},
                                                            {"", "capacites_vitesse_en_charge_kmh", "capacites_vitesse_en_charge_kmh"},
                                                            {"", "results_columns_flow_pce_loads_time", "resultats_colonnes_debits_uvp_charges_tps"},
                                                            {"", "cong_loads", "charges_sat"},
                                                            {"", "nodes_loads", "charges_noeuds"},
                                                            {"", "isochrones_sens_depart", "isochrones_sens_depart"},
                                                            {"", "delta_isochrones_sens_depart", "delta_isochrones_sens_depart"},
                                                            {"", "charges_seules", "charges_seules"},
                                                            {"", "charges_arborescence", "charges_arborescence"},
                                                            {"", "delta_loads", "delta_charges"},
                                                            {"", "traffic_counts", "comptages"},
                                                            {"", "delta_charges_noeuds", "delta_charges_noeuds"},
                                                            {"", "", ""},
                                                            {"", "zones_OD_flux_emissions", "zones_OD_flux_emissions"},
                                                            {"", "zones_OD_zones_O", "zones_OD_zones_O"},
                                                            {"", "zones_OD_zones_D", "zones_OD_zones_D"},
                                                            {"", "zones_OD_ratio_O_sur_Tot", "zones_OD_ratio_O_sur_Tot"},
                                                            {"", "capacites_categories", "capacites_categories"},
                                                            {"", "general_results", "resultats_generaux"},
                                                            {"", "resultats_colonnes_noeuds", "resultats_colonnes_noeuds"},
                                                            {"", "", ""},
                                                            {"", "", ""},
                                                            {"", "", ""},
                                                            {"", "diff1_background", "delta1_fond"},
                                                            {"", "diff3_minus_vert", "delta3_minus_vert"},
                                                            {"", "diff4_plus_red", "delta4_plus_red"},
                                                            {"", "diff2_new_blue", "delta2_new_blue"},
                                                            {"", "", ""},
                                                            {"", "count", "comptages_base"},
                                                            {"", "count_minus", "comptages_minus"},
                                                            {"", "count_plus", "comptages_plus"},
                                                            {"", "", ""},
                                                            {"", "APH", "HPM"},
                                                            {"", "PPH", "HPS"},
                                                            {"", "AAWT", "JO"},
                                                            {"", "AADT", "JA"},
                                                            {"", "speed", "vitesse"},
                                                            {"", "", ""},
                                                            {"", "emitted", "emis"},
                                                            {"", "attracted", "attires"},
                                                            {"", "tot", "tot"},
                                                            {"", "ref", "ref"},
                                                            {"", "", ""},
                                                            {"", "", ""},
                                                            {"", "", ""},
                                                            {"", "1_veh_parent_types", "1_veh_parent_types"},
                                                            {"", "2_veh_sub_parent_types_and_link_autorization", "2_veh_sub_parent_types_and_link_autorization"},
                                                            {"", "3_veh_trips_types", "3_veh_trips_types"},
                                                            {"", "", ""},
                                                            {"", "ref", "ref"}}

    ''' <summary>
    ''' Each form gets its own ToolTip, created as a field initializer. Like the other initializers
    ''' in this class, it runs before the constructor body, so the tooltip already exists when
    ''' InitializeComponent runs.
    ''' </summary>
    Private helpTooltip As New System.Windows.Forms.ToolTip()

    ''' <summary>
    ''' By the time this body runs, every field above already holds its initial value.
    ''' InitializeComponent then creates and lays out the designer controls on top of that state.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The DebuggerNonUserCode attribute makes the debugger step over this method by default and
    ''' treat it as non-user code.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Components are released only when disposing is True, that is, on an explicit Dispose
        ' call and not during finalization, where other managed objects may already be gone. The
        ' Nothing check covers a form whose designer created no components container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs whether disposing is True or False. This ensures the Form's own
        ' window handle and child controls are always released.
        MyBase.Dispose(disposing)
    End Sub

End Class
