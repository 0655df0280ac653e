' Writes model results and network data to files for a GIS viewer, keeps the run's log text, and
' shows folder, file and warning dialogs. The three GeoJSON writers follow one pattern: delete any
' old file, write the header from Lignes_en_tete_geojson, build each feature in the form-level
' field ligne_as_string, and write it only when the next feature arrives, adding a comma. The last
' feature is therefore written without a comma, just before the closing ] and } lines. The result
' writers read form-level arrays and counters (zone, link_1_fixe, debits_tv_link, scenario_i,
' row_max_zone and others), which must already be filled by the run.
' Affichage_verbose_log_fenetre_log_retour_ligne builds texte_complet_du_fichier_log_str, and
' Save_file_log_du_run writes that text to disk, so messages must be logged before the save to
' appear in the file.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Methods"

    ''' <summary>
    ''' Each origin-destination pair with a positive value in matrix row_veh_matrice_trips_i becomes
    ''' one straight two-point line from the origin zone to the destination zone, with zone_O,
    ''' zone_D and flow properties. Pairs with zero or negative values produce nothing. Both loops
    ''' run over every zone row from 1 to row_max_zone without checking zone_existe_row. The loop
    ''' counters are form-level fields, so they stay changed after the method returns.
    ''' </summary>
    Public Sub Fichier_qgis_geojson_par_scenario_matrices_colonne(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)

        If IO.File.Exists(chemin_local & nom_fic_local & ext) Then
            IO.File.Delete(chemin_local & nom_fic_local & ext)
        End If
        ' The writer is closed only at the end, so if any step throws before Close, the file is
        ' left partly written.
        Dim fichier_writer As New IO.StreamWriter(chemin_local & nom_fic_local & ext)

        ' est_premiere_ligne records whether a feature has been built yet. It decides where commas
        ' go between features and whether a final feature is written after the loops.
        est_premiere_ligne = True
        fichier_writer.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                If matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                    ' Each feature is written one step late: when a new positive pair is found,
                    ' the previous feature still held in ligne_as_string is written with a
                    ' trailing comma. With three features A, B and C, the file gets "A," then
                    ' "B,", and C is written without a comma after the loops.
                    If est_premiere_ligne = False Then
                        ligne_as_string = ligne_as_string & ","
                        fichier_writer.WriteLine(ligne_as_string)
                    Else
                        est_premiere_ligne = False
                    End If

                    ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                    ligne_as_string = ligne_as_string & """zone_O"": "
                    ligne_as_string = ligne_as_string & zone(row_zone_depart).id_zone

                    ligne_as_string = ligne_as_string & ", ""zone_D"": "
                    ligne_as_string = ligne_as_string & zone(row_zone_arrivee).id_zone

                    ligne_as_string = ligne_as_string & ", ""flow"": "
                    ' CStr formats with the current culture, so a value shown as 12,5 under a
                    ' comma-decimal culture becomes 12.5, a valid JSON number. The coordinate
                    ' values appended below do not go through this replacement.
                    ligne_as_string = ligne_as_string & CStr(matrices_type_veh_input(row_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)).Replace(",", ".")

                    ' The MultiLineString holds one line of two positions, origin then
                    ' destination: [ [ [xO, yO], [xD, yD] ] ].
                    ligne_as_string = ligne_as_string & " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ [ [ "
                    ligne_as_string = ligne_as_string & zone(row_zone_depart).x_qgis

                    ligne_as_string = ligne_as_string & ", "
                    ligne_as_string = ligne_as_string & zone(row_zone_depart).y_qgis

                    ligne_as_string = ligne_as_string & " ], [ "
                    ligne_as_string = ligne_as_string & zone(row_zone_arrivee).x_qgis

                    ligne_as_string = ligne_as_string & ", "
                    ligne_as_string = ligne_as_string & zone(row_zone_arrivee).y_qgis

                    ligne_as_string = ligne_as_string & " ] ] ] } }"
                End If

            Next row_zone_arrivee
        Next row_zone_depart
        ' Writes the last feature without a comma. The check stops an empty matrix from writing a
        ' ligne_as_string left over from an earlier call. The ] and } lines then close what the
        ' header from Lignes_en_tete_geojson opened.
        If est_premiere_ligne = False Then fichier_writer.WriteLine(ligne_as_string)
        ligne_as_string = "]"
        fichier_writer.WriteLine(ligne_as_string)
        ligne_as_string = "}"
        fichier_writer.WriteLine(ligne_as_string)

        fichier_writer.Close()


    End Sub 'Fichier_qgis_geojson_par_scenario_matrices_colonne

    ''' <summary>
    ''' Writes one CSV row per existing zone for the current scenario_i. Each row holds a WKT point,
    ''' then emission, attraction and total flows. Emission comes from the zone's outgoing link
    ''' (row_troncon_partant) and attraction from its incoming link (row_troncon_arrivant). The
    ''' header has VL, PL and TC columns, which the rows fill with empty cells, then three columns
    ''' per sub-parent mode. Header and rows therefore both have 2 + 15 + 3 ×
    ''' row_max_of_sub_parent_modes fields.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)

        If IO.File.Exists(chemin_local & nom_fic_local & ext) Then
            IO.File.Delete(chemin_local & nom_fic_local & ext)
        End If
        Dim fichier_writer As New IO.StreamWriter(chemin_local & nom_fic_local & ext)

        ' car_separateur_colonne_csv_output_files separates every field in both the header and the
        ' rows.
        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files
        ligne_as_string = ligne_as_string & "Id"

        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Emis_TV" & car_separateur_colonne_csv_output_files & "Attir_TV" & car_separateur_colonne_csv_output_files & "Tot_TV"
        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Emis_uvp" & car_separateur_colonne_csv_output_files & "Attir_uvp" & car_separateur_colonne_csv_output_files & "Tot_uvp"
        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Emis_VL" & car_separateur_colonne_csv_output_files & "Attir_VL" & car_separateur_colonne_csv_output_files & "Tot_VL"
        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Emis_PL" & car_separateur_colonne_csv_output_files & "Attir_PL" & car_separateur_colonne_csv_output_files & "Tot_PL"
        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Emis_TC" & car_separateur_colonne_csv_output_files & "Attir_TC" & car_separateur_colonne_csv_output_files & "Tot_TC"

        For submode_base_bis = 1 To row_max_of_sub_parent_modes
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Emis_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Atti_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "Tot_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
        Next

        fichier_writer.WriteLine(ligne_as_string)

        For row_i_zone = 1 To row_max_zone

            ' Zones for which zone_existe_row is false get no row at all, so the file can have
            ' fewer rows than row_max_zone.
            If zone_existe_row(row_i_zone) Then


                ' The WKT cell has a space between x and y, so the column separator must not be a
                ' space for the row to split correctly.
                ligne_as_string = "POINT (" & zone(row_i_zone).x_qgis & " " & zone(row_i_zone).y_qgis & ")"
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & noeud_id_de_la_zone_row_zone(row_i_zone)
                ' Flows are read from link arrays indexed (scenario, 0, link row). CInt rounds
                ' half to even, and values that round to 0 or below leave the cell empty: 0.4 and
                ' 0.5 both give an empty cell, 2.5 gives 2 and 3.5 gives 4. A flow outside the
                ' Int32 range makes CInt throw OverflowException.
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If

                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If
                ' The total adds the two raw doubles and rounds once, so it can differ from the
                ' sum of the two rounded cells: 1.4 and 1.4 give cells of 1 and 1 but a total of
                ' 3.
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If

                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If

                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If

                ' These nine empty cells fill the Emis, Attir and Tot columns for VL, PL and TC
                ' named in the header, so the mode columns that follow stay under their titles.
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""

                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""

                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""

                ' One emission, attraction and total triple per sub-parent mode, in the same order
                ' as the header titles. debits_mode_veh_output_link is indexed (mode, scenario, 0,
                ' link row).
                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                    Else
                        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                    End If

                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                    Else
                        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                    End If
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(piko_double)
                    Else
                        ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                    End If
                Next submode_base_bis

                fichier_writer.WriteLine(ligne_as_string)

            End If
        Next row_i_zone

        fichier_writer.Close()

    End Sub 'Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus

    ''' <summary>
    ''' Writes one GeoJSON Point per existing zone for the current scenario_i, with the node Id and
    ''' Emit, Attr and Tot values for TV, uvp and each sub-parent mode. It uses the same outgoing
    ''' and incoming link rules as the CSV writer above. Values that round to 0 or below are written
    ''' as JSON null, so a GIS shows them as empty rather than as 0. No VL, PL or TC properties are
    ''' written.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)

        If IO.File.Exists(chemin_local & nom_fic_local & ext) Then
            IO.File.Delete(chemin_local & nom_fic_local & ext)
        End If
        Dim fichier_writer As New IO.StreamWriter(chemin_local & nom_fic_local & ext)

        est_premiere_ligne = True
        fichier_writer.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        For row_i_zone = 1 To row_max_zone

            If zone_existe_row(row_i_zone) Then

                ' Same one-step-late write as the origin-destination writer: the previous zone's
                ' feature is written with a trailing comma once another existing zone is found.
                If est_premiere_ligne = False Then
                    ligne_as_string = ligne_as_string & ","
                    fichier_writer.WriteLine(ligne_as_string)
                Else
                    est_premiere_ligne = False
                End If

                ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                ligne_as_string = ligne_as_string & """Id"": "
                ligne_as_string = ligne_as_string & noeud_id_de_la_zone_row_zone(row_i_zone)

                ligne_as_string = ligne_as_string & ", ""Emit_TV"": "

                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                ' CInt rounds half to even, so 0.5 becomes null and 1.5 becomes 2. Only results
                ' above 0 are written as numbers.
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If

                ligne_as_string = ligne_as_string & ", ""Attr_TV"": "
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If

                ligne_as_string = ligne_as_string & ", ""Tot_TV"": "
                ' As in the CSV, the total rounds the sum of the raw values once rather than
                ' adding the two rounded properties.
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If

                ligne_as_string = ligne_as_string & ", ""Emit_uvp"": "
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If

                ligne_as_string = ligne_as_string & ", ""Attr_uvp"": "
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If

                ligne_as_string = ligne_as_string & ", ""Tot_uvp"": "
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(piko_double)
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If


                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    ' Each mode's name_as_string is placed between quotes as a property key. It
                    ' must therefore contain no double quote or backslash, and should differ from
                    ' every other mode's name, to keep the keys distinct.
                    ligne_as_string = ligne_as_string & ", ""Emit_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string & """: "
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string & CInt(piko_double)
                    Else
                        ligne_as_string = ligne_as_string & CStr("null")
                    End If
                    ligne_as_string = ligne_as_string & ", ""Attr_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string & """: "
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string & CInt(piko_double)
                    Else
                        ligne_as_string = ligne_as_string & CStr("null")
                    End If
                    ligne_as_string = ligne_as_string & ", ""Tot_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string & """: "
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string & CInt(piko_double)
                    Else
                        ligne_as_string = ligne_as_string & CStr("null")
                    End If
                Next submode_base_bis

                ' The Point uses the zone's x_qgis and y_qgis, the same coordinates used for the
                ' line endpoints in the origin-destination file.
                ligne_as_string = ligne_as_string & " }, ""geometry"": { ""type"": ""Point"", ""coordinates"": [ "
                ligne_as_string = ligne_as_string & zone(row_i_zone).x_qgis

                ligne_as_string = ligne_as_string & ", "
                ligne_as_string = ligne_as_string & zone(row_i_zone).y_qgis

                ligne_as_string = ligne_as_string & " ] } }"

            End If
        Next row_i_zone
        ' Writes the last zone's feature without a comma, then the ] and } lines close the
        ' structure begun by the header.
        fichier_writer.WriteLine(ligne_as_string)
        ligne_as_string = "]"
        fichier_writer.WriteLine(ligne_as_string)
        ligne_as_string = "}"
        fichier_writer.WriteLine(ligne_as_string)

        fichier_writer.Close()

    End Sub 'Fichier_qgis_par_scenario_noeuds_zones_geojson_resultats_colonnes

    ''' <summary>
    ''' Writes the text built up by Affichage_verbose_log_fenetre_log_retour_ligne calls made with
    ''' the log flag set. Messages logged after this call reach the file only if it is saved again.
    ''' WriteLine adds one extra line break after the text.
    ''' </summary>
    Public Sub Save_file_log_du_run(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)


        If IO.File.Exists(chemin_local & nom_fic_local & ext) Then
            IO.File.Delete(chemin_local & nom_fic_local & ext)
        End If
        Dim fichier_writer As New IO.StreamWriter(chemin_local & nom_fic_local & ext)


        ligne_as_string = texte_complet_du_fichier_log_str
        fichier_writer.WriteLine(ligne_as_string)

        fichier_writer.Close()

    End Sub 'Save_file_log_du_run

    ''' <summary>
    ''' Writes one MultiLineString feature per link from row 1 to row_max_link_dont_connecteurs,
    ''' virtual connectors included. Each feature carries fixed link attributes, count data and one
    ''' Net_ property per scenario. The scenario loop uses the form-level scenario_i and leaves it
    ''' past nbre_de_scenarios, so per-scenario writers called afterwards need scenario_i set again.
    ''' </summary>
    Public Sub Fichier_qgis_reseau_geojson(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)

        If IO.File.Exists(chemin_local & nom_fic_local & ext) Then
            IO.File.Delete(chemin_local & nom_fic_local & ext)
        End If
        Dim fichier_writer As New IO.StreamWriter(chemin_local & nom_fic_local & ext)

        est_premiere_ligne = True
        fichier_writer.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        For row_link_i = 1 To row_max_link_dont_connecteurs

            If est_premiere_ligne = False Then
                ligne_as_string = ligne_as_string & ","
                fichier_writer.WriteLine(ligne_as_string)
            Else
                est_premiere_ligne = False
            End If

            ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "

            ligne_as_string = ligne_as_string & """row"": "
            ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).id_link


            ligne_as_string = ligne_as_string & ", ""Length"": "
            ' Math.Round on a Decimal rounds half to even before Convert.ToInt32: 12.5 m becomes
            ' 12 and 13.5 m becomes 14.
            ligne_as_string = ligne_as_string & Convert.ToInt32(Math.Round(CDec(link_1_fixe(row_link_i).longueur_en_m)))

            ligne_as_string = ligne_as_string & ", ""Category"": "
            ligne_as_string = ligne_as_string & Convert.ToInt32(Math.Round(CDec(categorie_troncons(link_1_fixe(row_link_i).row_category).id)))

            ligne_as_string = ligne_as_string & ", ""Capacity"": "
            ligne_as_string = ligne_as_string & categorie_troncons(link_1_fixe(row_link_i).row_category).capacity_heure

            ligne_as_string = ligne_as_string & ", ""Free_flow_speed"": "
            ' Free-flow speed is stored in m/s. Multiplying by 3.6 gives km/h and by
            ' 2.237414543194531 gives mph, and both results are truncated toward zero. For 13.89
            ' m/s: 13.89 × 3.6 = 50.004, written as 50 km/h, or about 31.08, written as 31 mph.
            If speed_in_kph_unit Then
                ligne_as_string = ligne_as_string & Math.Truncate(categorie_troncons(link_1_fixe(row_link_i).row_category).vitesse_en_ms_a_vide * 3.6)

            Else
                ligne_as_string = ligne_as_string & Math.Truncate(categorie_troncons(link_1_fixe(row_link_i).row_category).vitesse_en_ms_a_vide * 2.237414543194531)

            End If
            ligne_as_string = ligne_as_string & ", ""Pen_VLx100"": "
            ' The cost factors are compared with 100, which is treated as the neutral value and
            ' written as null. Only other values are written as numbers.
            If link_1_fixe(row_link_i).cost_factor_x100_troncon_VL <> 100 Then
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).cost_factor_x100_troncon_VL
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""Pen_PLx100"": "
            If link_1_fixe(row_link_i).cost_factor_x100_troncon_PL <> 100 Then
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).cost_factor_x100_troncon_PL
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""Pen_TCx100"": "
            If link_1_fixe(row_link_i).cost_factor_x100_troncon_TC <> 100 Then
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).cost_factor_x100_troncon_TC
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""With_arbo"": "
            ' Only est_arbo values above 0 are written; 0 or below gives null.
            If link_1_fixe(row_link_i).est_arbo > 0 Then
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).est_arbo
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""Aph_count"": "
            ' Counts are read only from link_2_suite at first index 1, and counts of 0 or below
            ' are written as null. Each matching _est property is always null.
            If link_2_suite(1, row_link_i).comptages_hpm_reel > 0 Then
                ligne_as_string = ligne_as_string & link_2_suite(1, row_link_i).comptages_hpm_reel
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""Aph_est"": "
            ligne_as_string = ligne_as_string & CStr("null")

            ligne_as_string = ligne_as_string & ", ""Pph_count"": "
            If link_2_suite(1, row_link_i).comptages_hps_reel > 0 Then
                ligne_as_string = ligne_as_string & link_2_suite(1, row_link_i).comptages_hps_reel
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""Pph_Est"": "
            ligne_as_string = ligne_as_string & CStr("null")

            ligne_as_string = ligne_as_string & ", ""Aat_count"": "
            If link_2_suite(1, row_link_i).comptages_jo_reel > 0 Then
                ligne_as_string = ligne_as_string & link_2_suite(1, row_link_i).comptages_jo_reel
            Else
                ligne_as_string = ligne_as_string & CStr("null")
            End If

            ligne_as_string = ligne_as_string & ", ""Aat_est"": "
            ligne_as_string = ligne_as_string & CStr("null")

            ' The Net_ value for each scenario joins the indices of the sub-parent modes allowed
            ' on the link, with no separator, and writes them as a bare JSON number. Modes 1 and 3
            ' open give 13; no open mode gives null. The key includes reseau_nom, so each scenario
            ' name must be usable inside a quoted JSON key.
            For scenario_i = 1 To nbre_de_scenarios

                ligne_as_string = ligne_as_string & ", ""Net_" & reseau_nom(scenario_i) & """: "
                pipo_string = ""
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then pipo_string = pipo_string & type_sub_parent_i
                Next type_sub_parent_i
                If pipo_string <> "" Then
                    ligne_as_string = ligne_as_string & pipo_string
                Else
                    ligne_as_string = ligne_as_string & CStr("null")
                End If
            Next scenario_i

            ligne_as_string = ligne_as_string & " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ "


            ' Real links use their prebuilt string_coord_geojson, placed inside the outer
            ' brackets. Virtual connectors get a straight two-point line from debut_X, debut_Y to
            ' fin_X, fin_Y.
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).string_coord_geojson
            Else
                ligne_as_string = ligne_as_string & "[ [ "
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).debut_X
                ligne_as_string = ligne_as_string & ", "
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).debut_Y
                ligne_as_string = ligne_as_string & " ], [ "
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).fin_X
                ligne_as_string = ligne_as_string & ", "
                ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).fin_Y
                ligne_as_string = ligne_as_string & " ] ]"
            End If

            ligne_as_string = ligne_as_string & " ] } }"

        Next row_link_i
        ' Writes the last link's feature without a comma, then closes the structure with ] and }.
        fichier_writer.WriteLine(ligne_as_string)
        ligne_as_string = "]"
        fichier_writer.WriteLine(ligne_as_string)
        ligne_as_string = "}"
        fichier_writer.WriteLine(ligne_as_string)

        fichier_writer.Close()

    End Sub 'Fichier_qgis_reseau_geojson


    ''' <summary>
    ''' Shows a folder picker rooted at the desktop and stores the choice in folder_parameters with
    ''' a trailing backslash, so file names can be appended to it directly. Cancel, or any exception
    ''' while setting up or showing the dialog, gives "0\", which callers can compare against to
    ''' tell that no folder was chosen.
    ''' </summary>
    Public Sub Fenetre_Choix_Dossier()

        Dim fsb As New FolderBrowserDialog
        ' SelectedPath is set to the current directory so the dialog opens on it when it lies
        ' under the desktop root set next.
        fsb.SelectedPath = My.Computer.FileSystem.CurrentDirectory
        Try
            fsb.RootFolder = Environment.SpecialFolder.Desktop
            If fsb.ShowDialog() = Windows.Forms.DialogResult.OK Then
                folder_parameters = fsb.SelectedPath
            Else
                folder_parameters = CStr(0)
            End If
        Catch
            folder_parameters = CStr(0)
        End Try
        folder_parameters = folder_parameters & "\"
        ' Dispose releases the dialog's resources. It runs on every path because the Catch handles
        ' every exception.
        fsb.Dispose()

    End Sub 'Fenetre_Choix_Dossier

    ''' <summary>
    ''' Opens a CSV file picker that starts in the current directory and only reports the result in
    ''' a message box; the chosen path is neither stored nor returned. RestoreDirectory puts the
    ''' process's current directory back after the dialog closes, so relative paths used elsewhere
    ''' keep resolving the same way.
    ''' </summary>
    Public Sub Fenetre_Choix_fichier()

        Dim My_OpenFileDialog As New OpenFileDialog()
        My_OpenFileDialog.Title = "Select a file"
        My_OpenFileDialog.InitialDirectory = My.Computer.FileSystem.CurrentDirectory
        My_OpenFileDialog.Filter = "All files (*.csv)|*.csv"
        My_OpenFileDialog.RestoreDirectory = True

        If My_OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim Filename As String = My_OpenFileDialog.FileName
            MessageBox.Show("You selected: " & Filename)
        Else
            MessageBox.Show("No file selected.")
        End If

    End Sub 'Fenetre_Choix_fichier

    ''' <summary>
    ''' ReDim without Preserve replaces each form-level array with a new, minimal one and drops the
    ''' old contents, which the garbage collector can reclaim once nothing else refers to them.
    ''' Afterwards the arrays allow only index 0, or 0 to 1, in each dimension. Any code that
    ''' indexes them with run-sized values throws IndexOutOfRangeException until they are sized
    ''' again. ReDim cannot change an array's number of dimensions, so each statement repeats the
    ''' array's existing rank.
    ''' </summary>
    Public Sub Free_memory_ne_marche_pas()

        ReDim Nodes(0)
        ReDim type_input_trips_mode(0)
        ReDim sub_mode_parent_autorise_dans_la_matrice(0, 0)
        ReDim zone(0)

        ReDim categorie_troncons(0)

        ReDim link_1_fixe(0)


        ReDim link_2_suite(1, 1)
        ReDim debits_mode_veh_output_link(1, 1, 1, 1)
        ReDim debits_tv_link(1, 1, 1)
        ReDim debits_uvp_link(1, 1, 1)


        ReDim coeff_mult_largeur_trait_dbl(1)


        ReDim somme_matrice_input_total(1, 1)
        ReDim somme_matrice_input_zones_autorisees(1, 1)
        ReDim nbre_trajets_pour_sub_parent_veh(1, 1)
        ReDim dist_totale_parcourue_en_km_par_sub_parent(1, 1)
        ReDim temps_total_trajets_par_sub_parent_en_s(1, 1)
        ReDim temps_total_trajets_par_sub_parent_en_h(1, 1)

        ReDim longueur_voies_reseau_ouvertes_au_sub_parent_en_km(1, 1)
        ReDim longueur_moy_trajet_en_m(1, 1)

        ReDim longueur_voies_reseau_en_km(1)
        ReDim longueur_bandes_reseau_en_km(1)
        ReDim IK_voie(1)
        ReDim IK_bande(1)
        ReDim dist_totale_parcourue_en_km_TV(1)
        ReDim dist_totale_parcourue_en_km_uvp(1)
        ReDim row_link_de_l_arbo(1)
        ReDim nombre_de_branches_du_carrefour(1, 1)

    End Sub 'Free_memory_ne_marche_pas
    ''' <summary>
    ''' Adds a message to the on-screen log, to the run log saved by Save_file_log_du_run, or to
    ''' both, depending on the first two flags. The third flag appends CR-LF before either
    ''' destination is updated, so the line break reaches every chosen destination.
    ''' </summary>
    Public Sub Affichage_verbose_log_fenetre_log_retour_ligne(ByVal mon_bool_affichage_fenetre As Boolean, ByVal mon_bool_log_file As Boolean, ByVal mon_bool_retour_ligne As Boolean, ByVal texte_a_ajouter As String)

        If mon_bool_retour_ligne = True Then
            texte_a_ajouter = texte_a_ajouter & vbCrLf
        End If
        If mon_bool_affichage_fenetre = True Then

            texte_complet_de_la_fenetre_verbose = texte_complet_de_la_fenetre_verbose & texte_a_ajouter
            ' The whole buffer is reassigned to the text box each time, so the cost of each call
            ' grows with the log's length. Refresh repaints the box at once, so messages appear
            ' even while a long calculation keeps the UI thread busy.
            TextBox_text_log_AhAh.Text = texte_complet_de_la_fenetre_verbose
            TextBox_text_log_AhAh.Refresh()
        End If

        If mon_bool_log_file = True Then
            texte_complet_du_fichier_log_str = texte_complet_du_fichier_log_str & texte_a_ajouter
        End If

    End Sub 'Affichage_verbose_log_fenetre_log_retour_ligne

    ''' <summary>
    ''' Shows a modal message box that starts with "WARNING". The caller resumes once the user
    ''' closes it, and the message is not added to either log.
    ''' </summary>
    Public Sub Proc_warning_non_critical_without_termination(ByVal my_local_message As String)

        MsgBox("WARNING" & " - " & my_local_message)

    End Sub 'Proc_warning_non_critical_without_termination

#End Region 'Methods

End Class
