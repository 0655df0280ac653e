' Writes per-scenario result files for GIS display: CSV tables that cross the arbo flows with
' links and zones, a GeoJSON layer of one zone's arbo flows, a GeoJSON layer of flow and load
' changes between the current scenario and a comparison scenario, and a CSV of zone emitted,
' attracted and total trips. The methods declare neither their loop counters nor their line
' buffer. They share class-level fields such as ligne_as_string, scenario_i, the row_* counters
' and the zone array, so the caller must set scenario_i, and scenario_de_comparaison_pour_delta
' for the delta layer, before calling them. The three zone CSV writers store each zone's departing
' and arriving link in zone(...).row_troncon_partant and row_troncon_arrivant. The zone GeoJSON
' writer reads those stored links, so they must be set before it runs; within this file only the
' zone CSV writers set them. Each writer first removes any file already at chemin_local &
' nom_fic_local & ext.
Imports System.IO

Partial Public Class Form1
    Inherits Form

    'declaration des variables globales

    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_TV_VL_PL(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String, ByVal mon_type_de_veh As Integer)
        'écriture infos par tronçon
        Dim ecriture_fic As StreamWriter
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If

        ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)

        ' Builds a square table with one row and one column per arbo: the cell at row i, column j
        ' is the flow of vehicle type mon_type_de_veh in arbo i on the link of arbo j, for the
        ' current scenario_i.
        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files &
                "Link"
        For row_arbo_i = 1 To nombre_d_arbo
            ' Column labels use row_du_link of the arbo's link record, the same value written in
            ' the Link field of each row below, so an arbo's row label and column label match.
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "arb_" & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
        Next row_arbo_i

        ecriture_fic.WriteLine(ligne_as_string)
        For row_arbo_i = 1 To nombre_d_arbo
            ' The WKT is fetched through row_du_link of the arbo's link record, not directly at
            ' row_link_de_l_arbo(i).
            ligne_as_string = link_1_fixe(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link).link_wkt_troncon_str_sans_data
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                    link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
            For row_arbo_j = 1 To nombre_d_arbo
                ' The separator goes in before the test, so a cell with no flow stays empty while
                ' the row keeps as many fields as the header.
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files
                ' The test is on the rounded value, and CInt rounds halves to even: 0.4 and 0.5
                ' both give 0 and leave the cell blank, 2.6 gives 3. Zero or negative flows also
                ' stay blank.
                If CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j))) > 0 Then
                    ligne_as_string = ligne_as_string & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))
                End If
            Next row_arbo_j
            ecriture_fic.WriteLine(ligne_as_string)
        Next row_arbo_i

        ecriture_fic.Close()
    End Sub
    ''' <summary>
    ''' Writes one row per link, connectors included, and one column per existing zone: for each
    ''' arbo whose link is the row's link, each zone column holds that arbo's flow on the link
    ''' arriving at the zone.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_vers_zone_TV_VL_PL(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String, ByVal mon_type_de_veh As Integer)
        'écriture infos par tronçon
        Dim ecriture_fic As StreamWriter
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If

        ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)

        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files &
                "Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) Then

                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "zone_" &
                    noeud_id_de_la_zone_row_zone(row_zone_depart)
            End If
        Next row_zone_depart

        ecriture_fic.WriteLine(ligne_as_string)
        For row_link_i = 1 To row_max_link_dont_connecteurs
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str_sans_data
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                    row_link_i
            ' A link that is the link of no arbo gets only its WKT and Link fields. A link shared
            ' by several arbos gets one run of zone columns per arbo, appended one after another.
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row(row_zone_arrivee) Then
                            ' The scan does not stop at the first match, so when several links
                            ' arrive at the zone's row the last one in link order is kept. When
                            ' none does, row_troncon_arrivant keeps what it held before. The zone
                            ' row is compared directly with each link's arrival node row, and the
                            ' result stays in the shared zone array after the call.
                            For row_link_k = 1 To row_max_link_dont_connecteurs
                                If noeud_row_arrivee_du_row_link(row_link_k) = row_zone_arrivee Then
                                    zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                End If
                            Next row_link_k
                            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files
                            ' The test is on the raw value and not the rounded one, so a flow of
                            ' 0.3 passes and CInt then writes 0.
                            If debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                ligne_as_string = ligne_as_string & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant))
                            End If
                        End If
                    Next row_zone_arrivee
                End If
            Next row_arbo_j
            ecriture_fic.WriteLine(ligne_as_string)
        Next row_link_i

        ecriture_fic.Close()
    End Sub
    ''' <summary>
    ''' Same layout as the link-to-zone table, but each zone column holds the arbo's flow on the
    ''' link leaving the zone. That link is found through its departure node row and stored in
    ''' zone(...).row_troncon_partant.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_zone_vers_troncon_TV_VL_PL(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String, ByVal mon_type_de_veh As Integer)
        'écriture infos par tronçon
        Dim ecriture_fic As StreamWriter
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If

        ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)

        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files &
                "Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) Then

                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "zone_" &
                    noeud_id_de_la_zone_row_zone(row_zone_depart)
            End If
        Next row_zone_depart

        ecriture_fic.WriteLine(ligne_as_string)
        For row_link_i = 1 To row_max_link_dont_connecteurs
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str_sans_data
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                    row_link_i
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    ' The header loop has finished, so reusing row_zone_depart as the counter here
                    ' does not disturb it.
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            ' As with arriving links, the last departing link in link order wins,
                            ' and a zone with no departing link keeps its earlier stored value.
                            For row_link_k = 1 To row_max_link_dont_connecteurs
                                If noeud_row_depart_du_row_link(row_link_k) = row_zone_depart Then
                                    zone(row_zone_depart).row_troncon_partant = row_link_k
                                End If
                            Next row_link_k
                            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files
                            If debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_depart).row_troncon_partant) > 0 Then
                                ligne_as_string = ligne_as_string & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_depart).row_troncon_partant))
                            End If
                        End If
                    Next row_zone_depart
                End If
            Next row_arbo_j
            ecriture_fic.WriteLine(ligne_as_string)
        Next row_link_i

        ecriture_fic.Close()
    End Sub
    ''' <summary>
    ''' Each zone column holds the arbo's flow on the zone's departing link plus its flow on the
    ''' zone's arriving link, so one figure covers traffic leaving and entering the zone.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_zone_TV_VL_PL(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String, ByVal mon_type_de_veh As Integer)
        'écriture infos par tronçon
        Dim ecriture_fic As StreamWriter
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If

        ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)

        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files &
                "Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) Then

                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "zone_" &
                    noeud_id_de_la_zone_row_zone(row_zone_depart)
            End If
        Next row_zone_depart

        ecriture_fic.WriteLine(ligne_as_string)
        For row_link_i = 1 To row_max_link_dont_connecteurs
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str_sans_data
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                    row_link_i
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) Then
                            ' The arrival zone is set equal to the departure zone, so the second
                            ' existence test repeats the first and both links belong to the same
                            ' zone.
                            row_zone_arrivee = row_zone_depart
                            If zone_existe_row(row_zone_arrivee) Then
                                ' One pass over the links fills both the departing and the
                                ' arriving link, and in each case the last match in link order is
                                ' kept.
                                For row_link_k = 1 To row_max_link_dont_connecteurs
                                    If noeud_row_depart_du_row_link(row_link_k) = row_zone_depart Then
                                        zone(row_zone_depart).row_troncon_partant = row_link_k

                                    End If

                                    If noeud_row_arrivee_du_row_link(row_link_k) = row_zone_arrivee Then
                                        zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                    End If
                                Next row_link_k
                                ' valeur_int is reset for each zone. Each part is rounded before
                                ' adding, so 3.4 and 2.4 give 3 + 2 = 5, and the cell is left
                                ' blank only when the rounded sum is 0.
                                valeur_int = 0
                                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_depart).row_troncon_partant) > 0 Then
                                    valeur_int = CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_depart).row_troncon_partant))

                                End If
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                        row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                    valeur_int = valeur_int + CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i,
                                        row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant))

                                End If
                                If valeur_int > 0 Then
                                    ligne_as_string = ligne_as_string & valeur_int
                                End If
                            End If
                        End If
                    Next row_zone_depart
                End If
            Next row_arbo_j
            ecriture_fic.WriteLine(ligne_as_string)
        Next row_link_i

        ecriture_fic.Close()
    End Sub

    ''' <summary>
    ''' Writes a GeoJSON layer of one zone's arbo flows for vehicle index mon_sub_parent_veh_local
    ''' and the current scenario_i, with one feature per real link. The flow comes from the arbo
    ''' whose link is the zone's departing link (sens 1), its arriving link (sens 2), or both added
    ''' together (sens 3).
    ''' </summary>
    Sub Fichier_qgis_par_scenario_geojson_tableau_zone_arbo_TV_VL_PL_proc_lente( _
    ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String, _
    ByVal ma_zone_locale As Integer, ByVal mon_sub_parent_veh_local As Integer, ByVal sens As Integer)
        'écriture infos par tronçon
        Dim ecriture_fic As StreamWriter
        ' The file is removed before any test, so when the zone does not exist or has no flow on
        ' the chosen link, no file is left at this path.
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If

        If zone_existe_row(ma_zone_locale) Then
            row_zone_depart = ma_zone_locale
            row_zone_arrivee = ma_zone_locale

            ' The gate reads the total flow (debits_tv_link, index 0) on the stored departing or
            ' arriving link, not the per-vehicle flow written below. A sens outside 1 to 3 makes
            ' the condition false, and nothing is written.
            If (debits_tv_link(scenario_i, 0, zone(ma_zone_locale).row_troncon_partant) > 0 And (sens = 1 Or sens = 3)) _
                Or (debits_tv_link(scenario_i, 0, zone(ma_zone_locale).row_troncon_arrivant) > 0 And (sens = 2 Or sens = 3)) Then

                ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)

                ' These two fields are reset only inside this branch, so when no file is written
                ' they keep their values from earlier use, and the check at the end reads those
                ' values.
                nbre_d_enregistrements = 0
                est_premiere_ligne = True
                ecriture_fic.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

                For row_link_i = 1 To row_max_link_dont_connecteurs
                    If Not link_1_fixe(row_link_i).est_connecteur_virtuel Then
                        il_faut_ecrire_la_ligne = False
                        valeur_int = 0
                        ' For sens 1 and 2 each matching arbo replaces valeur_int, so the last
                        ' match wins. For sens 3 the matches add up: 40 from the departing arbo
                        ' and 25 from the arriving arbo give Q = 65.
                        For row_arbo_j = 1 To nombre_d_arbo

                            If sens = 1 Then
                                If row_link_de_l_arbo(row_arbo_j) = zone(row_zone_depart).row_troncon_partant Then
                                    valeur_int = CInt(debits_mode_veh_output_link(mon_sub_parent_veh_local, scenario_i, row_arbo_j, row_link_i))
                                End If
                            End If
                            If sens = 2 Then
                                If row_link_de_l_arbo(row_arbo_j) = zone(row_zone_arrivee).row_troncon_arrivant Then
                                    valeur_int = CInt(debits_mode_veh_output_link(mon_sub_parent_veh_local, scenario_i, row_arbo_j, row_link_i))
                                End If
                            End If
                            If sens = 3 Then
                                If row_link_de_l_arbo(row_arbo_j) = zone(row_zone_depart).row_troncon_partant Then
                                    valeur_int = valeur_int + CInt(debits_mode_veh_output_link(mon_sub_parent_veh_local, scenario_i, row_arbo_j, row_link_i))
                                End If
                                If row_link_de_l_arbo(row_arbo_j) = zone(row_zone_arrivee).row_troncon_arrivant Then
                                    valeur_int = valeur_int + CInt(debits_mode_veh_output_link(mon_sub_parent_veh_local, scenario_i, row_arbo_j, row_link_i))
                                End If
                            End If


                        Next row_arbo_j
                        If valeur_int > 0 Then
                            il_faut_ecrire_la_ligne = True
                        End If
                        ' Each feature is held in ligne_as_string and written only when the next
                        ' one is ready, with a comma appended. The last held feature is written
                        ' after the loop without a comma, so the list ends without a trailing
                        ' comma.
                        If il_faut_ecrire_la_ligne Then
                            If Not est_premiere_ligne Then
                                ligne_as_string = ligne_as_string & ","
                                ecriture_fic.WriteLine(ligne_as_string)
                                nbre_d_enregistrements = nbre_d_enregistrements + 1
                            Else
                                ' Premiere ligne on ne place pas de virgule a la fin
                                est_premiere_ligne = False
                            End If
                            ' The "row" property carries id_link, not the link row.
                            ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                            ligne_as_string = ligne_as_string & """row"": "
                            ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).id_link
                            ligne_as_string = ligne_as_string & ", ""Q"": "
                            ligne_as_string = ligne_as_string & valeur_int
                            ligne_as_string = ligne_as_string & " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ "
                            ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).string_coord_geojson
                            ligne_as_string = ligne_as_string & " ] } }"
                        End If

                    End If
                Next row_link_i
                ' If no link had a positive value, est_premiere_ligne is still True and nothing is
                ' flushed, so the file holds only the header and the two closing lines.
                If Not est_premiere_ligne Then
                    ecriture_fic.WriteLine(ligne_as_string)
                End If
                ligne_as_string = "]"
                ecriture_fic.WriteLine(ligne_as_string)
                ligne_as_string = "}"
                ecriture_fic.WriteLine(ligne_as_string)
                ecriture_fic.Close()
            End If
        End If

        ' The counter grows only when a held feature is flushed with a comma, so it is one less
        ' than the number of features in the file: a count of 1 means two features.
        If nbre_d_enregistrements = 1 Then
            MsgBox("Only 1 record in arborescence geojson file. Please manually correct the last comma in the file")
        End If


    End Sub
    ''' <summary>
    ''' Writes a GeoJSON layer comparing scenario_i with scenario_de_comparaison_pour_delta. Each
    ''' real link open to cars and trucks in either scenario gets its comparison flow and load, the
    ''' flow change split into gain, loss and newly-open columns, and text labels for the change in
    ''' uvp and in percent. Fields with nothing to show are written as JSON null.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_geojson_troncons_resultats_colonnes_delta_charges_cond_circ( _
    ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)
        'écriture infos par tronçon
        Dim ecriture_fic As StreamWriter
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If


        ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)

        ' Drives the same hold-and-flush pattern as the zone layer: each feature gets its trailing
        ' comma only once a later feature exists.
        est_premiere_ligne = True
        ecriture_fic.WriteLine(Lignes_en_tete_geojson(nom_fic_local))

        For row_link_i = 1 To row_max_link_dont_connecteurs
            If Not link_1_fixe(row_link_i).est_connecteur_virtuel Then
                ' A link closed in both scenarios is left out of the layer.
                If (link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL _
                    Or link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL) Then

                    If Not est_premiere_ligne Then
                        ligne_as_string = ligne_as_string & ","
                        ecriture_fic.WriteLine(ligne_as_string)

                    Else
                        est_premiere_ligne = False
                    End If
                    ligne_as_string = "{ ""type"": ""Feature"", ""properties"": { "
                    ligne_as_string = ligne_as_string & """row"": "
                    ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).id_link
                    ' flow_uvp_pce is the comparison scenario's flow, not the current one. Zero or
                    ' negative gives null.
                    ligne_as_string = ligne_as_string & ", ""flow_uvp_pce"": "

                    'Charge scenar_compa

                    If debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > 0 Then
                        ligne_as_string = ligne_as_string & CInt(debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i))

                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If

                    ligne_as_string = ligne_as_string & ", ""Charge_uvp"": "
                    'Charge scena en uvp
                    If Not link_1_fixe(row_link_i).est_connecteur_virtuel Then
                        ' Charge_uvp is the comparison flow as a percent of capacity: 900 uvp on a
                        ' capacity of 1200 gives 75. A capacity of zero or less gives 0 instead of
                        ' a division.
                        pipotage_double_4 = debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                        pipotage_double_4 *= 100
                        If link_1_fixe(row_link_i).capacity > 0 Then
                            pipotage_double_4 /= link_1_fixe(row_link_i).capacity
                        Else : pipotage_double_4 = 0
                        End If
                    Else : pipotage_double_4 = 0
                    End If
                    ligne_as_string = ligne_as_string & CInt(pipotage_double_4)

                    ' Current minus comparison flow, with no threshold. This value feeds D_plus,
                    ' D_minus and D_blue.
                    pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)

                    ligne_as_string = ligne_as_string & ", ""D_plus"": "
                    ' D_plus needs the link open in both scenarios: a change from 800 to 1000
                    ' gives 200.
                    If pipo_double_2 > 0 And _
                    link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL And _
                    link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & CInt(pipo_double_2)
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If
                    ligne_as_string = ligne_as_string & ", ""D_minus"": "
                    ' D_minus also needs a positive current flow, so a link whose flow drops to
                    ' zero gets null. A change from 1000 to 700 gives 300, written as a positive
                    ' number.
                    If pipo_double_2 < 0 And _
                    debits_uvp_link(scenario_i, 0, row_link_i) > 0 And _
                    link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL And _
                    link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & CInt(-1 * pipo_double_2)
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If
                    ligne_as_string = ligne_as_string & ", ""D_blue"": "
                    ' D_blue covers links open only in the current scenario and writes the raw
                    ' signed change. That change equals the current flow when the comparison flow
                    ' on the link is 0.
                    If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL And _
                        Not link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & CInt(pipo_double_2)
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If

                    'debit
                    If debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Or debits_uvp_link(scenario_i, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Then

                        ' For the text labels, the delta counts only where the comparison or the
                        ' current flow exceeds the minimum-flow threshold. Otherwise it is 0 and
                        ' both labels are null.
                        pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                    Else
                        pipo_double_2 = 0
                    End If
                    ligne_as_string = ligne_as_string & ", ""D_plus_str"": "

                    ' The uvp labels need the link open only in the current scenario, not in both.
                    ' With a threshold under 200, 800 to 1000 gives "+ 200" and 1000 to 850 gives
                    ' "- 150".
                    If pipo_double_2 > 0 And _
                    link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & """+ " & CInt(pipo_double_2) & """"
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If
                    ligne_as_string = ligne_as_string & ", ""D_minus_str"": "
                    If pipo_double_2 < 0 And _
                    link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & """- " & CInt(-1 * pipo_double_2) & """"
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If

                    If (debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Or debits_uvp_link(scenario_i, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min) And debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > 0 Then

                        ' Percentage change relative to the comparison flow: 800 to 1000 uvp gives
                        ' 200 / 800 × 100 = 25, shown as "+ 25 %". A flow new in this scenario
                        ' has no comparison flow to divide by, and gets no percentage.
                        pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                        pipo_double_2 /= debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                        pipo_double_2 *= 100
                    Else
                        pipo_double_2 = 0
                    End If
                    ligne_as_string = ligne_as_string & ", ""D_plus_pc"": "
                    ' Percent labels appear only beyond plus or minus
                    ' seuil_affichage_des_variations_en_pc. With a threshold of 10, +25 gives "+
                    ' 25 %" and +8 gives null.
                    If pipo_double_2 > seuil_affichage_des_variations_en_pc And _
                    link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & """+ " & ((CInt(pipo_double_2))) & " %"""
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If
                    ligne_as_string = ligne_as_string & ", ""D_minus_pc"": "
                    ' A drop to zero flow is exactly -100 and fails the > -100 test, so it gets no
                    ' percent label. A change from 1000 to 700 gives -30, written "- 30 %".
                    If pipo_double_2 < -1 * seuil_affichage_des_variations_en_pc And _
                        pipo_double_2 > -100 And _
                    link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        ligne_as_string = ligne_as_string & """- " & ((CInt(-1 * pipo_double_2))) & " %"""
                    Else
                        ligne_as_string = ligne_as_string & "null"
                    End If

                    ligne_as_string = ligne_as_string & " }, ""geometry"": { ""type"": ""MultiLineString"", ""coordinates"": [ "
                    ligne_as_string = ligne_as_string & link_1_fixe(row_link_i).string_coord_geojson
                    ligne_as_string = ligne_as_string & " ] } }"

                End If
            End If
        Next row_link_i
        ' Writes the last held feature, without a comma. When no link qualifies, ligne_as_string
        ' still holds the text it had before the call, and that text is written here.
        ecriture_fic.WriteLine(ligne_as_string)
        ligne_as_string = "]"
        ecriture_fic.WriteLine(ligne_as_string)
        ligne_as_string = "}"
        ecriture_fic.WriteLine(ligne_as_string)


        ecriture_fic.Close()
    End Sub
    ''' <summary>
    ''' Writes one CSV row per existing zone, placed at its node's WKT, with emitted, attracted and
    ''' total trips for each scenario. Column names join E, A or T with periode_hpm_hps_jo_as_string
    ''' and the scenario's horizon name.
    ''' </summary>
    Sub Fichier_unique_noeuds_zones_csv_resultats_TV_colonnes_emis_attires_total_a_verifier(ByVal chemin_local As String, ByVal nom_fic_local As String, ByVal ext As String)
        Dim ecriture_fic As StreamWriter
        If File.Exists(chemin_local & nom_fic_local & ext) Then
            File.Delete(chemin_local & nom_fic_local & ext)
        End If

        ecriture_fic = New StreamWriter(chemin_local & nom_fic_local & ext)


        ligne_as_string = "WKT" & car_separateur_colonne_csv_output_files &
                "Id"
        ' This loop sets the shared scenario_i and, like the one below, leaves it at
        ' nbre_de_scenarios + 1, so a caller that uses scenario_i afterwards must set it again.
        For scenario_i = 1 To nbre_de_scenarios
            pipo_string = "E" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                pipo_string
            pipo_string = "A" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                pipo_string
            pipo_string = "T" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files &
                pipo_string
        Next scenario_i


        ecriture_fic.WriteLine(ligne_as_string)
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) Then

                ' The zone's node id is turned into a node row through row_noeud_du_id_noeud to
                ' fetch that node's WKT.
                ligne_as_string = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).wkt_noeud
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & noeud_id_de_la_zone_row_zone(row_zone_depart)

                For scenario_i = 1 To nbre_de_scenarios
                    ' Emitted sums the zone's matrix row over existing destination zones, and
                    ' attracted sums its column. Both read slot 1 of matrices_type_veh_input
                    ' without scenario_i, so every scenario's columns carry the same figures.
                    pipotage_double_1 = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row(row_zone_arrivee) Then
                            pipotage_double_1 = pipotage_double_1 + matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)
                        End If
                    Next row_zone_arrivee
                    ' Rounding happens once, on the sum: 0.4 toward each of three destinations
                    ' gives 1.2, written as 1.
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(pipotage_double_1)

                    pipotage_double_2 = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row(row_zone_arrivee) Then
                            ' The intrazonal cell, where departure and arrival zones match, enters
                            ' both sums and so counts twice in the total. Emitted 120 and
                            ' attracted 80 with 10 intrazonal give a total of 200, of which 20
                            ' comes from that cell.
                            pipotage_double_2 = pipotage_double_2 + matrices_type_veh_input(1, row_zone_arrivee, row_zone_depart)
                        End If
                    Next row_zone_arrivee
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(pipotage_double_2)

                    ' The total uses the emitted and attracted sums computed just above for
                    ' this scenario.
                    pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                    ' The total is rounded from the unrounded sums, so it can differ from the
                    ' written E plus A: 0.6 and 0.6 show as 1 and 1, with a total of 1.
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & CInt(pipotage_double_4)

                Next scenario_i

                ecriture_fic.WriteLine(ligne_as_string)
            End If
        Next row_zone_depart
        ecriture_fic.Close()
    End Sub

End Class
