' Writes two semicolon-separated text reports from network results already held in Form1's arrays,
' with one column per scenario from 1 to nbre_de_scenarios. Fichier_txt_csv_resultats_generaux
' builds a summary sheet of single-cell section headings and labelled rows: trip counts, mileage,
' network lengths, travel times, averages and the IK indicators. Its sub-parent figures are rolled
' up to parent modes through each sub-parent's row_parent.
' Fichier_unique_csv_troncons_resultats_colonnes_debits_charge_tps_vitesses writes one row per
' link with its WKT geometry, its id and, for each scenario, flow, load percentage, loaded travel
' time and speed. Both methods assemble each line in ligne_as_string, replace any file already at
' the given path, and need the result arrays filled for every scenario before they are called.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each data row is a label followed by one ';'-prefixed cell per scenario, so cell k belongs
    ''' to scenario k and lines up under the header. Numeric cells go through Math.Round, which
    ''' rounds halves to even, so 2.5 prints 2 and 3.5 prints 4. Math.Round returns a Double, but a
    ''' whole value such as 1250.0 is written without decimals.
    ''' </summary>
    Public Sub Fichier_txt_csv_resultats_generaux(ByVal fichier As String)

        ' Removing any existing file first means the report holds only lines from this call. A
        ' locked or read-only file makes Delete throw before anything is written.
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        ' A StreamWriter built from a path alone writes UTF-8, so accented labels such as
        ' déplacement keep their characters.
        Dim objWriter As New System.IO.StreamWriter(fichier)

        ' The header starts empty, so it opens with ';' and leaves the first cell blank above the
        ' row labels. For scenario 2 with network name R and matrix horizon H, the cell reads
        ' _sce_2_res_R_mat_H.
        ligne_as_string = ""
        For scenario_i = 1 To nbre_de_scenarios
            pipo_string = "_sce_" & scenario_i & "_res_" & reseau_nom(scenario_i) & "_mat_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & pipo_string
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TRIPS - NUMBER"
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "all vehicles"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & Math.Round(nbre_trajets_tv(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "pce"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & Math.Round(nbre_trajets_uvp(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "Matrix"
        objWriter.WriteLine(ligne_as_string)
        ' One row per input trip matrix in use, from 1 to nbr_of_matrices_trips_input_utilisees,
        ' labelled with the matrix mode's name.
        For num_veh_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            ligne_as_string = type_input_trips_mode(num_veh_matrice_trips_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' This array is indexed scenario first, then matrix, whereas the sub-parent arrays
                ' below take the sub-parent index first and the scenario second.
                ligne_as_string = ligne_as_string & ";" & Math.Round(somme_matrice_input_zones_autorisees(scenario_i, num_veh_matrice_trips_i))
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next num_veh_matrice_trips_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "Sub_parent - Autorization"
        objWriter.WriteLine(ligne_as_string)
        ' One row per sub-parent mode with its trip count per scenario. The same
        ' nbre_trajets_pour_sub_parent_veh values feed the PARENT sums just below and the divisors
        ' of the average sections further down.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";" & Math.Round(nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i))
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "PARENT"
        objWriter.WriteLine(ligne_as_string)
        ' A parent row sums every sub-parent whose row_parent equals this parent index, then
        ' rounds once. For example, two sub-parents holding 1.4 trips each give 2.8, which prints
        ' 3, whereas adding their printed values would give 2. A parent with no matching
        ' sub-parent prints 0.
        For type_parent_mode_i = 1 To nbr_of_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                ' The accumulator is reset for each scenario, so one column's total never carries
                ' into the next.
                pipouf_dble = 0
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i)
                    End If
                Next type_sub_parent_i
                ligne_as_string = ligne_as_string & ";" & Math.Round(pipouf_dble)
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_parent_mode_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ' The mileage section repeats the trips layout: all-vehicle and pce totals, a matrix row,
        ' then sub-parent rows and their parent roll-up.
        ligne_as_string = "TOTAL MILEAGE (km)"
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "all vehicles"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & Math.Round(dist_totale_parcourue_en_km_TV(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "pce"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & Math.Round(dist_totale_parcourue_en_km_uvp(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "Matrix"
        objWriter.WriteLine(ligne_as_string)
        For scenario_i = 1 To nbre_de_scenarios
            ' Mileage per matrix isn't derived here; each scenario cell holds the fixed text "not
            ' calculated", which keeps the row's cell count equal to the others.
            ligne_as_string = ligne_as_string & ";not calculated"
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        objWriter.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";" & Math.Round(dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i))
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "PARENT"
        objWriter.WriteLine(ligne_as_string)
        ' This is the same roll-up as the trip-count PARENT section, applied to kilometres per
        ' sub-parent.
        For type_parent_mode_i = 1 To nbr_of_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i)
                    End If
                Next type_sub_parent_i
                ligne_as_string = ligne_as_string & ";" & Math.Round(pipouf_dble)
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_parent_mode_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "longueur_voies_reseau_en_m"
        For scenario_i = 1 To nbre_de_scenarios
            ' Lengths are held in km and written in metres. For example, 12.3456 km becomes
            ' 12345.6 and prints 12346.
            ligne_as_string = ligne_as_string & ";" & Math.Round(1000 * longueur_voies_reseau_en_km(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "par sub parent"
        objWriter.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' The network length open to each sub-parent is also converted from km to m before
                ' rounding.
                ligne_as_string = ligne_as_string & ";" & Math.Round(1000 * longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i))
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = "longueur de bande du reseau (en m)"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TOTAL TIME OF déplacement (en heure)"
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "PARENT"
        objWriter.WriteLine(ligne_as_string)
        ' Hours per parent are rounded after summing. Two sub-parents at 0.4 h each both print 0
        ' on their own rows, yet their parent total of 0.8 prints 1.
        For type_parent_mode_i = 1 To nbr_of_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i)
                    End If
                Next type_sub_parent_i
                ligne_as_string = ligne_as_string & ";" & Math.Round(pipouf_dble)
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_parent_mode_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        objWriter.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' Each sub-parent's hours are rounded on their own, so these rows need not add up
                ' to the parent rows above.
                ligne_as_string = ligne_as_string & ";" & Math.Round(temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i))
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TOTAL TIME OF déplacement (en seconde)"
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "PARENT"
        objWriter.WriteLine(ligne_as_string)
        ' This is the same parent roll-up over the time in seconds; its values come from a
        ' separate array, not from the hours multiplied by 3600.
        For type_parent_mode_i = 1 To nbr_of_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i)
                    End If
                Next type_sub_parent_i
                ligne_as_string = ligne_as_string & ";" & Math.Round(pipouf_dble)
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_parent_mode_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        objWriter.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";" & Math.Round(temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i))
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "temps moy d un trajet sur le réseau (en sec)"
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        objWriter.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' The trip count guards the division: with zero trips, or a negative count, the
                ' cell is left empty instead of showing the Infinity or NaN that Double division
                ' produces. For example, 3600 s over 48 trips gives 75 s.
                If nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) > 0 Then
                    ligne_as_string = ligne_as_string & ";" & Math.Round(temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) / nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i))
                Else
                    ligne_as_string = ligne_as_string & ";"
                End If
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "temps moy d un trajet sur le réseau (en min)"
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "AVERAGE MILEAGE OF A TRIP sur le réseau (en m)"
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "par sub parent"
        objWriter.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                If nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) > 0 Then
                    ' Kilometres are turned into metres before dividing by the trip count. For
                    ' example, 12.5 km over 50 trips gives 12500 / 50 = 250 m.
                    ligne_as_string = ligne_as_string & ";" & Math.Round(1000 * dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) / nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i))
                Else
                    ligne_as_string = ligne_as_string & ";"
                End If
            Next scenario_i
            objWriter.WriteLine(ligne_as_string)
        Next type_sub_parent_i

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
            ' The all-vehicle average follows the same empty-cell rule: it is 1000 times the total
            ' km divided by nbre_trajets_tv.
            If nbre_trajets_tv(scenario_i) > 0 Then
                ligne_as_string = ligne_as_string & ";" & Math.Round(1000 * dist_totale_parcourue_en_km_TV(scenario_i) / nbre_trajets_tv(scenario_i))
            Else
                ligne_as_string = ligne_as_string & ";"
            End If

        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
            If nbre_trajets_uvp(scenario_i) > 0 Then
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = ""
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "IK_voie"
        For scenario_i = 1 To nbre_de_scenarios
            ' IK_voie and IK_bande are written as already computed per scenario, rounded to whole
            ' numbers; nothing in this method derives them.
            ligne_as_string = ligne_as_string & ";" & Math.Round(IK_voie(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ligne_as_string = "IK_bande"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & Math.Round(IK_bande(scenario_i))
        Next scenario_i
        objWriter.WriteLine(ligne_as_string)

        ' Close flushes the buffered lines and releases the file, so the report may be incomplete
        ' on disk until this runs.
        objWriter.Close()
    End Sub

    ''' <summary>
    ''' Writes one line per link from 1 to row_max_link: the link's WKT geometry and id_qgis_link,
    ''' then four cells per scenario in the order flow, load %, loaded time in seconds and speed in
    ''' km/h. The numbers go through CInt, which rounds halves to even and throws OverflowException
    ''' for values outside the Integer range.
    ''' </summary>
    Public Sub Fichier_unique_csv_troncons_resultats_colonnes_debits_charge_tps_vitesses(ByVal fichier As String)

        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim objWriter As New System.IO.StreamWriter(fichier)

        ' Each header name carries the scenario number, network name and matrix horizon, as in
        ' Debit_2_R_H. The names follow the same order as the four cells written per scenario
        ' below.
        ligne_as_string = "WKT;row"
        For scenario_i = 1 To nbre_de_scenarios
            pipo_string = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";Debit" & pipo_string
            ligne_as_string = ligne_as_string & ";Ch" & pipo_string
            ligne_as_string = ligne_as_string & ";Tps_s" & pipo_string
            ligne_as_string = ligne_as_string & ";Vit_kmh" & pipo_string
        Next scenario_i

        objWriter.WriteLine(ligne_as_string)

        For i = 1 To row_max_link
            ' Because the separator is ';', the commas inside a WKT coordinate list stay within
            ' the first cell.
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
            For scenario_i = 1 To nbre_de_scenarios
                ' Flow is read from debits_uvp_link at second index 0. A zero or negative value
                ' leaves the cell empty, while the three cells after it always hold a number.
                If debits_uvp_link(scenario_i, 0, i) > 0 Then
                    ligne_as_string = ligne_as_string & ";" & CInt(debits_uvp_link(scenario_i, 0, i))
                Else
                    ligne_as_string = ligne_as_string & ";"
                End If
                ' Load is the flow as a percentage of capacity: a flow of 450 on a capacity of
                ' 1800 gives 450 * 100 / 1800 = 25. Virtual connectors, and links whose capacity
                ' isn't positive, print 0 instead, so the division never runs on a zero capacity.
                If Not link_1_fixe(i).est_connecteur_virtuel Then
                    pipotage_double_4 = debits_uvp_link(scenario_i, 0, i)
                    pipotage_double_4 = pipotage_double_4 * 100
                    If link_1_fixe(i).capacity > 0 Then
                        pipotage_double_4 = pipotage_double_4 / link_1_fixe(i).capacity
                    Else
                        pipotage_double_4 = 0
                    End If
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)

                ' Loaded travel time comes from the per-scenario link state in link_2_suite and is
                ' already in seconds; virtual connectors print 0.
                If Not link_1_fixe(i).est_connecteur_virtuel Then
                    pipotage_double_4 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)

                If Not link_1_fixe(i).est_connecteur_virtuel Then
                    ' Speed is stored in m/s, and multiplying by 3.6 converts it to km/h. For
                    ' example, 13.89 m/s becomes 50.004, which CInt prints as 50.
                    pipotage_double_4 = link_2_suite(scenario_i, i).vitesse_en_ms_en_charge
                    pipotage_double_4 = pipotage_double_4 * 3.6
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)
            Next scenario_i

            ' A link's line is written only after the cells of every scenario are appended. That
            ' gives 2 + 4 × nbre_de_scenarios cells, the same count as the header.
            objWriter.WriteLine(ligne_as_string)

        Next i

        ' Close flushes the remaining buffered link rows and releases the file for other readers.
        objWriter.Close()

    End Sub

End Class
