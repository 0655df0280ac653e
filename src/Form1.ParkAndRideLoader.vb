' Reads the Park and Ride node geojson into the shared input table and turns its rows into the
' pole_d_echange records, plus a per-scenario usage matrix. The file's CRS line is compared with
' the CRS lines already held in the links, zones and matrix fields, so a mismatch is reported only
' once those fields have been filled. Header row 1 locates the "Id" column and one column per
' scenario network. Rows without an id or coordinates are blanked and pushed to the end before
' sizing and filling the arrays. The input table is then released.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declaration des variables"


    'Cellules importantes


    'Booléens

    'String

    'Entiers

    'Entiers (suite)

    'Variables

#End Region


#Region "Declaration des types"



#End Region

    Sub Charge_le_fichier_noeuds_de_correspondance_geojson()
        'Charge le fichier geojson des noeuds de correspondance (P+R), vérifie sa cohérence et remplit pole_d_echange
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- PARK & RIDE --------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, adresse_complete_poles_d_echange_geojson)

        ' After this call the steps below read array_du_fichier_txt_data_input,
        ' nombre_de_lignes_data_du_fichier_geojson, colonne_coordinates and
        ' ligne_crs_du_file_geojson.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_geojson_en_cours_avec_decimal_delimiter_dot( _
                       nbre_max_de_noeuds_premiere_approximation, _
                       nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson, _
                       adresse_complete_poles_d_echange_geojson _
)


        ligne_4_correspondance_geojson_crs = ""


        ' An empty CRS line counts as unknown and makes every comparison below skip.
        ligne_4_correspondance_geojson_crs = ligne_crs_du_file_geojson


        ' Each check runs only when both CRS lines are non-empty, and a mismatch gives a warning
        ' while loading continues.
        If ligne_4_correspondance_geojson_crs <> "" And ligne_4_links_geojson_crs <> "" Then
            If ligne_4_correspondance_geojson_crs <> ligne_4_links_geojson_crs Then _
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If


        If ligne_4_correspondance_geojson_crs <> "" And ligne_4_zones_geojson_crs <> "" Then
            If ligne_4_correspondance_geojson_crs <> ligne_4_zones_geojson_crs Then _
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If


        If ligne_4_correspondance_geojson_crs <> "" And ligne_4_correspondance_geojson_crs <> "" Then
            If ligne_4_correspondance_geojson_crs <> ligne_4_correspondance_geojson_crs Then _
            Proc_warning_non_critical_without_termination("The ESPG CRS for links, zones and P+R, in the geojson files, must be the same")
        End If


        If ligne_4_correspondance_geojson_crs <> "" And ligne_4_matrix_geojson_crs <> "" Then
            If ligne_4_correspondance_geojson_crs <> ligne_4_matrix_geojson_crs Then _
            Proc_warning_non_critical_without_termination("The ESPG CRS for matrix, links, zones and P+R, in the geojson files, must be the same")
        End If

        num_col_geojson_num_correspondance_QGis = 0

        ' Indexed by network number through reseau_num(scenario). Index 0 is unused, and a value
        ' of 0 means the network's field was not found.
        ReDim num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson(nombre_max_de_reseaux_const)
        For pipo4 = 1 To nombre_max_de_reseaux_const
            num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson(pipo4) = 0
        Next pipo4


        ' Only header columns before the coordinates column are searched. A field whose name sits
        ' in header column c is read from data column c + 1, so "Id" found in column 3 gives
        ' num_col 4.
        For colonne = 1 To colonne_coordinates - 1

            If array_du_fichier_txt_data_input(1, colonne) = "Id" Then
                num_col_geojson_num_correspondance_QGis = colonne + 1
            End If


            For scenario_i = 1 To nbre_de_scenarios

                ' If two scenarios share the same network, both resolve to the same column entry.
                If nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) = array_du_fichier_txt_data_input(1, colonne) Then
                    num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson(reseau_num(scenario_i)) = colonne + 1

                End If
            Next scenario_i
        Next colonne

        'Vérifie que le field "Id" existe - sinon arrêt
        If num_col_geojson_num_correspondance_QGis = 0 Then
            ' Without the id column no row can be recognised, so loading stops here.
            Proc_warning_critical_and_termination("File ""PR nodes"" without ""Id"" field")
        End If


        For scenario_i = 1 To nbre_de_scenarios
            If num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson(reseau_num(scenario_i)) = 0 Then
                Proc_warning_non_critical_without_termination("File ""parkings PR"" without """ & nom_field_des_reseaux_ds_les_fichiers_qgis_geojson(reseau_num(scenario_i)) & """ field")
            End If
        Next scenario_i




        ' From here on, an empty id cell is what marks a row as absent in every later loop.
        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson 'Signale les lignes sans id et efface l'id des lignes sans coordonnées
            ' The flag is set to False after the first warning, so at most one warning is issued
            ' however many rows lack an id.
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_geojson_num_correspondance_QGis) = "" And premier_link_sans_vertice_bool Then
                Proc_warning_non_critical_without_termination("There are zones without Id - This zone will be ignored - Correct them in QGIS before")
                premier_link_sans_vertice_bool = False
            End If

            ' The id is cleared so that a row without an x coordinate is treated like a row
            ' without an id and is dropped by the compaction and counting steps.
            If array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 1) = "" Then
                Proc_warning_non_critical_without_termination("There are ""ghost"" PR without coordinates - These PR will be ignored (probably features/elements that have been deleted in QGIS but whose line still exists) - Delete these lines in the geojson file")
                array_du_fichier_txt_data_input(ligne_en_cours, num_col_geojson_num_correspondance_QGis) = ""

            End If
        Next ligne_en_cours


        'Remonte les lignes non vides pour avoir toutes les correspondances à la suite
        intervertion_realisee = False

        ' For each empty row, scans forward to the first non-empty row, copies it up and blanks
        ' the source. Scanning stops at the last row, so order is kept. Example with ids "", "",
        ' "5": row 3 moves to row 1, then row 2 finds nothing and stays empty.
        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson - 1

            'Si la ligne en cours est vide
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_geojson_num_correspondance_QGis) = "" Then

                intervertion_realisee = False
                i = 0

                ' The row at ligne_en_cours + i is tested before the end condition, so the last
                ' row can still be moved.
                Do
                    i = i + 1

                    If array_du_fichier_txt_data_input(ligne_en_cours + i, num_col_geojson_num_correspondance_QGis) <> "" Then
                        For colonne = 1 To nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
                            array_du_fichier_txt_data_input(ligne_en_cours, colonne) = array_du_fichier_txt_data_input(ligne_en_cours + i, colonne)
                            array_du_fichier_txt_data_input(ligne_en_cours + i, colonne) = ""
                        Next colonne
                        intervertion_realisee = True
                    End If

                Loop While (Not intervertion_realisee) And ligne_en_cours + i <> nombre_de_lignes_data_du_fichier_geojson

            End If


        Next ligne_en_cours


        ' Counts the surviving rows. After compaction these are rows 1 to
        ' row_max_pole_correspondance.
        row_max_pole_correspondance = 0
        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_geojson_num_correspondance_QGis) <> "" Then
                row_max_pole_correspondance += 1
            End If
        Next ligne_en_cours
        ' Both arrays are used from index 1 and index 0 is left unused. The second dimension of
        ' the matrix is the scenario number.
        ReDim pole_d_echange(row_max_pole_correspondance)
        ReDim point_de_correspondance_a_utiliser_dans_scenario(row_max_pole_correspondance, nbre_de_scenarios)


        ' Defaults cover rows whose coordinates or scenario cells are empty below. Such a row
        ' keeps x or y at 0 and its flags at False.
        For row_i_pole_correspondance = 1 To row_max_pole_correspondance

            pole_d_echange(row_i_pole_correspondance).id_pole_d_echange = 0
            pole_d_echange(row_i_pole_correspondance).x_qgis = 0
            pole_d_echange(row_i_pole_correspondance).y_qgis = 0

            For scenario_i = 1 To nbre_de_scenarios
                point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i) = False
            Next scenario_i
        Next row_i_pole_correspondance


        ' id_max tracks the largest id, not the count. Ids 3, 10 and 7 give 3 records and an
        ' id_max of 10.
        id_max_pole_d_echange = 0
        row_i_pole_correspondance = 0

        For ligne_en_cours = 1 To nombre_de_lignes_data_du_fichier_geojson
            'On vérifie d'abord que la correspondance existe
            If array_du_fichier_txt_data_input(ligne_en_cours, num_col_geojson_num_correspondance_QGis) <> "" Then

                row_i_pole_correspondance += 1
                'On récupère l'id de la correspondance
                pole_d_echange(row_i_pole_correspondance).id_pole_d_echange = CInt(array_du_fichier_txt_data_input(ligne_en_cours, num_col_geojson_num_correspondance_QGis))
                If pole_d_echange(row_i_pole_correspondance).id_pole_d_echange > id_max_pole_d_echange Then _
                    id_max_pole_d_echange = pole_d_echange(row_i_pole_correspondance).id_pole_d_echange

                ' x is read from the column right after colonne_coordinates and y from the one
                ' after that.
                coordonnees_du_point_en_cours_as_string = array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 1)
                If Cell_pas_vide(coordonnees_du_point_en_cours_as_string) Then
                    pole_d_echange(row_i_pole_correspondance).x_qgis = Tronque_au_metre_une_coordonnee_string(coordonnees_du_point_en_cours_as_string)
                Else
                    ' Reached only when the x cell is empty; x then keeps its default of 0.
                    Proc_warning_non_critical_without_termination("Correspondance without coordinates " & coordonnees_du_point_en_cours_as_string.Length & " - line " & ligne_en_cours)
                End If
                coordonnees_du_point_en_cours_as_string = array_du_fichier_txt_data_input(ligne_en_cours, colonne_coordinates + 2)
                If Cell_pas_vide(coordonnees_du_point_en_cours_as_string) Then
                    pole_d_echange(row_i_pole_correspondance).y_qgis = Tronque_au_metre_une_coordonnee_string(coordonnees_du_point_en_cours_as_string)
                Else
                    Proc_warning_non_critical_without_termination("Correspondance sans coordonnees WKT" & coordonnees_du_point_en_cours_as_string.Length & " - line " & ligne_en_cours)
                End If

                ' A P+R is flagged for a scenario only when its cell holds exactly 1. A 2 leaves
                ' it False without a warning, while 0, negative or non-integer text gives a
                ' warning. An empty cell is skipped silently.
                For scenario_i = 1 To nbre_de_scenarios
                    If num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson(reseau_num(scenario_i)) > 0 Then
                        cell_string = array_du_fichier_txt_data_input(ligne_en_cours, num_col_des_reseaux_ds_le_fichier_noeuds_correspondance_geojson(reseau_num(scenario_i)))
                        If Cell_pas_vide(cell_string) Then


                            If Cell_est_integer_strictement_positif(cell_string) Then

                                If CInt(cell_string) = 1 Then
                                    point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i) = True
                                End If
                            Else

                                Proc_warning_non_critical_without_termination("P+R with invalid data : " & cell_string & " - line " & ligne_en_cours)
                            End If

                        End If


                    End If
                Next scenario_i
            End If
        Next ligne_en_cours

        ' Reports the kept count, which can differ from the largest id when ids have gaps.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of P&R : " & row_max_pole_correspondance)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - id_max_Park_&_Ride : " & id_max_pole_d_echange)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

        'Libère le tableau du fichier d'entrée
        ReDim array_du_fichier_txt_data_input(0, 0)
    End Sub

End Class
