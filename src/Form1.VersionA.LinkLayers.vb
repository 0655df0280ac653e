' Writes semicolon-separated CSV files for QGIS from the link results of the current scenario,
' held in shared Form1 state. Each routine recreates its target file and writes a header. The
' first column is the link geometry as WKT, except in the symmetric matrix. It then writes one
' line per link or per arbo. All routines read scenario_i and the arrays link_1_fixe,
' link_2_suite, debits_tv_link, debits_uvp_link and debits_mode_veh_output_link, which must be
' filled before any call. They build lines in the shared ligne_as_string and reuse the scratch
' values pipo_int_2 and pipotage_double_4, so calls must not interleave with other code using
' them. Flows go through Math.Round, which sends halves to the even integer, and values not above
' zero are mostly written as empty cells.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.IO
Imports System.Math


Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Writes one line per link, virtual connectors included, with the all-vehicle flow, the car
    ''' and truck sums, the count to use and the gap between count and modelled flow for scenario_i.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_troncons_comptages(ByVal fichier As String)

        ' Any earlier export at this path is removed first, so the file holds only this run's
        ' lines.
        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        ' One writer per call, opened without append and with the default UTF-8 encoding.
        Dim OutputFile_str As New System.IO.StreamWriter(fichier)

        ' The header has eight columns, and data lines use the same semicolon separator and column
        ' order.
        ligne_as_string = "WKT;row"
        ligne_as_string = ligne_as_string + ";Debit_TV"
        ligne_as_string = ligne_as_string + ";Debit_VL"
        ligne_as_string = ligne_as_string + ";Debit_PL"
        ligne_as_string = ligne_as_string + ";comptages"
        ligne_as_string = ligne_as_string + ";comp_minus"
        ligne_as_string = ligne_as_string + ";comp_plus"
        OutputFile_str.WriteLine(ligne_as_string)

        ' Links are numbered from 1 to row_max_link, so slot 0 of link_1_fixe is never read.
        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string + ";" + CStr(link_1_fixe(i).id_qgis_link)

            ' Slot 0 of the second index of debits_tv_link is the one read by these whole-network
            ' exports. A flow of 1234.5 becomes 1234 (half to even) and 1234.6 becomes 1235. A
            ' zero or negative flow yields an empty cell.
            If debits_tv_link(scenario_i, 0, i) > 0 Then
                ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_tv_link(scenario_i, 0, i))))
            Else
                ligne_as_string = ligne_as_string + ";" + ""
            End If


            ' One column sums the sub-modes flagged parent_VL, then one sums the sub-modes flagged
            ' parent_PL. Each sub-mode flow is rounded before summing, and non-positive flows are
            ' left out.
            pipo_int_2 = 0
            ' Example: car sub-modes at 800.4 and 99.5 give 800 + 100 = 900, while a sum of 0
            ' leaves the cell empty.
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                    If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i) > 0 Then
                        pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i)))
                    End If
                End If
            Next
            If pipo_int_2 > 0 Then
                ligne_as_string = ligne_as_string + ";" + CStr(pipo_int_2)
            Else
                ligne_as_string = ligne_as_string + ";" + ""
            End If
            pipo_int_2 = 0
            ' This repeats the summing for truck sub-modes. The flags are tested independently, so
            ' a sub-mode flagged both parent_VL and parent_PL counts in both columns.
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                    If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i) > 0 Then
                        pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i)))
                    End If
                End If
            Next
            If pipo_int_2 > 0 Then
                ligne_as_string = ligne_as_string + ";" + CStr(pipo_int_2)
            Else
                ligne_as_string = ligne_as_string + ";" + ""
            End If


            ' Whether a count exists is decided from scenario 1's record in link_2_suite, whatever
            ' scenario_i is, and that scenario 1 value is what is written.
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                ligne_as_string = ligne_as_string + ";" + CStr(link_2_suite(1, i).comptages_a_utiliser)
            Else
                ligne_as_string = ligne_as_string + ";" + ""
            End If



            ' The two gap columns are appended only when that count exists; otherwise the line
            ' ends after comptages. The gap is the scenario_i count minus the modelled TV flow. A
            ' count of 1200 against a flow of 1350.4 gives -150.4, written as 150 in comp_minus.
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                pipotage_double_4 = link_2_suite(scenario_i, i).comptages_a_utiliser
                pipotage_double_4 = pipotage_double_4 - CDbl(debits_tv_link(scenario_i, 0, i))
                ' Only a count below the flow fills comp_minus, and an exact match leaves both gap
                ' cells empty.
                If pipotage_double_4 < 0 Then
                    pipotage_double_4 = -1 * pipotage_double_4
                    ligne_as_string = ligne_as_string + ";" + CStr(System.Math.Round(pipotage_double_4))
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If
            End If

            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                ' The gap is recomputed because the previous block may have negated
                ' pipotage_double_4. A count of 1200 against a flow of 1000 gives 200 in
                ' comp_plus.
                pipotage_double_4 = link_2_suite(scenario_i, i).comptages_a_utiliser
                pipotage_double_4 = pipotage_double_4 - CDbl(debits_tv_link(scenario_i, 0, i))
                If pipotage_double_4 > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(System.Math.Round(pipotage_double_4))
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If
            End If


            ' Every link gets a line, even when all its numeric cells are empty.
            OutputFile_str.WriteLine(ligne_as_string)
        Next i

        ' Closing flushes the buffered lines to disk.
        OutputFile_str.Close()
    End Sub

    ''' <summary>
    ''' Writes one line per real link with these columns: total and PCE flows, per-class sums, one
    ''' column per sub-mode, load in percent of capacity and truck share.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(ByVal fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)

        ligne_as_string = "WKT;row"
        ligne_as_string = ligne_as_string + ";Flow_TV_all"
        ligne_as_string = ligne_as_string + ";Flow_uvp_pce"
        ligne_as_string = ligne_as_string + ";Class_car"
        ligne_as_string = ligne_as_string + ";Class_truck"
        ligne_as_string = ligne_as_string + ";Class_bus"
        ligne_as_string = ligne_as_string + ";Class_ped"
        ' One Mat_ column per sub-mode in index order. The data loop further down walks the same
        ' order, so cells line up with these headers.
        For submode_base_bis = 1 To nbr_of_sub_parent_modes
            ligne_as_string = ligne_as_string + ";Mat_" + type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
        Next
        ligne_as_string = ligne_as_string + ";Charge_uvp_pce"
        ligne_as_string = ligne_as_string + ";pc_truck"
        OutputFile_str.WriteLine(ligne_as_string)


        For row_link_i = 1 To row_max_link
            ' Virtual connectors get no line at all in this file.
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then

                ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
                ligne_as_string = ligne_as_string + ";" + CStr(link_1_fixe(row_link_i).id_qgis_link)

                If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_tv_link(scenario_i, 0, row_link_i))))
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If

                ' The TV cell's rule applies here to the PCE flow in debits_uvp_link.
                If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_uvp_link(scenario_i, 0, row_link_i))))
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If


                ' la bagnole VL
                pipo_int_2 = 0
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_VL Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i)))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(pipo_int_2)
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If



                ' le truck
                pipo_int_2 = 0
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i)))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(pipo_int_2)
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If

                ' le bus
                pipo_int_2 = 0
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    ' The bus column sums sub-modes flagged parent_TC, with the same rounding and
                    ' positivity rules as the car and truck columns.
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_TC Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i)))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(pipo_int_2)
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If

                ' le pedestrian
                pipo_int_2 = 0
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    ' The pedestrian column sums sub-modes flagged parent_MaP, with the same
                    ' rules.
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_MaP Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i)))
                        End If
                    End If
                Next
                If pipo_int_2 > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(pipo_int_2)
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If


                ' One cell per sub-mode with no class filter, matching the Mat_ headers: a rounded
                ' positive flow or an empty cell.
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                        ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))))
                    Else
                        ligne_as_string = ligne_as_string + ";" + ""
                    End If
                Next

                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    ' Load is PCE flow times 100 divided by capacity, so 900 PCE on a link with
                    ' capacity 1800 gives 50. A capacity of zero or less sets it to 0, which the
                    ' next test writes as an empty cell.
                    pipotage_double_4 = debits_uvp_link(scenario_i, 0, row_link_i)
                    pipotage_double_4 = pipotage_double_4 * 100
                    If link_1_fixe(row_link_i).capacity > 0 Then
                        pipotage_double_4 = pipotage_double_4 / link_1_fixe(row_link_i).capacity
                    Else
                        pipotage_double_4 = 0
                    End If
                Else
                    pipotage_double_4 = 0
                End If

                ' The test is on the unrounded load, so a load of 0.3 passes and is written as 0.
                If pipotage_double_4 > 0 Then
                    ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(pipotage_double_4)))
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If

                ' pourcentage de PL dans le debit TV
                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    ' Truck share recomputes the parent_PL sum and divides it by the unrounded TV
                    ' flow. 90 trucks in a TV flow of 1200 gives 7.5, rounded to 8 and written as
                    ' "8 %".
                    pipo_int_2 = 0
                    For submode_base_bis = 1 To nbr_of_sub_parent_modes
                        If type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL Then
                            If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                                pipo_int_2 = pipo_int_2 + CInt(Math.Round(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i)))
                            End If
                        End If
                    Next
                    If pipo_int_2 > 0 Then
                        pipotage_double_4 = pipo_int_2
                        pipotage_double_4 = pipotage_double_4 * 100
                        ' If trucks are present but the TV flow is zero or negative, the share is
                        ' written as a fixed "100 %" instead of dividing.
                        If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then
                            pipotage_double_4 = pipotage_double_4 / debits_tv_link(scenario_i, 0, row_link_i)
                            ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(pipotage_double_4))) + " %"
                        Else
                            ligne_as_string = ligne_as_string + ";" + "100 %"
                        End If

                    Else
                        ligne_as_string = ligne_as_string + ";" + ""
                    End If
                Else
                    ligne_as_string = ligne_as_string + ";" + ""
                End If

                ' Only real links reach this write, so the file has one line per non-virtual link
                ' plus the header.
                OutputFile_str.WriteLine(ligne_as_string)

            End If

        Next row_link_i

        OutputFile_str.Close()
    End Sub

    ''' <summary>
    ''' Writes one line per link with the loaded speed in two forms and the TV and PCE flows of
    ''' scenario_i.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_troncons_resultats_vitesses(ByVal fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)

        ligne_as_string = "WKT;row"
        ' vitesse holds the bare number, and v_km_h holds the same number as text with a km/h
        ' suffix.
        ligne_as_string = ligne_as_string + ";vitesse"
        ligne_as_string = ligne_as_string + ";v_km_h"
        ligne_as_string = ligne_as_string + ";Debit_TV"
        ligne_as_string = ligne_as_string + ";Debit_uvp"
        OutputFile_str.WriteLine(ligne_as_string)

        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string + ";" + CStr(link_1_fixe(i).id_qgis_link)
            ' Speed is shown only for real links open to car and truck traffic in this scenario.
            ' Otherwise both speed cells are empty, but the flow cells are still written.
            If link_1_fixe(i).est_connecteur_virtuel = False And link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Speed is stored in m/s and multiplied by 3.6, so 13.89 m/s gives 50.004, written
                ' as 50.
                ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6)))
                ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6))) + "km/h"
            Else
                ligne_as_string = ligne_as_string + ";" + ""
                ligne_as_string = ligne_as_string + ";" + ""

            End If
            If debits_tv_link(scenario_i, 0, i) > 0 Then
                ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_tv_link(scenario_i, 0, i))))
            Else
                ligne_as_string = ligne_as_string + ";" + ""
            End If
            If debits_uvp_link(scenario_i, 0, i) > 0 Then
                ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_uvp_link(scenario_i, 0, i))))
            Else
                ligne_as_string = ligne_as_string + ";" + ""
            End If
            OutputFile_str.WriteLine(ligne_as_string)
        Next i

        OutputFile_str.Close()
    End Sub

    ''' <summary>
    ''' Writes the flow of one vehicle type for one arbo, keeping only links that carry some flow in
    ''' it. The arbo argument selects the slot in the flow arrays, and row_link_de_l_arbo gives the
    ''' arbo's own link.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_troncons_arbo_TV_VL_PL_si_non_nul(ByVal fichier As String, ByVal arbo As Integer, ByVal mon_type_de_veh As Integer)

        ' The old file is deleted before the test below, so an arbo without flow leaves no file at
        ' this path.
        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        ' The file is created only when the arbo's own link carries a TV flow above zero in this
        ' arbo.
        If debits_tv_link(scenario_i, arbo, row_link_de_l_arbo(arbo)) > 0 Then

            Dim OutputFile_str As New System.IO.StreamWriter(fichier)

            ligne_as_string = "WKT;row"
            ligne_as_string = ligne_as_string + ";Debit"
            OutputFile_str.WriteLine(ligne_as_string)

            For i = 1 To row_max_link
                ' A link is kept when sub-mode 1 or 2, the TV flow or the PCE flow is positive in
                ' this arbo, whatever mon_type_de_veh is. A kept link can therefore have an empty
                ' Debit cell.
                If debits_mode_veh_output_link(1, scenario_i, arbo, i) > 0 _
                    Or debits_mode_veh_output_link(2, scenario_i, arbo, i) > 0 _
                    Or debits_tv_link(scenario_i, arbo, i) > 0 _
                    Or debits_uvp_link(scenario_i, arbo, i) > 0 Then

                    ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
                    ligne_as_string = ligne_as_string + ";" + CStr(link_1_fixe(i).id_qgis_link)

                    ' Only the requested type's flow is written, rounded, or left empty when not
                    ' above zero.
                    If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, arbo, i) > 0 Then
                        ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, arbo, i))))
                    Else
                        ligne_as_string = ligne_as_string + ";" + ""
                    End If
                    OutputFile_str.WriteLine(ligne_as_string)
                End If
            Next i

            OutputFile_str.Close()
        End If

    End Sub

    ''' <summary>
    ''' Writes a square table over all arbos. The cell in row i and column j is the requested type's
    ''' flow for arbo i on the link of arbo j.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_matrice_symetrique_arbo_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)

        ' Header and row labels are the row_du_link of each arbo's link in arbo order, so one
        ' order runs both down the first column and across the header.
        ligne_as_string = "Link"
        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string = ligne_as_string + ";" + CStr(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link)
        Next row_arbo_i
        OutputFile_str.WriteLine(ligne_as_string)

        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string = CStr(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link)
            For row_arbo_j = 1 To nombre_d_arbo
                ' Every cell is written as a rounded integer, including zero and negatives. The
                ' diagonal is each arbo's flow on its own link, and three arbos give four lines of
                ' four fields.
                ligne_as_string = ligne_as_string + ";" + CStr(CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))))
            Next row_arbo_j
            OutputFile_str.WriteLine(ligne_as_string)
        Next row_arbo_i
        OutputFile_str.Close()
    End Sub

    ''' <summary>
    ''' Builds the same arbo-by-arbo table as the symmetric matrix, adding a WKT column to each row.
    ''' Cells whose rounded flow is not above zero are left empty.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)

        ligne_as_string = "WKT;Link"
        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string = ligne_as_string + ";arb_" + CStr(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link)
        Next row_arbo_i
        OutputFile_str.WriteLine(ligne_as_string)

        For row_arbo_i = 1 To nombre_d_arbo
            ' The WKT is taken from link_1_fixe at the index given by row_du_link of the arbo's
            ' link, and the next column labels the row with that same value.
            ligne_as_string = link_1_fixe(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link).link_wkt_troncon_str
            ligne_as_string = ligne_as_string + ";" + CStr(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link)
            For row_arbo_j = 1 To nombre_d_arbo
                ' The separator goes in before the test, so every row keeps one field per arbo
                ' even when cells are empty.
                ligne_as_string = ligne_as_string + ";"
                ' The test is on the rounded value, so a flow of 0.4 rounds to 0 and leaves the
                ' cell empty.
                If CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))) > 0 Then
                    ligne_as_string = ligne_as_string + CStr(CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))))
                End If
            Next row_arbo_j
            OutputFile_str.WriteLine(ligne_as_string)
        Next row_arbo_i
        OutputFile_str.Close()
    End Sub

    ''' <summary>
    ''' Writes one line per link. A line whose link roots an arbo also gets one cell per existing
    ''' zone: that arbo's flow of the requested type on the link arriving at the zone's node.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_vers_zone_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT;Link"
        ' One column per existing zone, labelled with the zone's node id. Non-existing zones are
        ' skipped here and in the data loop, so the columns line up.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                ligne_as_string = ligne_as_string + ";zone_" + CStr(noeud_id_de_la_zone_row_zone(row_zone_depart))
            End If
        Next row_zone_depart

        OutputFile_str.WriteLine(ligne_as_string)
        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ' Links that root no arbo get only WKT and link index. A link rooting two arbos gets
            ' two full blocks of zone cells, one per arbo.
            ligne_as_string = ligne_as_string + ";" + CStr(row_link_i)
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row(row_zone_arrivee) = True Then
                            ' All links are scanned, and the last one whose arrival node is the
                            ' zone's node is stored in zone().row_troncon_arrivant, which persists
                            ' after the call. If no link arrives there, the field keeps whatever
                            ' it held before. The scan is repeated for every arbo and zone.
                            For row_link_k = 1 To row_max_link
                                If noeud_row_arrivee_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then
                                    zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                End If
                            Next row_link_k
                            ligne_as_string = ligne_as_string + ";"
                            If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                ligne_as_string = ligne_as_string + CStr(CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant))))
                            End If
                        End If
                    Next row_zone_arrivee
                End If
            Next row_arbo_j
            OutputFile_str.WriteLine(ligne_as_string)
        Next row_link_i

        OutputFile_str.Close()
    End Sub

    ''' <summary>
    ''' Mirrors the link-to-zone table using the link leaving each zone's node. That link is found
    ''' by the same last-match scan and stored in zone().row_troncon_partant.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_zone_vers_troncon_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT;Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                ligne_as_string = ligne_as_string + ";zone_" + CStr(noeud_id_de_la_zone_row_zone(row_zone_depart))
            End If
        Next row_zone_depart

        OutputFile_str.WriteLine(ligne_as_string)
        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string + ";" + CStr(row_link_i)
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) = True Then
                            For row_link_k = 1 To row_max_link
                                If noeud_row_depart_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                    zone(row_zone_depart).row_troncon_partant = row_link_k
                                End If
                            Next row_link_k
                            ligne_as_string = ligne_as_string + ";"
                            ' The cell stays empty when that flow is not above zero, but the
                            ' separator is already written, so the column still exists.
                            If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant) > 0 Then
                                ligne_as_string = ligne_as_string + CStr(CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant))))
                            End If
                        End If
                    Next row_zone_depart
                End If
            Next row_arbo_j
            OutputFile_str.WriteLine(ligne_as_string)
        Next row_link_i

        OutputFile_str.Close()

    End Sub

    ''' <summary>
    ''' Combines the two previous tables. For each existing zone, the cell adds the rounded flow on
    ''' the link leaving the zone's node to the rounded flow on the link entering it, for the arbo
    ''' rooted at the line's link.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_zone_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If System.IO.File.Exists(fichier) = True Then
            IO.File.Delete(fichier)
        End If

        Dim OutputFile_str As New System.IO.StreamWriter(fichier)

        ligne_as_string = "WKT;Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                ligne_as_string = ligne_as_string + ";zone_" + CStr(noeud_id_de_la_zone_row_zone(row_zone_depart))
            End If
        Next row_zone_depart
        OutputFile_str.WriteLine(ligne_as_string)


        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string + ";" + CStr(row_link_i)
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row(row_zone_depart) = True Then
                            ' Departure and arrival zones are the same zone, so a single scan
                            ' finds both the leaving and the entering link of that zone's node.
                            row_zone_arrivee = row_zone_depart
                            If zone_existe_row(row_zone_arrivee) = True Then
                                ' Each match overwrites the stored row, so when several links
                                ' leave or enter, only the highest-numbered one is used.
                                For row_link_k = 1 To row_max_link
                                    If noeud_row_depart_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                        zone(row_zone_depart).row_troncon_partant = row_link_k
                                    End If
                                    If noeud_row_arrivee_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then
                                        zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                    End If
                                Next row_link_k
                                ' Each part is rounded on its own before adding, so 40.6 leaving
                                ' and 12.2 entering give 41 + 12 = 53. Non-positive parts add
                                ' nothing, and a total of 0 leaves the cell empty.
                                valeur_int = 0
                                ligne_as_string = ligne_as_string + ";"
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant) > 0 Then
                                    valeur_int = CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant)))
                                End If
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                    valeur_int = valeur_int + CInt(Math.Round(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant)))
                                End If
                                If valeur_int > 0 Then
                                    ligne_as_string = ligne_as_string + CStr(valeur_int)
                                End If
                            End If
                        End If

                    Next row_zone_depart
                End If

            Next row_arbo_j
            ' Every link gets a line, including links that root no arbo; those carry only WKT and
            ' link index.
            OutputFile_str.WriteLine(ligne_as_string)
        Next row_link_i

        OutputFile_str.Close()

    End Sub

End Class
