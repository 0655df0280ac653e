' Exports per-link traffic assignment results to GeoJSON and delimited text files, plus
' zone-to-zone and tree-to-tree matrices as CSV. Each GeoJSON writer follows the same pattern: it
' deletes any earlier file, writes the opening block from Lignes_en_tete_geojson, and loops over
' the link rows, skipping virtual connectors. Each feature is built in the shared ligne_as_string
' and is only written, with a trailing comma, once the next feature starts; the last one is
' written after the loop, followed by the closing "]" and "}". Shared fields (est_premiere_ligne,
' pipo_string, pipotage_double_4, pipo_int_2, ligne_as_string) are overwritten on every call. The
' per-scenario writers read scenario_i without setting it, so the caller must set it and fill the
' result arrays first.
Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.Logging

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'used in partial save to txt


    Public Sub Fichier_unique_geojson_troncons_resultats_colonnes_debits_charge_tps_vitesses(chemin_local As String, nom_fic_local As String, ext As String)
        ' Writes one GeoJSON file that puts every scenario side by side: four blocks of properties
        ' (pce flow, load, travel time, speed), each with one property per scenario.
        Dim sw_local As System.IO.StreamWriter

        ' Any earlier output is removed, so the writer always starts from an empty file at path &
        ' name & extension.
        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)
        sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)

        ' Reset here because the same shared flag is used by every GeoJSON writer; if a stale
        ' False remained, a comma line would be written before the first feature.
        est_premiere_ligne = True

        ' The header function also overwrites ligne_as_string with the header text, so the buffer
        ' never carries over content from an earlier call.
        sw_local.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        ' The row range includes connector rows; the test below drops virtual connectors, so they
        ' get no feature at all.
        For row_link_i = 1 To row_max_link_dont_connecteurs
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                ' Delayed write: the feature built on the previous pass is only written once
                ' another feature follows, so a comma can be added to it, and the last feature
                ' ends up without one.
                If est_premiere_ligne = False Then
                    ligne_as_string &= ","
                    sw_local.WriteLine(ligne_as_string)
                Else
                    est_premiere_ligne = False
                End If
                ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                ligne_as_string &= """row"": " & link_1_fixe(row_link_i).id_link

                '--Flow Particuliers V/L/PL------------------------------------------
                For scenario_i = 1 To nbre_de_scenarios
                    ' Suffix that makes each property name unique per scenario, e.g. scenario 2,
                    ' network "Ref", horizon "H1" gives "_2_Ref_H1", so the key becomes
                    ' "Q_pce_2_Ref_H1".
                    pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
                    ligne_as_string &= ", ""Q_pce" & pipo_string & """: "
                    ' The second index is 0 here, whereas the tree writer passes a tree number in
                    ' that position.
                    pipotage_double_4 = debits_uvp_link(scenario_i, 0, row_link_i)
                    ' Zero or negative flows are written as JSON null rather than 0. A positive
                    ' value under 0.5 still passes this test and CInt writes it as 0.
                    If pipotage_double_4 > 0 Then
                        ligne_as_string &= CInt(pipotage_double_4)
                    Else
                        ligne_as_string &= "null"
                    End If
                Next
                '--Charge-----------------------------------------------------------------
                For scenario_i = 1 To nbre_de_scenarios
                    pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
                    ligne_as_string &= ", ""Ch" & pipo_string & """: "
                    pipotage_double_4 = debits_uvp_link(scenario_i, 0, row_link_i)
                    ' Load as a percentage of capacity: 900 pce on a link with capacity 1800 gives
                    ' 900*100/1800 = 50.
                    pipotage_double_4 *= 100
                    ' A capacity of zero or less forces 0, which avoids a division by zero; the
                    ' value then falls into the null branch below.
                    If link_1_fixe(row_link_i).capacity > 0 Then
                        pipotage_double_4 /= link_1_fixe(row_link_i).capacity
                    Else
                        pipotage_double_4 = 0
                    End If
                    If pipotage_double_4 > 0 Then
                        ligne_as_string &= CInt(pipotage_double_4)
                    Else
                        ligne_as_string &= "null"
                    End If
                Next
                '--Temps de parcours------------------------------------------------------
                For scenario_i = 1 To nbre_de_scenarios
                    pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
                    ligne_as_string &= ", ""Tim_s" & pipo_string & """: "
                    ' Loaded travel time in seconds, rounded by CInt; zero or negative means null.
                    pipotage_double_4 = link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s
                    If pipotage_double_4 > 0 Then
                        ligne_as_string &= CInt(pipotage_double_4)
                    Else
                        ligne_as_string &= "null"
                    End If
                Next
                '--Vitesse----------------------------------------------------------------
                For scenario_i = 1 To nbre_de_scenarios
                    pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
                    ' The unit flag picks both the property name and the conversion factor, so the
                    ' key and the value always agree.
                    If speed_in_kph_unit Then
                        ligne_as_string &= ", ""Spe_kmh" & pipo_string & """: "
                    Else
                        ligne_as_string &= ", ""Spe_mph" & pipo_string & """: "
                    End If
                    pipotage_double_4 = link_2_suite(scenario_i, row_link_i).vitesse_en_ms_en_charge
                    If speed_in_kph_unit Then
                        ' Converts m/s to km/h: 10 m/s gives 36.
                        pipotage_double_4 *= 3.6
                    Else
                        ' The other branch scales m/s by this fixed factor to fill the Spe_mph
                        ' property.
                        pipotage_double_4 *= 2.237414543194531
                    End If
                    If pipotage_double_4 > 0 Then
                        ligne_as_string &= CInt(pipotage_double_4)
                    Else
                        ligne_as_string &= "null"
                    End If
                Next
                ' string_coord_geojson is placed as-is inside the outer brackets of the
                ' MultiLineString coordinates, and the feature object is closed here.
                ligne_as_string &= " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ " & link_1_fixe(row_link_i).string_coord_geojson & " ] } }"
            End If
        Next
        ' Writes the last buffered feature, without a comma, before the array and the collection
        ' are closed.
        sw_local.WriteLine(ligne_as_string)
        ligne_as_string = "]"  'Lignes en fin de fichier
        sw_local.WriteLine(ligne_as_string)
        ligne_as_string = "}"  'Lignes en fin de fichier
        sw_local.WriteLine(ligne_as_string)

        ' Closing the writer flushes the buffered text to disk.
        sw_local.Close()
    End Sub

    ''' <summary>
    ''' Writes the matrix matrices_type_veh_input_calee as a square CSV grid. Only zones flagged in
    ''' zone_existe_row are included, and they are labelled by their node id.
    ''' </summary>
    Public Sub Creer_fichier_matrice_redresse(chemin_local As String, nom_fic_local As String, ext As String)
        Dim sw_local As System.IO.StreamWriter

        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)
        sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)

        '1-----------
        ligne_as_string = car_separateur_colonne_csv_output_files & car_separateur_colonne_csv_output_files
        ' i counts zones here. The header gets three leading empty fields and each data
        ' row gets the node id plus two empty fields, so values begin in the fourth column in both
        ' and stay aligned.
        For i = 1 To row_max_zone
            ' Skipped zones leave no empty column, so the header and the rows must apply the same
            ' existence test to stay in step.
            If zone_existe_row(i) = True Then
                ligne_as_string &= car_separateur_colonne_csv_output_files & noeud_id_de_la_zone_row_zone(i)
            End If
        Next
        sw_local.WriteLine(ligne_as_string)
        '2------------
        ligne_as_string = ""
        ' Two empty lines separate the header from the data rows, giving the fixed layout of this
        ' file.
        sw_local.WriteLine(ligne_as_string)
        '3------------
        ligne_as_string = ""
        sw_local.WriteLine(ligne_as_string)

        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                ' Row label is the origin zone's node id, followed by two empty fields.
                ligne_as_string = noeud_id_de_la_zone_row_zone(row_zone_depart) & car_separateur_colonne_csv_output_files & car_separateur_colonne_csv_output_files
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row(row_zone_arrivee) = True Then
                        ' Each cell is rounded to an integer with CInt, so fractional trips are
                        ' lost.
                        ligne_as_string &= car_separateur_colonne_csv_output_files & CInt(matrices_type_veh_input_calee(row_zone_depart, row_zone_arrivee))
                    End If
                Next
                sw_local.WriteLine(ligne_as_string)
            End If
        Next
        sw_local.Close()

    End Sub

    ''' <summary>
    ''' Writes, for the current scenario, one CSV row per link: WKT geometry, id, total, car and
    ''' truck flows, the count, and the gap between count and model.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_troncons_comptages(chemin_local As String, nom_fic_local As String, ext As String)
        Dim sw_local As System.IO.StreamWriter

        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)
        sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)

        ' Header of eight columns. A row for a link without a count has only the first six fields,
        ' because the two gap fields are appended only when a count exists.
        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files & "row"
        ligne_as_string &= car_separateur_colonne_csv_output_files & "Debit_TV"
        ligne_as_string &= car_separateur_colonne_csv_output_files & "Debit_VL"
        ligne_as_string &= car_separateur_colonne_csv_output_files & "Debit_PL"
        ligne_as_string &= car_separateur_colonne_csv_output_files & "comptages"
        ligne_as_string &= car_separateur_colonne_csv_output_files & "comp_minus"
        ligne_as_string &= car_separateur_colonne_csv_output_files & "comp_plus"
        sw_local.WriteLine(ligne_as_string)

        ' Unlike the GeoJSON writers, virtual connectors are not skipped here, so every row from 1
        ' to the maximum is written.
        For i = 1 To row_max_link_dont_connecteurs
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str_sans_data
            ligne_as_string &= car_separateur_colonne_csv_output_files & link_1_fixe(i).id_link
            '--TV------------------------------------------------------------------------------------------------
            If debits_tv_link(scenario_i, 0, i) > 0 Then
                ligne_as_string &= car_separateur_colonne_csv_output_files & CInt(debits_tv_link(scenario_i, 0, i))
            Else
                ligne_as_string &= car_separateur_colonne_csv_output_files & ""
            End If
            '--VL------------------------------------------------------------------------------------------------
            pipo_double_0 = 0
            ' Car flow is the sum over every sub-mode whose parent_VL flag is set; the raw doubles
            ' are summed and rounded once at the end.
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                    pipo_double_0 += debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i)
                End If
            Next
            If pipo_double_0 > 0 Then
                ligne_as_string &= car_separateur_colonne_csv_output_files & CInt(pipo_double_0)
            Else
                ligne_as_string &= car_separateur_colonne_csv_output_files & ""
            End If
            '--PL------------------------------------------------------------------------------------------------
            pipo_double_0 = 0
            ' Same summing for sub-modes flagged parent_PL.
            For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                    pipo_double_0 += debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i)
                End If
            Next
            If pipo_double_0 > 0 Then
                ligne_as_string &= car_separateur_colonne_csv_output_files & CInt(pipo_double_0)
            Else
                ligne_as_string &= car_separateur_colonne_csv_output_files & ""
            End If
            '-----------------------------------------------------------------------------------------------------
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                ligne_as_string &= car_separateur_colonne_csv_output_files & link_2_suite(1, i).comptages_a_utiliser
            Else
                ligne_as_string &= car_separateur_colonne_csv_output_files & ""
            End If
            '--comp minus------------------------------------------------------------------------------------------------
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                ' Gap = count minus total flow. Example: a count of 800 with a modelled flow of
                ' 950 gives -150, so comp_minus gets 150 and comp_plus stays empty.
                pipotage_double_4 = link_2_suite(scenario_i, i).comptages_a_utiliser
                pipotage_double_4 -= debits_tv_link(scenario_i, 0, i)
                If pipotage_double_4 < 0 Then
                    pipotage_double_4 = -1 * pipotage_double_4
                    ' Math.Round on a Double uses banker's rounding, so 150.5 becomes 150.
                    ligne_as_string &= car_separateur_colonne_csv_output_files & Math.Round(pipotage_double_4)
                Else
                    ligne_as_string &= car_separateur_colonne_csv_output_files & ""
                End If
            End If
            '--comp plus-------------------------------------------------------------------------------------------------
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                pipotage_double_4 = link_2_suite(scenario_i, i).comptages_a_utiliser
                pipotage_double_4 -= debits_tv_link(scenario_i, 0, i)
                ' Example: a count of 1000 with a modelled flow of 900 gives +100 in comp_plus and
                ' an empty comp_minus.
                If pipotage_double_4 > 0 Then
                    ligne_as_string &= car_separateur_colonne_csv_output_files & Math.Round(pipotage_double_4)
                Else
                    ligne_as_string &= car_separateur_colonne_csv_output_files & ""
                End If
            End If
            sw_local.WriteLine(ligne_as_string)
        Next
        sw_local.Close()

    End Sub

    ''' <summary>
    ''' Writes one GeoJSON file for the current scenario with total and pce flows, class totals, a
    ''' value per sub-mode, load and truck share.
    ''' </summary>
    Public Sub Fichier_qgis_geojson_par_scenario_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(chemin_local As String, nom_fic_local As String, ext As String)
        Dim sw_local As System.IO.StreamWriter

        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)
        sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)


        est_premiere_ligne = True

        sw_local.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        For row_link_i = 1 To row_max_link_dont_connecteurs
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                If est_premiere_ligne = False Then
                    ligne_as_string &= ","
                    sw_local.WriteLine(ligne_as_string)
                Else
                    est_premiere_ligne = False
                End If
                ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                ligne_as_string &= """row"": " & link_1_fixe(row_link_i).id_link
                '--Flow_TV_all----------------------------------------------------------
                ligne_as_string &= ", ""Flow_TV_all"": "
                ' Testing the rounded value drops flows under 0.5, so they appear as null instead
                ' of 0.
                If Math.Round(debits_tv_link(scenario_i, 0, row_link_i)) > 0 Then
                    ligne_as_string &= CInt(debits_tv_link(scenario_i, 0, row_link_i))
                Else
                    ligne_as_string &= "null"
                End If
                '--Flow_uvp_pce----------------------------------------------------------
                ligne_as_string &= ", ""Flow_uvp_pce"": "
                If Math.Round(debits_uvp_link(scenario_i, 0, row_link_i)) > 0 Then
                    ligne_as_string &= CInt(debits_uvp_link(scenario_i, 0, row_link_i))
                Else
                    ligne_as_string &= "null"
                End If

                '--VL-----------------------------------------------------------------------------------------
                ligne_as_string &= ", ""Class_car"": "
                ' Each sub-mode value is rounded with CInt before it is added, so the class total
                ' can differ from rounding the sum. Non-positive sub-mode values are left out.
                pipo_int_2 = 0
                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_VL Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 += CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string &= pipo_int_2
                Else
                    ligne_as_string &= "null"
                End If
                '--PL-----------------------------------------------------------------------------------------
                ligne_as_string &= ", ""Class_truck"": "
                pipo_int_2 = 0
                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 += CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string &= pipo_int_2
                Else
                    ligne_as_string &= "null"
                End If
                '--TC-----------------------------------------------------------------------------------------
                ligne_as_string &= ", ""Class_bus"": "
                ' Same as above for sub-modes flagged parent_TC, written as Class_bus.
                pipo_int_2 = 0
                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_TC Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 += CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string &= pipo_int_2
                Else
                    ligne_as_string &= "null"
                End If
                '--Ped-----------------------------------------------------------------------------------------
                ligne_as_string &= ", ""Class_ped"": "
                ' Same as above for sub-modes flagged parent_MaP, written as Class_ped.
                pipo_int_2 = 0
                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_MaP Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 += CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string &= pipo_int_2
                Else
                    ligne_as_string &= "null"
                End If
                '--Vehicules particuliers-------------------------------------------------
                For submode_base_bis = 1 To row_max_of_sub_parent_modes
                    ' One property per sub-mode, keyed "Mat_" plus the sub-mode name; two
                    ' sub-modes with the same name would give duplicate keys.
                    ligne_as_string &= ", ""Mat_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string & """: "
                    If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                        ligne_as_string &= CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                    Else
                        ligne_as_string &= "null"
                    End If
                Next
                '--Charge-----------------------------------------------------------------
                ligne_as_string &= ", ""Charge_uvp_pce"": "
                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    ' Same load percentage as in the multi-scenario file: pce flow times 100
                    ' divided by capacity, with 0 (written as null) when capacity is not positive.
                    pipotage_double_4 = debits_uvp_link(scenario_i, 0, row_link_i)
                    pipotage_double_4 *= 100
                    If link_1_fixe(row_link_i).capacity > 0 Then
                        pipotage_double_4 /= link_1_fixe(row_link_i).capacity
                    Else
                        pipotage_double_4 = 0
                    End If
                Else
                    pipotage_double_4 = 0
                End If
                If pipotage_double_4 > 0 Then
                    ligne_as_string &= CInt(pipotage_double_4)
                Else
                    ligne_as_string &= "null"
                End If
                '--pc truck-----------------------------------------------------------------------------------------
                ligne_as_string &= ", ""pc_truck"": "
                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    pipo_int_2 = 0
                    For submode_base_bis = 1 To row_max_of_sub_parent_modes
                        If type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL Then
                            If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                                pipo_int_2 += CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                            End If
                        End If
                    Next
                    If pipo_int_2 > 0 Then
                        pipotage_double_4 = pipo_int_2
                        pipotage_double_4 *= 100
                        ' Truck share as a quoted string: 120 trucks out of 1000 total gives "12
                        ' %". If trucks are present but the total is not positive, "100 %" is
                        ' written.
                        If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then
                            pipotage_double_4 /= debits_tv_link(scenario_i, 0, row_link_i)
                            ligne_as_string &= """" & CInt(pipotage_double_4) & " %"""
                        Else
                            ligne_as_string &= """100 %"""
                        End If
                    Else
                        ligne_as_string &= "null"
                    End If
                Else
                    ligne_as_string &= "null"
                End If
                ' Closes properties, adds the link geometry and closes the feature; it is written
                ' on the next pass or after the loop.
                ligne_as_string &= " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ " & link_1_fixe(row_link_i).string_coord_geojson & " ] } }"
            End If
        Next
        sw_local.WriteLine(ligne_as_string)
        ligne_as_string = "]"  'Lignes en fin de fichier
        sw_local.WriteLine(ligne_as_string)
        ligne_as_string = "}"  'Lignes en fin de fichier
        sw_local.WriteLine(ligne_as_string)

        sw_local.Close()

    End Sub

    ''' <summary>
    ''' Returns the opening block of a FeatureCollection: the type, the name taken from the file
    ''' name, the CRS line and the start of the features array, with lines separated by vbCrLf.
    ''' </summary>
    Public Function Lignes_en_tete_geojson(nom_fic_local As String) As String
        ligne_as_string = ""
        ligne_as_string = "{" : ligne_as_string &= vbCrLf
        ligne_as_string &= """type"": ""FeatureCollection"","
        ligne_as_string &= vbCrLf
        ligne_as_string &= """name"": """ & nom_fic_local & ""","
        ligne_as_string &= vbCrLf
        ' ligne_crs_du_file_geojson is placed as-is between the name member and the features
        ' array.
        ligne_as_string &= ligne_crs_du_file_geojson
        ligne_as_string &= vbCrLf
        ligne_as_string &= """features"": ["
        ligne_as_string = ligne_as_string
        ' The result is also left in the shared ligne_as_string, which the calling writers then
        ' overwrite.
        Lignes_en_tete_geojson = ligne_as_string
    End Function


    ''' <summary>
    ''' Writes a light GeoJSON file for the current scenario with only loaded speed and travel time
    ''' per link, using the same property names as the multi-scenario file.
    ''' </summary>
    Public Sub Fichier_qgis_geojson_par_scenario_troncons_vitesses_time(chemin_local As String, nom_fic_local As String, ext As String)
        Dim sw_local As System.IO.StreamWriter

        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)
        sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)

        est_premiere_ligne = True

        sw_local.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        For row_link_i = 1 To row_max_link_dont_connecteurs
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                If est_premiere_ligne = False Then
                    ligne_as_string &= ","
                    sw_local.WriteLine(ligne_as_string)
                Else
                    est_premiere_ligne = False
                End If
                ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                ligne_as_string &= """row"": " & link_1_fixe(row_link_i).id_link

                '--Vitesse----------------------------------------------------------------
                pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
                ' Speed is stored in m/s; 3.6 gives km/h, and the other factor fills the mph-named
                ' property.
                If speed_in_kph_unit Then
                    ligne_as_string &= ", ""Spe_kmh" & pipo_string & """: "
                Else
                    ligne_as_string &= ", ""Spe_mph" & pipo_string & """: "
                End If
                pipotage_double_4 = link_2_suite(scenario_i, row_link_i).vitesse_en_ms_en_charge
                If speed_in_kph_unit Then
                    pipotage_double_4 *= 3.6
                Else
                    pipotage_double_4 *= 2.237414543194531
                End If
                If pipotage_double_4 > 0 Then
                    ligne_as_string &= CInt(pipotage_double_4)
                Else
                    ligne_as_string &= "null"
                End If
                '--Temps de parcours------------------------------------------------------
                pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
                ligne_as_string &= ", ""Tim_s" & pipo_string & """: "
                ' Travel time in seconds; non-positive values become null.
                pipotage_double_4 = link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s
                If pipotage_double_4 > 0 Then
                    ligne_as_string &= CInt(pipotage_double_4)
                Else
                    ligne_as_string &= "null"
                End If


                ligne_as_string &= " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ " & link_1_fixe(row_link_i).string_coord_geojson & " ] } }"
            End If
        Next
        sw_local.WriteLine(ligne_as_string)
        ligne_as_string = "]"  'Lignes en fin de fichier
        sw_local.WriteLine(ligne_as_string)
        ligne_as_string = "}"  'Lignes en fin de fichier
        sw_local.WriteLine(ligne_as_string)

        sw_local.Close()

    End Sub

    ''' <summary>
    ''' Writes the GeoJSON file for one tree (arbo) and one sub-mode: each link that carries that
    ''' sub-mode's flow from this tree becomes a feature with a single Q value.
    ''' </summary>
    Public Sub Fichier_qgis_geojson_par_scenario_csv_link_arbo_TV_VL_PL_si_non_nul(chemin_local As String, nom_fic_local As String, ext As String, arbo As Integer, mon_sub_parent_veh_local As Integer)
        Dim sw_local As System.IO.StreamWriter

        ' The old file is deleted even when nothing new is written, so a tree without flow ends up
        ' with no file.
        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)

        ' The file is only created when total flow in this tree is positive on the tree's own
        ' link, row_link_de_l_arbo(arbo).
        If debits_tv_link(scenario_i, arbo, row_link_de_l_arbo(arbo)) > 0 Then
            sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)

            est_premiere_ligne = True

            sw_local.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

            ' Counts features written with a trailing comma inside the loop, which is one fewer
            ' than the number of features.
            nbre_d_enregistrements = 0
            ligne_as_string = ""
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    ' The rounded flow decides inclusion, so links with less than 0.5 of this
                    ' sub-mode are left out of the file.
                    If Math.Round(debits_mode_veh_output_link(mon_sub_parent_veh_local, scenario_i, arbo, row_link_i)) > 0 Then
                        If est_premiere_ligne = False Then
                            ligne_as_string &= ","
                            sw_local.WriteLine(ligne_as_string)
                            nbre_d_enregistrements += 1
                        Else
                            est_premiere_ligne = False
                        End If
                        ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                        ligne_as_string &= """row"": " & link_1_fixe(row_link_i).id_link
                        ' Q is the sub-mode flow for this tree and link, rounded by CInt.
                        ligne_as_string &= ", ""Q"": " & CInt(debits_mode_veh_output_link(mon_sub_parent_veh_local, scenario_i, arbo, row_link_i))
                        ligne_as_string &= " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ " & link_1_fixe(row_link_i).string_coord_geojson & " ] } }"
                    End If
                End If
            Next
            sw_local.WriteLine(ligne_as_string)
            ligne_as_string = "]"  'Lignes en fin de fichier
            sw_local.WriteLine(ligne_as_string)
            ligne_as_string = "}"  'Lignes en fin de fichier
            sw_local.WriteLine(ligne_as_string)

            sw_local.Close()
            ' Shows a message box only when the counter equals 1.
            If nbre_d_enregistrements = 1 Then MsgBox("Only 1 record in arborescence geojson file. Please manually correct the last comma in the file")
        End If

    End Sub

    ''' <summary>
    ''' Writes a square CSV matrix of trees against trees for one vehicle type and the current
    ''' scenario. The header row and the row labels both use the row_du_link of each tree's link.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_matrice_symetrique_arbo_TV_VL_PL(chemin_local As String, nom_fic_local As String, ext As String, mon_type_de_veh As Integer)
        Dim sw_local As System.IO.StreamWriter

        If System.IO.File.Exists(chemin_local & nom_fic_local & ext) Then System.IO.File.Delete(chemin_local & nom_fic_local & ext)
        sw_local = New System.IO.StreamWriter(chemin_local & nom_fic_local & ext)

        ligne_as_string = "Link"
        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string &= car_separateur_colonne_csv_output_files & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
        Next
        sw_local.WriteLine(ligne_as_string)

        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string = link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
            For row_arbo_j = 1 To nombre_d_arbo
                ' Cell (i, j) is the flow from tree i on the link of tree j, rounded by CInt;
                ' every cell is written, including zeros, so the grid stays square.
                ligne_as_string &= car_separateur_colonne_csv_output_files & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))
            Next
            sw_local.WriteLine(ligne_as_string)
        Next
        sw_local.Close()

    End Sub

End Class
