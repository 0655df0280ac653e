' Loads model parameters from the parameter table into form-level variables, then reads the zones
' GeoJSON into per-zone arrays. Each Charge_les_variables method sets ligne_0_du_tab and reads
' var_array_parameters_string at fixed row offsets from it, so its row arithmetic must match the
' table layout. Noms_des_fields_reseaux_dans_les_fichiers_qgis_geojson builds the network field
' names that the zone loader looks up in the file header, so it has to run first. The zone loader
' also needs nbre_max_de_noeuds_premiere_approximation, which the calculation loader sets. It
' fills the shared array_du_fichier_txt_data_input, compacts it, builds the zone tables and then
' empties it.
Option Explicit On

Imports System.IO
Imports System.Math
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits Form


    Public Sub Charge_les_variables_courbes_fait()
        ' Curve rows are read relative to this base: hour coefficients from row 329 + row_i_curve,
        ' day coefficients from row 338 + row_i_curve.
        ligne_0_du_tab = 323

        ' Defaults come first, so a curve row whose cell is empty keeps alpha 1 and beta 3.
        For row_i_curve = 1 To row_max_curve
            alpha_beta_hour(1, row_i_curve) = 1
            alpha_beta_hour(2, row_i_curve) = 3
            alpha_beta_day(1, row_i_curve) = 1
            alpha_beta_day(2, row_i_curve) = 3
        Next

        For row_i_curve = 1 To row_max_curve
            multiple_col = 3
            ' Column 3 holds the first coefficient and column 5 the second. For row_i_curve = 1
            ' this reads row 323 + 6 + 1 = 330.
            cell_string = var_array_parameters_string(ligne_0_du_tab + 6 + row_i_curve, multiple_col)
            If Cell_pas_vide(cell_string) Then
                ' CDbl uses the current culture's number format, and a non-numeric cell makes it
                ' throw.
                alpha_beta_hour(1, row_i_curve) = CDbl(cell_string)
            End If
            multiple_col = 5
            cell_string = var_array_parameters_string(ligne_0_du_tab + 6 + row_i_curve, multiple_col)
            If Cell_pas_vide(cell_string) Then
                alpha_beta_hour(2, row_i_curve) = CDbl(cell_string)
            End If
        Next

        For row_i_curve = 1 To row_max_curve
            multiple_col = 3
            ' Day coefficients sit 9 rows below the hour block. For row_i_curve = 1 this reads row
            ' 323 + 15 + 1 = 339.
            cell_string = var_array_parameters_string(ligne_0_du_tab + 15 + row_i_curve, multiple_col)
            If Cell_pas_vide(cell_string) Then
                alpha_beta_day(1, row_i_curve) = CDbl(cell_string)
            End If
            multiple_col = 5
            cell_string = var_array_parameters_string(ligne_0_du_tab + 15 + row_i_curve, multiple_col)
            If Cell_pas_vide(cell_string) Then
                alpha_beta_day(2, row_i_curve) = CDbl(cell_string)
            End If
        Next
    End Sub

    Public Sub Charge_les_variables_calculation_du_prog_csv_fait()
        ' Each row below is ligne_0_du_tab - 238 + k, which is 41 + k. For example, 279 - 238 +
        ' 241 reads row 282 and 279 - 238 + 258 reads row 299. All values come from column 2.
        ligne_0_du_tab = 279

        multiple_col = 2
        ' Function_recupere_integer_strict_positif_cell_line_col_du_param supplies the integer for
        ' this and every later integer setting.
        Nbre_d_iterations_max = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 241, multiple_col)
        ' The array gets indices 0 to Nbre_d_iterations_max, one per iteration cost.
        ReDim cout_total_de_l_iteration_double(Nbre_d_iterations_max)

        multiple_col = 2
        ' Part 4 has checked the cell; a point or a comma is read as the decimal separator.
        power_weight_of_i = Recupere_un_double_decimal_a_partir_d_une_cell_string(var_array_parameters_string(ligne_0_du_tab - 238 + 242, multiple_col))

        multiple_col = 2
        tps_en_s_de_parcours_min_d_un_troncon_a_vide = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 244, multiple_col)

        multiple_col = 2
        nbre_max_troncons = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 246, multiple_col)
        ' The node capacity is twice the link limit. The zone loader uses it as the row capacity
        ' of the zones file and logs it as the number of zones allowed.
        nbre_max_de_noeuds_premiere_approximation = 2 * nbre_max_troncons

        multiple_col = 2
        nbre_max_links_fields_et_vertices = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 247, multiple_col)
        ' Columns allowed for a links file: two per field or vertex, plus the extra table columns.
        ' For example, 100 fields with nbre_col_supp_du_tableau_links = 5 give 205 columns.
        nombre_de_colonnes_max_des_fichiers_reseaux_links_geojson = 2 * nbre_max_links_fields_et_vertices + nbre_col_supp_du_tableau_links

        multiple_col = 2
        cout_gen_trajet_max = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 250, multiple_col)

        multiple_col = 2
        coeff_tps_pour_cout_generalise_trajet = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 252, multiple_col)

        multiple_col = 2
        cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 255, multiple_col)

        multiple_col = 2
        ' CDbl reads the cell in the current culture's format: an empty or non-numeric cell makes it
        ' throw.
        tolerance_cout_gen_parcours_troncon = CDbl(var_array_parameters_string(ligne_0_du_tab - 238 + 256, multiple_col))

        multiple_col = 2
        cout_gener_troncon_max_par_defaut = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 257, multiple_col)

        multiple_col = 2
        taille_supp_de_fichier_matrice = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 238 + 258, multiple_col)
    End Sub

    Public Sub Charge_les_variables_miscellaneous_du_prog_csv_fait()
        ' Rows here are ligne_0_du_tab - 259 + k, which is 42 + k, so the four reads use rows 318,
        ' 319, 309 and 310 of column 2.
        ligne_0_du_tab = 301

        multiple_col = 2
        seuil_affichage_des_variations_en_pc = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 259 + 276, multiple_col)

        multiple_col = 2
        seuil_affichage_des_variations_en_debit_min = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 259 + 277, multiple_col)

        multiple_col = 2
        noeud_isochrone = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 259 + 267, multiple_col)

        multiple_col = 2
        seuil_min_tracage_ligne_desir = Function_recupere_integer_strict_positif_cell_line_col_du_param(ligne_0_du_tab - 259 + 268, multiple_col)
    End Sub

    Public Sub Noms_des_fields_reseaux_dans_les_fichiers_qgis_geojson()
        ' The array is indexed by network number from 1 to nombre_max_de_reseaux_const, and each
        ' entry starts empty.
        ReDim nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(nombre_max_de_reseaux_const)
        For pipo4 = 1 To nombre_max_de_reseaux_const
            nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(pipo4) = ""
        Next

        ' Only networks used by some scenario get a name, as two-digit "Net_" text, so network 3
        ' becomes "Net_03". Scenarios that share a network write the same name.
        For scenario_i = 1 To nbre_de_scenarios
            nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) = "Net_" & reseau_num(scenario_i).ToString("D2")
        Next
    End Sub

    Public Sub Charge_le_fichier_zones_noeuds_geojson()
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- ZONES -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, adresse_complete_zones_geojson)

        ' The file is loaded into array_du_fichier_txt_data_input with at most
        ' nbre_max_de_noeuds_premiere_approximation rows. The CRS line read from it is then
        ' compared with the lines stored by the other GeoJSON loaders.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_geojson_en_cours_avec_decimal_delimiter_dot(nbre_max_de_noeuds_premiere_approximation, nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson, adresse_complete_zones_geojson)

        ligne_4_zones_geojson_crs = ""
        ligne_4_zones_geojson_crs = ligne_crs_du_file_geojson

        ' A CRS that is empty on either side is not compared. A mismatch only warns, and loading
        ' goes on.
        If ligne_4_zones_geojson_crs <> "" And ligne_4_links_geojson_crs <> "" AndAlso ligne_4_zones_geojson_crs <> ligne_4_links_geojson_crs Then
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If
        If ligne_4_zones_geojson_crs <> "" And ligne_4_zones_geojson_crs <> "" AndAlso ligne_4_zones_geojson_crs <> ligne_4_zones_geojson_crs Then
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If
        If ligne_4_zones_geojson_crs <> "" And ligne_4_correspondance_geojson_crs <> "" AndAlso ligne_4_zones_geojson_crs <> ligne_4_correspondance_geojson_crs Then
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If
        If ligne_4_zones_geojson_crs <> "" And ligne_4_matrix_geojson_crs <> "" AndAlso ligne_4_zones_geojson_crs <> ligne_4_matrix_geojson_crs Then
            Proc_warning_non_critical_without_termination("The ESPG CRS for matrix, links, zones and P+R, in the geojson files, must be the same")
        End If

        num_col_zones_geojson_id_zone_QGis = 0
        ReDim num_col_des_reseaux_ds_le_fichier_zones_geojson(nombre_max_de_reseaux_const)
        For pipo4 = 1 To nombre_max_de_reseaux_const
            num_col_des_reseaux_ds_le_fichier_zones_geojson(pipo4) = 0
        Next

        ' Field names are matched in row 1 only, before the coordinate column. The value column is
        ' taken as the one just right of the matching name, so every row is expected to hold
        ' name/value pairs at the same positions as row 1.
        For colonne = 1 To colonne_coordinates - 1
            If "Id" = array_du_fichier_txt_data_input(1, colonne) Then
                num_col_zones_geojson_id_zone_QGis = colonne + 1
            End If
            For scenario_i = 1 To nbre_de_scenarios
                If nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) = array_du_fichier_txt_data_input(1, colonne) Then
                    num_col_des_reseaux_ds_le_fichier_zones_geojson(reseau_num(scenario_i)) = colonne + 1
                End If
            Next
        Next

        ' A zones file without "Id" stops the run. A missing network field only warns, and its
        ' column stays 0, so that scenario's zone openings are skipped below.
        If num_col_zones_geojson_id_zone_QGis = 0 Then
            Proc_warning_critical_and_termination("File ""Zones"" without ""Id"" field")
        End If

        For scenario_i = 1 To nbre_de_scenarios
            If num_col_des_reseaux_ds_le_fichier_zones_geojson(reseau_num(scenario_i)) = 0 Then
                Proc_warning_non_critical_without_termination("File ""Zones"" without """ & nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) & """ field")
            End If
        Next

        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson
            ' This flag is shared with other loaders. It limits the missing-Id warning to its
            ' first occurrence while it is True.
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_zones_geojson_id_zone_QGis) = "" AndAlso premier_link_sans_vertice_bool Then
                Proc_warning_non_critical_without_termination("There are zones without Id - This zone will be ignored - Correct them in QGIS before")
                premier_link_sans_vertice_bool = False
            End If
            ' A row with no first coordinate gets its Id blanked, so all later steps treat it like
            ' a row without an Id.
            If array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 1) = "" Then
                Proc_warning_non_critical_without_termination("There are ""ghost"" zones without coordinates - These zones will be ignored (probably features/elements that have been deleted in QGIS but whose line still exists) - Delete these lines in the geojson file")
                array_du_fichier_txt_data_input(ligne_en_cours, num_col_zones_geojson_id_zone_QGis) = ""
            End If
        Next

        intervertion_realisee = False
        ' Rows with an Id are shifted up over the blank rows in their original order. For Ids "",
        ' "5", "", "7": row 2 moves to row 1, then row 4 moves to row 2, giving "5", "7", "", "".
        ' Zones then occupy rows 1 to row_max_zone.
        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson - 1
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_zones_geojson_id_zone_QGis) = "" Then
                intervertion_realisee = False
                i = 0
                Do
                    i = i + 1
                    If array_du_fichier_txt_data_input(ligne_en_cours + i, num_col_zones_geojson_id_zone_QGis) <> "" Then
                        For colonne = 1 To nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
                            array_du_fichier_txt_data_input(ligne_en_cours, colonne) = array_du_fichier_txt_data_input(ligne_en_cours + i, colonne)
                            array_du_fichier_txt_data_input(ligne_en_cours + i, colonne) = ""
                        Next
                        intervertion_realisee = True
                    End If
                Loop Until intervertion_realisee Or ligne_en_cours + i = nombre_de_lignes_data_du_fichier_geojson
            End If
        Next

        row_max_zone = 0
        id_max_des_links_du_fichier_reseau_ss_connecteurs_csv = 0
        ' Because of the compaction, the counted rows are exactly the leading rows 1 to
        ' row_max_zone.
        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_zones_geojson_id_zone_QGis) <> "" Then
                row_max_zone = row_max_zone + 1
            End If
        Next

        ReDim zone(row_max_zone)
        ReDim zone_existe_row(row_max_zone)
        ReDim noeud_id_de_la_zone_row_zone(row_max_zone)
        ' These OD arrays have zones x zones entries per scenario, so memory grows with the square
        ' of the zone count.
        ReDim existence_chemin_od(nbre_de_scenarios, row_max_zone, row_max_zone)
        ReDim longueur_min_chemin_od_a_vide(nbre_de_scenarios, row_max_zone, row_max_zone)
        ReDim zone_ouverte_au_sub_parent(nbre_de_scenarios, row_max_zone, row_max_of_sub_parent_modes)
        ReDim zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(nbre_de_scenarios, row_max_zone)

        For row_i_zone = 1 To row_max_zone
            zone_existe_row(row_i_zone) = False
            noeud_id_de_la_zone_row_zone(row_i_zone) = 0
            zone(row_i_zone).x_qgis = 0
            zone(row_i_zone).y_qgis = 0
            zone(row_i_zone).id_zone = 0
        Next

        For scenario_i = 1 To nbre_de_scenarios
            For row_i_zone = 1 To row_max_zone
                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = False
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) = False
                Next
            Next
        Next

        id_max_zone = 0
        row_i_zone = 0
        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_zones_geojson_id_zone_QGis) <> "" Then
                row_i_zone = row_i_zone + 1
                ' CInt throws on an Id that is not an integer. Zone Ids must also be non-negative,
                ' because they later index row_zone_du_id_zone.
                zone(row_i_zone).id_zone = CInt(array_du_fichier_txt_data_input(ligne_en_cours, num_col_zones_geojson_id_zone_QGis))
                noeud_id_de_la_zone_row_zone(row_i_zone) = zone(row_i_zone).id_zone
                If zone(row_i_zone).id_zone > id_max_zone Then
                    id_max_zone = zone(row_i_zone).id_zone
                End If
                zone_existe_row(row_i_zone) = True

                coordonnees_du_point_en_cours_as_string = array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 1)
                If Cell_pas_vide(coordonnees_du_point_en_cours_as_string) Then
                    ' Coordinates come from the two columns after colonne_coordinates, x first and
                    ' then y.
                    zone(row_i_zone).x_qgis = Tronque_au_metre_une_coordonnee_string(coordonnees_du_point_en_cours_as_string)
                Else
                    Proc_warning_non_critical_without_termination("Zone without coordinates " & coordonnees_du_point_en_cours_as_string.Length & " - line " & ligne_en_cours)
                End If

                coordonnees_du_point_en_cours_as_string = array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 2)
                If Cell_pas_vide(coordonnees_du_point_en_cours_as_string) Then
                    zone(row_i_zone).y_qgis = Tronque_au_metre_une_coordonnee_string(coordonnees_du_point_en_cours_as_string)
                Else
                    Proc_warning_non_critical_without_termination("Zone sans coordonnees WKT" & coordonnees_du_point_en_cours_as_string.Length & " - line " & ligne_en_cours)
                End If

                For scenario_i = 1 To nbre_de_scenarios
                    If num_col_des_reseaux_ds_le_fichier_zones_geojson(reseau_num(scenario_i)) > 0 Then
                        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                            zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) = False
                        Next
                        cell_string = array_du_fichier_txt_data_input(ligne_en_cours, num_col_des_reseaux_ds_le_fichier_zones_geojson(reseau_num(scenario_i)))
                        If Cell_pas_vide(cell_string) Then
                            mystring = cell_string
                            ' Each character of the network cell is read as one mode number. With
                            ' "13" and four sub-parent modes, modes 1 and 3 are opened, and digits
                            ' 0 or above row_max_of_sub_parent_modes open nothing. A character
                            ' that CInt cannot convert makes it throw.
                            For oulipoupo = 0 To mystring.Length - 1
                                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                                    If CInt(mystring(oulipoupo).ToString()) = type_sub_parent_i Then
                                        zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) = True
                                    End If
                                Next
                            Next
                        End If
                        ' The zone is open to VL/PL traffic in this scenario if any of its open
                        ' modes allows either a parent_VL or a parent_PL vehicle.
                        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                            If zone_ouverte_au_sub_parent(scenario_i, row_i_zone, type_sub_parent_i) Then
                                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                                    zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = True
                                End If
                                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                                    zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = True
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next

        ' This reverse lookup runs from zone Id to row. Ids with no zone map to 0, and when an Id
        ' appears twice, the later row wins.
        ReDim row_zone_du_id_zone(id_max_zone)
        For id = 1 To id_max_zone
            row_zone_du_id_zone(id) = 0
        Next
        For row_i_zone = 1 To row_max_zone
            row_zone_du_id_zone(zone(row_i_zone).id_zone) = row_i_zone
        Next

        ' Two connector links per zone, so 50 zones give 100.
        nombre_de_troncons_connecteurs = 2 * row_max_zone

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of zones : " & row_max_zone)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - id_max_zone : " & id_max_zone)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (Number of zones autorized : " & nbre_max_de_noeuds_premiere_approximation & ")")

        ' The loaded table is shrunk to one cell once the zones have been copied out, which frees
        ' it for the next file.
        ReDim array_du_fichier_txt_data_input(0, 0)
    End Sub

End Class
