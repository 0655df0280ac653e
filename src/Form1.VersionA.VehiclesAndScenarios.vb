' Loads the traffic model's vehicle definitions and scenario settings from CSV files into shared
' fields of the form. Each loader builds a path under dossier_parent_identifie and checks that the
' file exists. It then has
' Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours fill
' contenu_du_fichier_txt_csv_en_tableau and reads cells at fixed rows and columns, usually
' counting usable rows first and sizing 1-based arrays to that count before filling them. Parent
' types and sub-parent types must be loaded before the trip-types loader, which sizes its
' authorization tables with nbr_of_parent_type_modes and nbr_of_sub_parent_modes and indexes
' type_sub_parent_link_autorization_veh with ids from its own file. Cursors and buffers such as
' ligne, colonne, cell_string and scenario_i are shared fields, so each loader overwrites the
' values left by the previous one.
Imports System
Imports System.IO
Imports System.Windows.Forms


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Input file names and the matrix file prefix, all filled by
    ''' Charge_les_parametres_des_scenarios_csv; file_name_noeuds_de_correspondance_csv keeps its
    ''' previous value when its cell is empty.
    ''' </summary>
    Public file_name_reseau_csv As String,
    file_name_zones_csv As String,
    file_name_noeuds_de_correspondance_csv As String,
    file_name_categories_troncons As String,
    prefixe_nom_fichier_matrice As String

    ''' <summary>
    ''' reseau_num, reseau_nom, matrice_numero_du_scenar and nom_horizon_mat_as_string are indexed 1
    ''' to nbre_de_scenarios in the order active scenarios appear in the parameters file, so index 0
    ''' is never filled.
    ''' </summary>
    Public column_folder_text() As String,
        creer_les_fichiers_arbo_0_1_2 As Integer,
        avec_recalage As Boolean,
        creer_tous_les_fichiers_svg_bool As Boolean,
        cell_string As String,
        scenario_i As Integer,
        nbre_de_scenarios As Integer,
        reseau_num() As Integer,
        reseau_nom() As String,
        nom_horizon_mat_as_string() As String,
        choix_periode_jour_as_byte As Byte,
        matrice_numero_du_scenar() As Integer,
        column_lang As Integer,
        ligne As Integer, colonne As Integer
    ''' <summary>
    ''' The two-dimensional authorization tables are indexed by trip-type entry first, then by
    ''' sub-parent id or parent row; num_matrice_a_caler is a trip-type entry number, or 0 when no
    ''' row asks for calibration.
    ''' </summary>
    Public nbr_of_matrices_trips_input_utilisees As Integer, trajet_bi_sub_mode_parent As Boolean,
        nbre_max_de_parent_types_modes As Integer,
        nbre_max_de_sub_parent_modes As Integer,
        nbr_of_parent_type_modes As Integer,
        nbr_of_sub_parent_modes As Integer,
           type_parent_mode_i As Integer, type_sub_parent_i As Integer, row_parent_type_veh As Integer, row_sub_parent_veh As Integer, num_veh_matrice_trips_i As Integer,
        row_sub_parent_et_autorisation_1 As Integer, row_sub_parent_et_autorisation_2 As Integer,
        periode_hpm_hps_jo_as_string As String,
    sub_parent_mode_utilise_dans_les_matrices() As Boolean,
    mode_parent_mode_utilise_dans_les_matrices() As Boolean,
    type_input_trips_mode() As Types_input_trips_modes,
    sub_mode_parent_autorise_dans_la_matrice(,) As Boolean,
    est_mode_parent_autorise_dans_matrice(,) As Boolean,
    nombre_de_destinations_de_la_matrice_csv() As Integer,
    type_parent_mode() As Types_parent_mode, type_sub_parent_link_autorization_veh() As Types_sub_parent_veh,
    num_matrice_a_caler As Integer
    ''' <summary>
    ''' Reads up to six parent vehicle types from table rows 2 to 7, keeps only rows with a name in
    ''' column column_lang, and packs them into type_parent_mode at consecutive indices starting at
    ''' 1.
    ''' </summary>
    Public Sub Charge_les_1_veh_parent_types_csv()


        ' The file name comes from entry 109 of column_folder_text; extension_csv is added only
        ' for the existence test and the log, because the reader is given the name without
        ' extension.
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\vehicles_csv\" + column_folder_text(109)

        ' A missing file triggers the critical warning before any read is attempted.
        If Not File.Exists(nom_du_fichier_csv_sans_l_extension + extension_csv) Then
            Call Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension + extension_csv)
        End If
        ' The table is requested with 8 rows and 6 columns, enough for the offset rows 2 to 7 read
        ' below.
        Call Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(2 * 3 + 2, 5 + 1, nom_du_fichier_csv_sans_l_extension)
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- VEHICLE PARENT TYPES -------------------------------------")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension + extension_csv)

        colonne = 1
        nbre_max_de_parent_types_modes = 2 * 3
        ReDim type_parent_mode(nbre_max_de_parent_types_modes)
        For type_parent_mode_i = 1 To nbre_max_de_parent_types_modes
            type_parent_mode(type_parent_mode_i).id = 0
            type_parent_mode(type_parent_mode_i).row = 0
            type_parent_mode(type_parent_mode_i).name_x = ""
        Next
        ' Each usable row adds one to the count used to size type_parent_mode.
        nbr_of_parent_type_modes = 0
        For type_parent_mode_i = 1 To nbre_max_de_parent_types_modes
            ' The count looks at column column_lang, the same column as the fill loop below, so
            ' the fill index stays within the array sized by this count.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + type_parent_mode_i, column_lang)) Then
                nbr_of_parent_type_modes += 1
            End If
        Next
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "nbr_of_vehicle_parent_types :      " & nbr_of_parent_type_modes)
        ' Sizing to the count leaves index 0 unused; when no row has a name, only index 0 exists
        ' and the fill loop writes nothing.
        ReDim type_parent_mode(nbr_of_parent_type_modes)

        ' Packing example: if only rows 2, 3 and 5 have names, they become entries 1, 2 and 3, and
        ' each entry's row field holds that packed number rather than the table row.
        row_parent_type_veh = 0
        For type_parent_mode_i = 1 To nbre_max_de_parent_types_modes
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + type_parent_mode_i, column_lang)) Then
                row_parent_type_veh += 1
                type_parent_mode(row_parent_type_veh).row = row_parent_type_veh
                type_parent_mode(row_parent_type_veh).name_x = contenu_du_fichier_txt_csv_en_tableau(1 + type_parent_mode_i, column_lang)
                ' The id comes from column 1 and is stored separately from the packed position, so
                ' it need not match row.
                type_parent_mode(row_parent_type_veh).id = Function_recupere_integer_strict_positif_cell_line_col(1 + type_parent_mode_i, colonne + 0)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads sub-parent vehicle types, each with its parent type row, two coefficients and flags
    ''' naming which of the four parent rows it belongs to.
    ''' </summary>
    Public Sub Charge_les_2_veh_sub_parent_types_link_autorization_csv()


        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\vehicles_csv\" + column_folder_text(110)

        If Not File.Exists(nom_du_fichier_csv_sans_l_extension + extension_csv) Then
            Call Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension + extension_csv)
        End If
        ' The table is requested with 16 rows and col_hpm columns; the loops below read rows 2 to
        ' 16 and columns 1 to 7.
        Call Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(4 * 3 + 4, col_hpm, nom_du_fichier_csv_sans_l_extension)
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- VEHICLE SUB PARENT TYPES -------------------------------------")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension + extension_csv)

        colonne = 1
        ' Fifteen candidate rows, read at table rows 2 to 16.
        nbre_max_de_sub_parent_modes = 4 * 3 + 3
        nbr_of_sub_parent_modes = 0
        ' A row counts only when both its id (column 1) and its name (column 2) are filled, the
        ' same test the fill loop uses.
        For ligne = 1 To nbre_max_de_sub_parent_modes
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 0)) AndAlso
                Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)) Then
                nbr_of_sub_parent_modes += 1
            End If
        Next
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "nbr_of_sub_parent_vehicle_types :      " & nbr_of_sub_parent_modes)

        ' The array is sized by the number of usable rows, while the fill loop indexes it by the
        ' id read from column 1.
        ReDim type_sub_parent_link_autorization_veh(nbr_of_sub_parent_modes)

        ' The reset gives entries that no row fills an id of 0, a parent row of 0 and all four
        ' parent flags False.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            type_sub_parent_link_autorization_veh(type_sub_parent_i).id_row = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).row = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string = ""
            type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_MaP = False
        Next

        For ligne = 1 To nbre_max_de_sub_parent_modes
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 0)) AndAlso
                Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)) Then

                ' The id in column 1 is used directly as the array index, so the file is expected
                ' to number its usable rows from 1 up to the counted total; with three usable
                ' rows, ids must lie between 1 and 3.
                row_sub_parent_veh = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 0)

                type_sub_parent_link_autorization_veh(row_sub_parent_veh).id_row = row_sub_parent_veh
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).name_as_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)

                ' Columns 6 and 7 are optional; an empty cell leaves the coefficient at 0, and
                ' CDbl parses text with the current culture's number format.
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 5)) Then
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).coeff_tv = CDbl(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 5))
                End If

                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 6)) Then
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).coeff_uvp = CDbl(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 6))
                End If


                ' Column 3 gives the parent type row; Charge_les_3_veh_types_trips_csv uses it as
                ' an index into tables sized by nbr_of_parent_type_modes, so it has to stay within
                ' that count.
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 2)

            End If
        Next

        ' Parent row 1 sets parent_VL, 2 parent_PL, 3 parent_TC and 4 parent_MaP; any other value,
        ' including 0 for an unfilled entry, leaves all four flags False.
        For row_sub_parent_veh = 1 To nbr_of_sub_parent_modes
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 1 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_VL = True
            End If
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 2 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_PL = True
            End If
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 3 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_TC = True
            End If
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 4 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_MaP = True
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads up to 16 trip types, each tied to one or two sub-parent types. It fills the matrix
    ''' authorization tables and the usage flags for parent and sub-parent types, and classifies
    ''' each trip type by its parents.
    ''' </summary>
    Public Sub Charge_les_3_veh_types_trips_csv()

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\vehicles_csv\" + column_folder_text(111)

        If Not File.Exists(nom_du_fichier_csv_sans_l_extension + extension_csv) Then
            Call Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension + extension_csv)
        End If
        ' Nine columns are requested (1 + 2*2 + 4); column 8 is the highest one read below.
        Call Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(demi_largeur_4, 1 + 2 * 2 + 4, nom_du_fichier_csv_sans_l_extension)
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- VEHICLE TYPES & TRIPS -------------------------------------")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension + extension_csv)

        colonne = 1
        nbr_of_matrices_trips_input_utilisees = 0
        ' The count looks only at the name in column 2, whereas the fill loop also needs the
        ' coefficient in column 3, so entries left over at the end keep la_matrice_existe False
        ' and their reset values.
        For ligne = 1 To 16
            cell_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)
            If Cell_pas_vide(cell_string) Then
                nbr_of_matrices_trips_input_utilisees += 1
            End If
        Next
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "nbr_of_matrices_trips_input :   " & nbr_of_matrices_trips_input_utilisees)
        ' These dimensions use the counts set by the two previous loaders, which is why those
        ' loaders must run first.
        ReDim type_input_trips_mode(nbr_of_matrices_trips_input_utilisees)
        ReDim nombre_de_destinations_de_la_matrice_csv(nbr_of_matrices_trips_input_utilisees),
        sub_mode_parent_autorise_dans_la_matrice(nbr_of_matrices_trips_input_utilisees, nbr_of_sub_parent_modes),
        est_mode_parent_autorise_dans_matrice(nbr_of_matrices_trips_input_utilisees, nbr_of_parent_type_modes)

        ReDim sub_parent_mode_utilise_dans_les_matrices(nbr_of_sub_parent_modes)
        ReDim mode_parent_mode_utilise_dans_les_matrices(nbr_of_parent_type_modes)

        ' Usage flags start False and are set only for types referenced by a valid trip row.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = False
        Next

        For type_parent_mode_i = 1 To nbr_of_parent_type_modes
            mode_parent_mode_utilise_dans_les_matrices(type_parent_mode_i) = False
        Next

        ' Every entry is reset so unfilled trailing entries and rejected rows keep neutral values.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees

            type_input_trips_mode(num_veh_matrice_trips_i).row = 0
            type_input_trips_mode(num_veh_matrice_trips_i).name_as_string = ""
            type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = False
            type_input_trips_mode(num_veh_matrice_trips_i).coeff_mult_matrix = 0
            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_VL = False
            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_PL = False
            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_TC = False
            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_map = False
            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = False
            type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1 = 0
            type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_2 = 0

            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, type_sub_parent_i) = False
            Next
            For type_parent_mode_i = 1 To nbr_of_parent_type_modes
                est_mode_parent_autorise_dans_matrice(num_veh_matrice_trips_i, type_parent_mode_i) = False
            Next

        Next

        ' Accepted rows are numbered consecutively from 1, independent of their table row.
        num_veh_matrice_trips_i = 0
        num_matrice_a_caler = 0
        For ligne = 1 To 16
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)) AndAlso
                Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 2)) Then

                ' Per-row state is cleared so a second sub-parent from the previous row cannot
                ' carry over.
                row_sub_parent_et_autorisation_1 = 0
                row_sub_parent_et_autorisation_2 = 0
                trajet_bi_sub_mode_parent = False

                num_veh_matrice_trips_i += 1

                type_input_trips_mode(num_veh_matrice_trips_i).la_matrice_existe = True
                type_input_trips_mode(num_veh_matrice_trips_i).row = num_veh_matrice_trips_i
                type_input_trips_mode(num_veh_matrice_trips_i).name_as_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)
                ' CInt rounds a fractional coefficient to an integer, and non-numeric text raises
                ' an InvalidCastException.
                type_input_trips_mode(num_veh_matrice_trips_i).coeff_mult_matrix = CInt(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 2))

                ' Column 4 holds the first sub-parent id and column 5 an optional second one.
                row_sub_parent_et_autorisation_1 = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 3)

                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 4)) Then
                    row_sub_parent_et_autorisation_2 = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 4)
                    ' A second id equal to the first is dropped, so a row giving 3 and 3 is
                    ' treated as a single sub-parent trip.
                    If row_sub_parent_et_autorisation_2 = row_sub_parent_et_autorisation_1 Then row_sub_parent_et_autorisation_2 = 0
                End If

                type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1 = row_sub_parent_et_autorisation_1
                If row_sub_parent_et_autorisation_2 > 0 Then
                    type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_2 = row_sub_parent_et_autorisation_2
                    trajet_bi_sub_mode_parent = True
                End If

                ' Or evaluates both sides; an absent second id is 0 and never fails the test. A
                ' rejected row keeps its name, coefficient and existence flag but receives no
                ' authorization, usage flag or classification.
                If row_sub_parent_et_autorisation_1 > nbr_of_sub_parent_modes Or row_sub_parent_et_autorisation_2 > nbr_of_sub_parent_modes Then
                    Call Proc_warning_non_critical_without_termination("There is a vehicle_trip_type without a valid vehicle_sub_parent_types_and_link_autorization")

                Else
                    sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, row_sub_parent_et_autorisation_1) = True
                    If trajet_bi_sub_mode_parent Then
                        sub_mode_parent_autorise_dans_la_matrice(num_veh_matrice_trips_i, row_sub_parent_et_autorisation_2) = True
                    End If

                    sub_parent_mode_utilise_dans_les_matrices(row_sub_parent_et_autorisation_1) = True
                    If trajet_bi_sub_mode_parent Then
                        sub_parent_mode_utilise_dans_les_matrices(row_sub_parent_et_autorisation_2) = True
                    End If


                    ' The parent row is taken from the sub-parent entry, so a trip is authorized
                    ' for the parent types of each of its sub-parents.
                    est_mode_parent_autorise_dans_matrice(num_veh_matrice_trips_i, type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent) = True
                    mode_parent_mode_utilise_dans_les_matrices(type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent) = True
                    If trajet_bi_sub_mode_parent Then
                        est_mode_parent_autorise_dans_matrice(num_veh_matrice_trips_i, type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent) = True
                        mode_parent_mode_utilise_dans_les_matrices(type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent) = True
                    End If

                    ' A single sub-parent trip gets exactly one "entirely" flag matching its
                    ' parent row 1 to 4, or none for any other value.
                    If trajet_bi_sub_mode_parent = False Then
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 1 Then
                            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_VL = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 2 Then
                            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_PL = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 3 Then
                            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_entierement_TC = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 4 Then
                            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_map = True
                        End If
                    Else
                        ' For a two sub-parent trip, only a pairing of parent rows 1 and 3, in
                        ' either order, sets est_type_trajet_combine_VL_TC; a pair with parent
                        ' rows 1 and 2, for example, leaves every classification flag False.
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 1 _
                        AndAlso type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_2).row_parent = 3 Then
                            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_1).row_parent = 3 _
                            AndAlso type_sub_parent_link_autorization_veh(type_input_trips_mode(num_veh_matrice_trips_i).id_row_sub_parent_2).row_parent = 1 Then
                            type_input_trips_mode(num_veh_matrice_trips_i).est_type_trajet_combine_VL_TC = True
                        End If
                    End If

                    ' Column 8 equal to 1 marks the matrix to calibrate; if accepted entries 2 and
                    ' 4 both carry it, the later one wins and num_matrice_a_caler ends as 4.
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 7)
                    If Cell_pas_vide(cell_string) Then
                        If CInt(cell_string) = 1 Then
                            num_matrice_a_caler = num_veh_matrice_trips_i
                        End If
                    End If

                End If 'row_sub_parent_et_autorisation_1 > nbr_of_sub_parent_modes Or row_sub_parent_et_autorisation_2 > nbr_of_sub_parent_modes


            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads global run options, input file names and the list of active scenarios from the fixed
    ''' scenarios_parameters file, all taken from column 2 onward at fixed rows.
    ''' </summary>
    Public Sub Charge_les_parametres_des_scenarios_csv()

        '---------------------------------
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\parameters_csv\scenarios_parameters"

        If Not File.Exists(nom_du_fichier_csv_sans_l_extension + extension_csv) Then
            Call Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension + extension_csv)
        End If

        ' The table is requested with 300 rows and 30 columns, which covers the fixed rows read
        ' below, up to row 124 and the offset rows after 126.
        Call Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(300, 30, nom_du_fichier_csv_sans_l_extension)
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded : " & nom_du_fichier_csv_sans_l_extension + extension_csv)

        ' Single settings sit in column 2; scenario rows also use columns 3 to 5 through colonne +
        ' 1 to colonne + 3.
        colonne = 2

        ' Row 23 turns recalibration on only when it holds exactly 1; an empty cell or any other
        ' number leaves it off.
        avec_recalage = False
        cell_string = contenu_du_fichier_txt_csv_en_tableau(23, colonne)
        If Cell_pas_vide(cell_string) Then
            If CInt(cell_string) = 1 Then
                avec_recalage = True
            End If
        End If

        creer_les_fichiers_arbo_0_1_2 = 0 '0 nope, 1 yes, 2 sub graph only
        cell_string = contenu_du_fichier_txt_csv_en_tableau(demi_largeur_5, colonne)
        If Cell_pas_vide(cell_string) Then
            ' The value is taken as given, with no check that it lies in 0 to 2.
            creer_les_fichiers_arbo_0_1_2 = CInt(cell_string)
        End If

        ' Row 27 enables creating every SVG file only when it holds exactly 1.
        creer_tous_les_fichiers_svg_bool = False
        cell_string = contenu_du_fichier_txt_csv_en_tableau(27, colonne)
        If Cell_pas_vide(cell_string) Then
            If CInt(cell_string) = 1 Then
                creer_tous_les_fichiers_svg_bool = True
            End If
        End If

        ' Row 30 picks the day period: 1 to 4 select column_folder_text entries 96 to 99. Any
        ' other byte value leaves periode_hpm_hps_jo_as_string unchanged, and a value outside 0 to
        ' 255 makes CByte raise an OverflowException.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(30, colonne)
        If Cell_pas_vide(cell_string) Then
            choix_periode_jour_as_byte = CByte(cell_string)
            If choix_periode_jour_as_byte = 1 Then
                periode_hpm_hps_jo_as_string = column_folder_text(96)
            End If
            If choix_periode_jour_as_byte = 2 Then
                periode_hpm_hps_jo_as_string = column_folder_text(97)
            End If
            If choix_periode_jour_as_byte = 3 Then
                periode_hpm_hps_jo_as_string = column_folder_text(98)
            End If
            If choix_periode_jour_as_byte = 4 Then
                periode_hpm_hps_jo_as_string = column_folder_text(99)
            End If
        Else
            ' An empty period cell only logs a message, so the period byte and string keep
            ' whatever values they had.
            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Le contenu de la cellule choix periode jour n est pas valide")
        End If

        ' The network, link category and zones file names are required and raise a critical
        ' warning when empty, while the park-and-ride name below only raises a non-critical one.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(demi_largeur_trait_legende_40, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_reseau_csv = cell_string
        Else
            Call Proc_warning_critical_and_termination("Line " & demi_largeur_trait_legende_40 & " in " & nom_du_fichier_csv_sans_l_extension + " - There is no network file name")
        End If

        cell_string = contenu_du_fichier_txt_csv_en_tableau(39, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_categories_troncons = cell_string
        Else
            Call Proc_warning_critical_and_termination("Line " & 39 & " in " & nom_du_fichier_csv_sans_l_extension + " - There is no link_category file name")
        End If

        ' The zones file name is read from the row whose number equals nombre_max_de_scenarios.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(nombre_max_de_scenarios, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_zones_csv = cell_string
        Else
            Call Proc_warning_critical_and_termination("Line " & nombre_max_de_scenarios & " in " & nom_du_fichier_csv_sans_l_extension + " - There is no zones file name")
        End If

        cell_string = contenu_du_fichier_txt_csv_en_tableau(demi_largeur_14, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_noeuds_de_correspondance_csv = cell_string
        Else
            Call Proc_warning_non_critical_without_termination("Line " & demi_largeur_14 & " in " & nom_du_fichier_csv_sans_l_extension + " - There is no park&ride file name")
        End If

        ' Scenario rows start at table row 47, one per possible scenario, and a scenario is active
        ' only when column 2 holds exactly 1.
        nbre_de_scenarios = 0
        For m = 1 To nombre_max_de_scenarios
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne)) Then
                If CInt(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne)) = 1 Then
                    nbre_de_scenarios += 1
                End If
            End If
        Next

        ' Arrays are sized to the active count, so index 0 is unused and nothing is filled when no
        ' scenario is active.
        ReDim reseau_num(nbre_de_scenarios), reseau_nom(nbre_de_scenarios), matrice_numero_du_scenar(nbre_de_scenarios), nom_horizon_mat_as_string(nbre_de_scenarios)

        ' The comparison scenario stays 0 when no active row has the flag in column 3.
        scenario_de_comparaison_pour_delta = 0
        scenario_i = 0
        ' This pass repeats the counting test, so scenario_i never exceeds nbre_de_scenarios.
        ' Example: with rows 47 and 49 active and row 48 inactive, row 49 becomes scenario 2.
        For m = 1 To nombre_max_de_scenarios
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne)) Then
                If CInt(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne)) = 1 Then
                    scenario_i += 1
                    ' Column 4 gives the network number and column 5 the matrix number; both are
                    ' converted with CInt without an emptiness check.
                    reseau_num(scenario_i) = CInt(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne + 2))
                    matrice_numero_du_scenar(scenario_i) = CInt(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne + 3))
                    If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne + 1)) Then
                        If CInt(contenu_du_fichier_txt_csv_en_tableau(46 + m, colonne + 1)) = 1 Then
                            ' The stored value is the scenario's position among active scenarios,
                            ' not its table row, and the last flagged active row wins.
                            scenario_de_comparaison_pour_delta = scenario_i
                        End If
                    End If
                End If
            End If
        Next

        ' Row 124 holds the matrix file prefix; it is read without an emptiness check.
        prefixe_nom_fichier_matrice = contenu_du_fichier_txt_csv_en_tableau(124, colonne)
        For scenario_i = 1 To nbre_de_scenarios
            ' Each horizon name is read at row 126 plus the scenario's matrix number, so matrix
            ' number 3 reads row 129.
            nom_horizon_mat_as_string(scenario_i) = contenu_du_fichier_txt_csv_en_tableau(126 + matrice_numero_du_scenar(scenario_i), colonne)
        Next

        For scenario_i = 1 To nbre_de_scenarios
            ' Each network name is read at row 94 plus the scenario's network number, so network
            ' number 2 reads row 96.
            reseau_nom(scenario_i) = contenu_du_fichier_txt_csv_en_tableau(94 + reseau_num(scenario_i), colonne)
        Next

    End Sub


End Class
