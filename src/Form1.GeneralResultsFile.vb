' Writes a plain-text, delimited summary of results for every scenario, with one column per
' scenario and one labelled row per indicator. It covers trip counts, total mileage, network lane
' length, total travel time in hours and seconds, average trip time and distance, and the IK
' indicators. Every value is read from form-level arrays indexed from 1 to nbre_de_scenarios, so
' those arrays must be filled before this is called. The row buffer, the accumulator and the loop
' counters are not declared here, so they are shared form state that this method overwrites on
' each call. Parent rows are computed here by summing the sub-parent rows whose row_parent points
' to that parent.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub Fichier_txt_csv_resultats_generaux(ByVal fichier As String)

        ' The old file is removed before the writer is opened, so the output only ever holds the
        ' rows written by this call.
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        ' Every row goes through this one writer, opened on the path given by the caller; nothing
        ' reaches disk reliably until Close flushes it at the end.
        Dim fich As New StreamWriter(fichier)

        ' The header row starts with an empty first cell so that each scenario title sits above
        ' the value column of the rows below, which begin with a label. With two scenarios and
        ' separator S, the header reads
        ' S_sce_1_res_<net1>_mat_<hor1>S_sce_2_res_<net2>_mat_<hor2>.
        ligne_as_string = ""
        For scenario_i = 1 To nbre_de_scenarios
            ' Each column title combines the scenario index, that scenario's network name and its
            ' matrix horizon name, so the titles of two scenarios differ at least by their index.
            pipo_string = "_sce_" & scenario_i & "_res_" & reseau_nom(scenario_i) & "_mat_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & pipo_string
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        ' Empty rows only separate sections visually; a section title is a single-cell row.
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "TRIPS - NUMBER"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "all trips"
        For scenario_i = 1 To nbre_de_scenarios
            ' Math.Round without a digit count rounds a Double to a whole number with midpoints
            ' going to the even neighbour. For example, 12.5 trips prints 12 and 13.5 prints 14,
            ' so the value appended carries no decimals.
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(nbre_trajets_all(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "all vehicles"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(nbre_trajets_tv(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "pce"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(nbre_trajets_uvp(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "Matrix"
        fich.WriteLine(ligne_as_string)
        ' One row per input trip matrix actually used, from 1 to
        ' row_max_matrices_trips_input_utilisees. This array is indexed (scenario, matrix), while
        ' the sub-parent arrays below are indexed (sub-parent, scenario), so keep the argument
        ' order when editing.
        For row_veh_matrice_trips_i = 1 To row_max_matrices_trips_input_utilisees
            ligne_as_string = type_input_trips_mode(row_veh_matrice_trips_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(somme_matrice_input_zones_autorisees(scenario_i, row_veh_matrice_trips_i))
            Next
            fich.WriteLine(ligne_as_string)
        Next

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "Sub_parent - Autorization"
        fich.WriteLine(ligne_as_string)
        ' One row per sub-parent mode. Each cell is that mode's trip count in the given scenario,
        ' taken from nbre_trajets_pour_sub_parent_veh.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i))
            Next
            fich.WriteLine(ligne_as_string)
        Next

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PARENT"
        fich.WriteLine(ligne_as_string)
        ' For each parent and scenario, the accumulator is reset and then collects every
        ' sub-parent whose row_parent equals this parent's index. A parent with no matching
        ' sub-parent prints 0.
        For type_parent_mode_i = 1 To row_max_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i)
                    End If
                Next
                ' Rounding is applied to the sum, not to each child. Two children at 1.4 each
                ' print 1 and 1 in the sub-parent rows but 3 here (2.8 rounded), so parent rows
                ' need not equal the sum of the printed child rows.
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(pipouf_dble)
            Next
            fich.WriteLine(ligne_as_string)
        Next

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "TOTAL MILEAGE (km)"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "all vehicles"
        For scenario_i = 1 To nbre_de_scenarios
            ' Mileage cells are rounded kilometres, using the same midpoint-to-even rounding as
            ' the trip counts.
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(dist_totale_parcourue_en_km_TV(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "pce"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(dist_totale_parcourue_en_km_uvp(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "Matrix"
        fich.WriteLine(ligne_as_string)
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & "not calculated"
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        fich.WriteLine(ligne_as_string)
        ' Per sub-parent mileage. The same array is re-aggregated by parent just below, so the
        ' parent rows depend on row_parent being set for each sub-parent.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i))
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PARENT"
        fich.WriteLine(ligne_as_string)
        ' The parent mileage uses the same reset-then-filter summation as the parent trip rows,
        ' here over dist_totale_parcourue_en_km_par_sub_parent.
        For type_parent_mode_i = 1 To row_max_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i)
                    End If
                Next
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(pipouf_dble)
            Next
            fich.WriteLine(ligne_as_string)
        Next

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "longueur_voies_reseau_en_m"
        For scenario_i = 1 To nbre_de_scenarios
            ' Lane length is stored in kilometres and printed in metres. Multiplying before
            ' rounding keeps metre precision: 2.3456 km becomes 2345.6, which prints 2346.
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(1000 * longueur_voies_reseau_en_km(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        fich.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' Lane length open to each sub-parent mode, converted to metres the same way as
                ' the total above.
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(1000 * longueur_voies_reseau_ouvertes_au_sub_parent_en_km(type_sub_parent_i, scenario_i))
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = "longueur de bande du reseau (en m)"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "TOTAL TIME OF déplacement (en heure)"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "PARENT"
        fich.WriteLine(ligne_as_string)
        ' Parent totals of travel time in hours, summed from the sub-parent hour values and
        ' rounded once per cell. Short totals can print 0: 0.4 h rounds to 0.
        For type_parent_mode_i = 1 To row_max_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i)
                    End If
                Next
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(pipouf_dble)
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "par sub parent"
        fich.WriteLine(ligne_as_string)
        ' Per sub-parent total time in hours. The same data in seconds follows in a later section,
        ' so both must be kept consistent when either source array changes.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(temps_total_trajets_par_sub_parent_en_h(type_sub_parent_i, scenario_i))
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "TOTAL TIME OF déplacement (en seconde)"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PARENT"
        fich.WriteLine(ligne_as_string)
        ' The parent totals of travel time in seconds repeat the hour logic over
        ' temps_total_trajets_par_sub_parent_en_s. Because rounding is to whole seconds here,
        ' these cells keep far more detail than the hour rows.
        For type_parent_mode_i = 1 To row_max_parent_type_modes
            ligne_as_string = type_parent_mode(type_parent_mode_i).name_x
            For scenario_i = 1 To nbre_de_scenarios
                pipouf_dble = 0
                For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = type_parent_mode_i Then
                        pipouf_dble += temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i)
                    End If
                Next
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(pipouf_dble)
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        fich.WriteLine(ligne_as_string)
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i))
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en sec)"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = "par sub parent"
        fich.WriteLine(ligne_as_string)
        ' The average time per trip is the total seconds divided by the trip count for the same
        ' sub-parent and scenario. For example, 3600 s over 40 trips prints 90.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' The division is only done when the trip count is positive. Otherwise the cell is
                ' written empty, with a separator followed by nothing, so later scenario columns
                ' stay aligned instead of receiving a division by zero result.
                If nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(temps_total_trajets_par_sub_parent_en_s(type_sub_parent_i, scenario_i) / nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i))
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en min)"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "AVERAGE MILEAGE OF A TRIP sur le réseau (en m)"
        fich.WriteLine(ligne_as_string)
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "par sub parent"
        fich.WriteLine(ligne_as_string)
        ' The average distance per trip in metres is 1000 times the kilometres divided by the trip
        ' count. For example, 12.5 km over 5 trips gives 12500 / 5 = 2500.
        For type_sub_parent_i = 1 To row_max_of_sub_parent_modes
            ligne_as_string = type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string
            For scenario_i = 1 To nbre_de_scenarios
                ' A zero or negative trip count leaves the cell blank, as in the time averages
                ' above, which keeps one cell per scenario on the row.
                If nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i) > 0 Then
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(1000 * dist_totale_parcourue_en_km_par_sub_parent(type_sub_parent_i, scenario_i) / nbre_trajets_pour_sub_parent_veh(type_sub_parent_i, scenario_i))
                Else
                    ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
                End If
            Next
            fich.WriteLine(ligne_as_string)
        Next
        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "TV"
        For scenario_i = 1 To nbre_de_scenarios
            ' The all-vehicles average distance uses the all-vehicles trip count and distance. For
            ' example, 300 km over 1200 trips gives 300000 / 1200 = 250 m.
            If nbre_trajets_tv(scenario_i) > 0 Then
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(1000 * dist_totale_parcourue_en_km_TV(scenario_i) / nbre_trajets_tv(scenario_i))
            Else
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
            End If
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "UVP"
        For scenario_i = 1 To nbre_de_scenarios
            If nbre_trajets_uvp(scenario_i) > 0 Then
            Else
                ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & ""
            End If
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "VL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "PL"
        For scenario_i = 1 To nbre_de_scenarios
        Next
        fich.WriteLine(ligne_as_string)

        ligne_as_string = ""
        fich.WriteLine(ligne_as_string)
        ' The IK_voie and IK_bande values are printed as rounded whole numbers per scenario. They
        ' are read as they stand from their arrays, with no conversion applied here.
        ligne_as_string = "IK_voie"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(IK_voie(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)
        ligne_as_string = "IK_bande"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & car_separateur_colonne_csv_output_files & Math.Round(IK_bande(scenario_i))
        Next
        fich.WriteLine(ligne_as_string)


        ' Closing the writer flushes the buffered rows to the file and releases it, so the file is
        ' complete only after this line runs.
        fich.Close()

    End Sub


End Class
