' Validates a two-dimensional string parameters array, then loads language, speed unit and input
' file paths from it, and logs counts of loaded items. Each value is addressed as
' var_array_parameters_string(ligne_0_du_tab + offset, multiple_col), where ligne_0_du_tab is the
' base row of a block and multiple_col is the column; both are shared form fields that every
' method here overwrites before use. The check routine never stops at the first error: each bad
' cell raises a non-critical warning and clears parameters_checked_and_ok_bool. A few invalid
' cells are overwritten with defaults. Charge_lang_et_speed and
' Charge_les_variables_des_noms_de_fichiers_input_csv_fait read the same rows, so running the
' check first lets them see only the values it accepted or repaired.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Runtime.InteropServices.Marshal

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '--------------------------------------------------------------------------------------------------------------
    '            debut des  constantes
    '--------------------------------------------------------------------------------------------------------------

    '--------------------------------------------------------------------------------------------------------------
    '            debut des  Variables
    '--------------------------------------------------------------------------------------------------------------

    '--------------------------------------------------------------------------------------------------------------
    '            Debut des  PROGRAMMES
    '--------------------------------------------------------------------------------------------------------------

    Public Sub Programme_Part_4_de_7_Verif_les_formats_des_donnees_du_parameters_array_sans_creer_d_erreur()

        ' The flag starts True, and every failing check below only sets it to False, so at the end
        ' it is the AND of all checks; nothing in this routine sets it back to True.
        parameters_checked_and_ok_bool = True

        ' Block base 1, so this reads row 2, column 2, the language code. A non-empty value
        ' outside the integers 1..2 is replaced in place by "1"; an empty cell is left empty and
        ' raises no warning. Charge_lang_et_speed later maps "1" and "2" to the two language radio
        ' buttons.
        ligne_0_du_tab = 1
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 1, multiple_col)
        If Cell_pas_vide(cell_string) Then
            If Cell_est_integer_entre_bornes_incluses(cell_string, 1, 2) = False Then
                var_array_parameters_string(ligne_0_du_tab + 1, multiple_col) = "1"
            End If
        End If
        ' Row 3, column 2 is the speed unit flag, 0 or 1. As for the language, a bad non-empty
        ' value is silently rewritten to "1", which Charge_lang_et_speed turns into
        ' speed_in_kph_unit = True.
        ligne_0_du_tab = 1
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 2, multiple_col)
        If Cell_pas_vide(cell_string) Then
            If Cell_est_integer_entre_bornes_incluses(cell_string, 0, 1) = False Then
                multiple_col = 2
                var_array_parameters_string(ligne_0_du_tab + 2, multiple_col) = "1"
            End If
        End If
        ' Block base 4: rows 10, 12, 14, 19 and 21 in column 2 hold paths relative to
        ' folder_de_l_application_et_folder_root, joined with a backslash. For example,
        ' "net.geojson" is checked as root + "\net.geojson". Row 10, the network file, is
        ' required: both an empty cell and a missing file fail.
        ligne_0_du_tab = 4
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 6, multiple_col)
        If Cell_pas_vide(cell_string) Then
            If Not File.Exists(folder_de_l_application_et_folder_root + "\" + cell_string) Then
                Proc_warning_non_critical_without_termination("Invalid file " + cell_string)
                parameters_checked_and_ok_bool = False
            End If
        Else
            Proc_warning_non_critical_without_termination("No network file specified")
            parameters_checked_and_ok_bool = False
        End If

        ' Row 12 holds the zones file; like the network file it is required and must exist.
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 8, multiple_col)
        If Cell_pas_vide(cell_string) Then
            If Not File.Exists(folder_de_l_application_et_folder_root + "\" + cell_string) Then
                Proc_warning_non_critical_without_termination("Invalid file : " + cell_string)
                parameters_checked_and_ok_bool = False
            End If
        Else
            Proc_warning_non_critical_without_termination("No zones file specified")
            parameters_checked_and_ok_bool = False
        End If

        ' Row 14 is optional. A non-empty value sets avec_pole_d_echange to True. A missing file
        ' only produces a warning and leaves the overall flag untouched, unlike the other paths.
        ' An empty cell turns the option off.
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 10, multiple_col)
        If Cell_pas_vide(cell_string) Then
            avec_pole_d_echange = True
            If Not File.Exists(folder_de_l_application_et_folder_root + "\" + cell_string) Then
                Proc_warning_non_critical_without_termination("Invalid file : " + cell_string)
            End If
        Else
            avec_pole_d_echange = False
        End If

        ' Row 19 must name an existing directory rather than a file, so Directory.Exists is used
        ' here; an empty cell also fails.
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 15, multiple_col)
        If Cell_pas_vide(cell_string) Then
            If Not System.IO.Directory.Exists(folder_de_l_application_et_folder_root + "\" + cell_string) Then
                Proc_warning_non_critical_without_termination("Invalid folder : " + cell_string)
                parameters_checked_and_ok_bool = False
            End If
        Else
            Proc_warning_non_critical_without_termination("No trip matrices folder specified")
            parameters_checked_and_ok_bool = False
        End If

        ' Row 21 is the results folder, checked the same way as row 19; it is required and must
        ' already exist.
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 17, multiple_col)
        If Cell_pas_vide(cell_string) Then
            If Not System.IO.Directory.Exists(folder_de_l_application_et_folder_root + "\" + cell_string) Then
                Proc_warning_non_critical_without_termination("Invalid folder : " + cell_string)
                parameters_checked_and_ok_bool = False
            End If
        Else
            Proc_warning_non_critical_without_termination("No Result folder specified")
            parameters_checked_and_ok_bool = False
        End If




        ' Block base 26: row 31 holds the time period, which must be an integer from 1 to 4. There
        ' is no exemption for an empty cell here, unlike the optional fields further down.
        ligne_0_du_tab = 26
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 5, multiple_col)
        If Cell_est_integer_entre_bornes_incluses(cell_string, 1, 4) = False Then
            Proc_warning_non_critical_without_termination("Invalid Time Period in the ""Scenarios"" Tab")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        ' Row 40 accepts an empty cell or an integer from 0 to 2. The empty then-branch means
        ' "valid"; only the Else branch reports.
        cell_string = var_array_parameters_string(ligne_0_du_tab + 14, multiple_col)
        If cell_string = "" Or Cell_est_integer_entre_bornes_incluses(cell_string, 0, 2) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid Arborescence Choice in the ""Scenarios"" Tab")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        ' Row 41 is compared as exact text, so only "", "0" or "1" pass; " 1" or "01" are rejected
        ' even though they read as numbers.
        cell_string = var_array_parameters_string(ligne_0_du_tab + 15, multiple_col)
        If cell_string = "" Or cell_string = "0" Or cell_string = "1" Then

        Else
            Proc_warning_non_critical_without_termination("Invalid Matrix Calibration Choice in the ""Scenarios"" Tab")
            parameters_checked_and_ok_bool = False
        End If

        ' One row per possible scenario: row = 26 + 103 + m, so m = 1 reads row 130 and the last
        ' row is 129 + nombre_max_de_scenarios_const. Every row is checked, used or not, which is
        ' why each test accepts an empty cell. Each bad cell adds its own warning, so the same
        ' message can appear several times.
        For m = 1 To nombre_max_de_scenarios_const
            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab + 103 + m, multiple_col)
            If cell_string = "" Or cell_string = "0" Or cell_string = "1" Then

            Else
                Proc_warning_non_critical_without_termination("Invalid scenario definition in the ""Scenarios"" Tab")
                parameters_checked_and_ok_bool = False
            End If
            multiple_col = 4
            cell_string = var_array_parameters_string(ligne_0_du_tab + 103 + m, multiple_col)
            ' Column 4 must be empty or an integer from 1 up to nombre_max_de_reseaux_const, so
            ' the upper bound follows that constant rather than a fixed number.
            If cell_string = "" Or Cell_est_integer_entre_bornes_incluses(cell_string, 1, nombre_max_de_reseaux_const) Then

            Else
                Proc_warning_non_critical_without_termination("Invalid Scenario Number in the ""Scenarios"" Tab")
                parameters_checked_and_ok_bool = False
            End If
            multiple_col = 5
            cell_string = var_array_parameters_string(ligne_0_du_tab + 103 + m, multiple_col)
            ' Column 5 must be empty or an integer from 1 to 42.
            If cell_string = "" Or Cell_est_integer_entre_bornes_incluses(cell_string, 1, 42) Then

            Else
                Proc_warning_non_critical_without_termination("Invalid Matrix Number in the ""Scenarios"" Tab")
                parameters_checked_and_ok_bool = False
            End If
            ' Column 3 is checked after columns 4 and 5, but the order has no effect because each
            ' test only reads its own cell.
            multiple_col = 3
            cell_string = var_array_parameters_string(ligne_0_du_tab + 103 + m, multiple_col)
            If cell_string = "" Or cell_string = "0" Or cell_string = "1" Then

            Else
                Proc_warning_non_critical_without_termination("Invalid Comparison Scenario Choice in the ""Scenarios"" Tab")
                parameters_checked_and_ok_bool = False
            End If
        Next m

        ligne_0_du_tab = 171
        For type_parent_mode_i = 1 To 6
            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab + 5 + type_parent_mode_i, multiple_col)
        Next type_parent_mode_i

        ' The sub-class block starts at premiere_ligne_du_sub_tab_sub_class and covers rows base +
        ' 8 to base + 16. Only rows whose column 2 is non-empty are checked, so blank rows are
        ' skipped without warnings.
        ligne_0_du_tab = premiere_ligne_du_sub_tab_sub_class
        ' row_max_of_sub_parent_modes is reset to 0 here.
        ' Programme_Part_5b_affiche_les_log_des_variables_chargees later prints this field as the
        ' sub parent type count.
        row_max_of_sub_parent_modes = 0
        For ligne = 1 To 9
            multiple_col = 2
            If var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col) <> "" Then

                multiple_col = 2
                cell_string = var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)
                If cell_string = "" Then
                    Proc_warning_non_critical_without_termination("No name in sub class vehicle")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 3
                cell_string = var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)
                ' Column 3 must be a strictly positive integer; empty fails here because there is
                ' no empty exemption.
                If Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Class vehicle Id in Sub class vehicle")
                    parameters_checked_and_ok_bool = False
                End If

                multiple_col = 5
                cell_string = var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)


                ' Column 5 accepts four forms: a non-zero decimal written with either a point or a
                ' comma, a strictly positive integer, an empty cell, or the literal "0". So "1,5",
                ' "1.5", "2" and "0" all pass.
                If Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_strictement_positif(cell_string) Or
            cell_string = "" Or cell_string = "0" Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid coeff all vehicule in Sub Class Vehicle")
                    parameters_checked_and_ok_bool = False
                End If

                multiple_col = 6
                cell_string = var_array_parameters_string(ligne_0_du_tab + 7 + ligne, multiple_col)
                ' Column 6 uses the same four accepted forms as column 5.
                If Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_strictement_positif(cell_string) Or
        cell_string = "" Or cell_string = "0" Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid coeff pce in Sub Class Vehicle")
                    parameters_checked_and_ok_bool = False
                End If

            End If
        Next


        ' The trip matrix block covers 16 rows, from base + 5 to base + 20, starting at
        ' premiere_ligne_du_sub_tab_sub_sub_class. A row is validated only when Cell_pas_vide
        ' accepts its column 2.
        ligne_0_du_tab = premiere_ligne_du_sub_tab_sub_sub_class
        For ligne = 1 To 16
            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + ligne, multiple_col)
            If Cell_pas_vide(cell_string) Then
                multiple_col = 3
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + ligne, multiple_col)
                ' Column 3 is a percentage stored as an integer from 0 to 1000, or empty. Column 4
                ' below is required, with no empty exemption.
                If cell_string = "" Or Cell_est_integer_entre_bornes_incluses(cell_string, 0, 1000) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Matrix % in Trips Matrix - 0..1000 integer")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 4
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + ligne, multiple_col)
                If Cell_est_integer_entre_bornes_incluses(cell_string, 1, 9) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Matrix name in Trips Matrix")
                    parameters_checked_and_ok_bool = False
                End If

                multiple_col = 8
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + ligne, multiple_col)
                ' Column 8 is compared as exact text: only "", "0" or "1" pass.
                If cell_string = "" Or cell_string = "0" Or cell_string = "1" Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid ""Matrix to calibrate"" in Trips Matrix")
                    parameters_checked_and_ok_bool = False
                End If
            End If
        Next ligne

        ' Block base 223 gives 50 link-category rows, 228 to 277. A row is validated only if its
        ' column 2 is a strictly positive integer, so an empty or "0" identifier skips the whole
        ' row without any warning.
        ligne_0_du_tab = 223
        For i = 1 To 50
            multiple_col = 2
            cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
            If Cell_est_integer_strictement_positif(cell_string) Then
                multiple_col = 3
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                ' Column 3 picks a curve and must be an integer from 1 to 3; columns 4 to 6 must
                ' be strictly positive integers.
                If Cell_est_integer_entre_bornes_incluses(cell_string, 1, 3) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid time(flow) function / curve Id in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 4
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                If Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Free-flow Speed in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 5
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                If Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Hourly Capacity in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 6
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                If Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Daily (24h) Capacity in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If

                multiple_col = 11
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                ' Columns 11 to 13 are optional: empty passes, but "0" fails because only strictly
                ' positive integers are accepted alongside the empty cell.
                If cell_string = "" Or Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Cost Factor Car in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 12
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                If cell_string = "" Or Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Cost Factor Truck in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If
                multiple_col = 13
                cell_string = var_array_parameters_string(ligne_0_du_tab + 4 + i, multiple_col)
                If cell_string = "" Or Cell_est_integer_strictement_positif(cell_string) Then

                Else
                    Proc_warning_non_critical_without_termination("Invalid Cost Factor TC in ""Links Categories""")
                    parameters_checked_and_ok_bool = False
                End If
            End If
        Next i

        ' Block base 279: row 282 holds the iteration count, which must be an integer from 1 to
        ' 200.
        ligne_0_du_tab = 279
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 3, multiple_col)
        If Cell_est_integer_entre_bornes_incluses(cell_string, 1, 200) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid number of iterations in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 4, multiple_col)
        ' Row 283 goes through two stages. First it must look like a non-zero decimal or an
        ' integer from 0 to 2. Then its parsed value must lie within 0.5 to 2 inclusive. For
        ' example, "0" passes the first stage as an integer, then its value 0 is below 0.5 and is
        ' reported. Both failure paths print the same message.
        If Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_entre_bornes_incluses(cell_string, 0, 2) Then

            If Recupere_un_double_decimal_a_partir_d_une_cell_string(cell_string) < 0.5 Or Recupere_un_double_decimal_a_partir_d_une_cell_string(cell_string) > 2 Then
                Proc_warning_non_critical_without_termination("Invalid power value for the weight of each iteration in ""Calculation""")
                parameters_checked_and_ok_bool = False
            End If
        Else
            Proc_warning_non_critical_without_termination("Invalid power value for the weight of each iteration in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        ' Row 285 must be an integer from 1 to 20. Rows 287, 288, 291, 293, 296, 298 and 299 below
        ' must each be strictly positive integers.
        cell_string = var_array_parameters_string(ligne_0_du_tab + 6, multiple_col)
        If Cell_est_integer_entre_bornes_incluses(cell_string, 1, 20) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid parameter min travel time of a link (in sec) in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 8, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid parameter max links count in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 9, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid parameter max count of links fields in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 12, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid parameter for Max Generalized cost of a path in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 14, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid Time Coeff for generalized cost calculation in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 17, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid parameter for Cost of Car<->Bus change in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        ' Row 297 must be a non-zero decimal strictly below 1. Val only reads a point as the
        ' decimal separator, hence the comma replacement. For example, "0,01" becomes "0.01", Val
        ' gives 0.01, and it passes; "1,5" gives 1.5, which is at least 1 and fails.
        cell_string = var_array_parameters_string(ligne_0_du_tab + 18, multiple_col)
        If Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Then
            If Val(Replace(cell_string, ",", ".")) >= 1 Then
                Proc_warning_non_critical_without_termination("Invalid tolerance value in ""Calculation""")
                parameters_checked_and_ok_bool = False
            End If
        Else
            Proc_warning_non_critical_without_termination("Invalid tolerance value in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 19, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid Max Generalized Cost for each link in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 20, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid -- in ""Calculation""")
            parameters_checked_and_ok_bool = False
        End If
        ' Block base 301; the offsets work out as 301 - 259 + 267 = row 309, then rows 310, 318
        ' and 319 below.
        ligne_0_du_tab = 301
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab - 259 + 267, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid Isochrone in ""Miscellaneous""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab - 259 + 268, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid desired lines threshold in ""Miscellaneous""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab - 259 + 276, multiple_col)
        ' Row 318 is the only optional field in this block: empty passes, anything else must be a
        ' strictly positive integer.
        If cell_string = "" Or Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid diff % threshold for flow drawings in ""Miscellaneous""")
            parameters_checked_and_ok_bool = False
        End If
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab - 259 + 277, multiple_col)
        If Cell_est_integer_strictement_positif(cell_string) Then

        Else
            Proc_warning_non_critical_without_termination("Invalid flow threshold for flow drawings in ""Miscellaneous""")
            parameters_checked_and_ok_bool = False
        End If
        ' Block base 323: two curve tables of row_max_curve rows each, starting at rows 330 and
        ' 339. In both, columns 3 and 5 accept an empty cell, a non-zero decimal, or an integer
        ' from 1 to 6. With row_max_curve = 9, the first table ends at row 338, just before the
        ' second begins.
        ligne_0_du_tab = 323
        For row_i_curve = 1 To row_max_curve
            multiple_col = 3
            cell_string = var_array_parameters_string(ligne_0_du_tab + 6 + row_i_curve, multiple_col)
            If cell_string = "" Or Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_entre_bornes_incluses(cell_string, 1, 6) Then

            Else
                Proc_warning_non_critical_without_termination("Invalid curve coefficient alpha in ""Curves""")
                parameters_checked_and_ok_bool = False
            End If
            multiple_col = 5
            cell_string = var_array_parameters_string(ligne_0_du_tab + 6 + row_i_curve, multiple_col)
            If cell_string = "" Or Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_entre_bornes_incluses(cell_string, 1, 6) Then

            Else
                Proc_warning_non_critical_without_termination("Invalid curve coefficient beta in ""Curves""")
                parameters_checked_and_ok_bool = False
            End If
        Next row_i_curve
        ' This second loop repeats the alpha and beta checks for the table based at 323 + 15. It
        ' uses the same messages, so a warning does not say which table it came from.
        For row_i_curve = 1 To row_max_curve
            multiple_col = 3
            cell_string = var_array_parameters_string(ligne_0_du_tab + 15 + row_i_curve, multiple_col)
            If cell_string = "" Or Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_entre_bornes_incluses(cell_string, 1, 6) Then

            Else
                Proc_warning_non_critical_without_termination("Invalid curve coefficient alpha in ""Curves""")
                parameters_checked_and_ok_bool = False
            End If
            multiple_col = 5
            cell_string = var_array_parameters_string(ligne_0_du_tab + 15 + row_i_curve, multiple_col)
            If cell_string = "" Or Cell_est_decimal_non_nul_avec_point_ou_virgule(cell_string) Or Cell_est_integer_entre_bornes_incluses(cell_string, 1, 6) Then

            Else
                Proc_warning_non_critical_without_termination("Invalid curve coefficient beta in ""Curves""")
                parameters_checked_and_ok_bool = False
            End If
        Next row_i_curve

    End Sub



    ''' <summary>
    ''' Writes a blank separator line, then a heading and one count line for each of four sections.
    ''' The counts are plain fields filled by other code, so this must run after loading. Each call
    ''' passes the same three True flags to Affichage_verbose_log_fenetre_log_retour_ligne.
    ''' </summary>
    Public Sub Programme_Part_5b_affiche_les_log_des_variables_chargees()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "------------- VEHICLE - 1 PARENT TYPES " +
    "------------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "Vehicle parent types count :      " + CStr(row_max_parent_type_modes))
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "------------- VEHICLE - 2 SUB PARENT TYPES = LINKS AUTHORIZATIONS " +
    "----------------")
        ' Prints row_max_of_sub_parent_modes, which the check routine resets to 0.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "Vehicle sub parent types count :      " + CStr(row_max_of_sub_parent_modes))
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "------------- VEHICLE - 3 SUB SUB PARENT TYPES = TRIPS MATRICES " +
    "------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "Trips matrices count (per scenario) :   " + CStr(row_max_matrices_trips_input_utilisees))
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "------------- Links categories " +
    "---------------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True,
    "links categories Count :             " + CStr(nbre_categories))

    End Sub

    ''' <summary>
    ''' Reads the same row 2 and row 3 cells the check routine repairs. Only exact "1"/"2" for
    ''' language and "1"/"0" for speed change anything. Any other value, including an empty cell,
    ''' leaves column_lang, speed_in_kph_unit and the radio buttons as they were. Assigning 1 to
    ''' Checked converts to True.
    ''' </summary>
    Public Sub Charge_lang_et_speed()

        ' charge le formulaire suivant la langue
        ligne_0_du_tab = 1
        multiple_col = 2
        ' Language code "1" sets column_lang to 1 and checks RadioButton_En; "2" below sets
        ' column_lang to 2 and checks RadioButton_Fr.
        If var_array_parameters_string(ligne_0_du_tab + 1, multiple_col) = "1" Then
            column_lang = 1
            RadioButton_En.Checked = 1
        End If
        multiple_col = 2
        If var_array_parameters_string(ligne_0_du_tab + 1, multiple_col) = "2" Then
            column_lang = 2

            RadioButton_Fr.Checked = 1
        End If
        multiple_col = 2
        ' Speed flag "1" selects km/h; "0" below sets speed_in_kph_unit to False and checks
        ' RadioButton_mih.
        If var_array_parameters_string(ligne_0_du_tab + 2, multiple_col) = "1" Then

            speed_in_kph_unit = True
            RadioButton_kmh.Checked = 1
        End If
        multiple_col = 2
        If var_array_parameters_string(ligne_0_du_tab + 2, multiple_col) = "0" Then

            speed_in_kph_unit = False
            RadioButton_mih.Checked = 1
        End If


    End Sub



    ''' <summary>
    ''' Copies the path cells validated in the check routine into global path variables. Each full
    ''' path is the application root, a backslash and the relative text. The network and zones paths
    ''' are assigned even if the cell is empty, which then yields the root followed by a lone
    ''' backslash.
    ''' </summary>
    Public Sub Charge_les_variables_des_noms_de_fichiers_input_csv_fait()

        ligne_0_du_tab = 4
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 6, multiple_col)
        adresse_locale_reseau_geojson = cell_string
        ' Example: a relative value "data\net.geojson" gives root + "\data\net.geojson". The file
        ' name with extension is then taken from that full path by the helper.
        adresse_complete_reseau_geojson = folder_de_l_application_et_folder_root + "\" + adresse_locale_reseau_geojson
        file_name_avec_extension_reseau_geojson = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_reseau_geojson)

        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 8, multiple_col)
        adresse_locale_zones_geojson = cell_string
        adresse_complete_zones_geojson = folder_de_l_application_et_folder_root + "\" + adresse_locale_zones_geojson
        file_name_avec_extension_zones_geojson = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_zones_geojson)

        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 10, multiple_col)
        ' The exchange-pole paths are only set when the cell is non-empty. Otherwise
        ' avec_pole_d_echange becomes False and the pole path variables keep whatever values they
        ' held before. This repeats the flag decision made in the check routine.
        If Cell_pas_vide(cell_string) Then
            adresse_locale_poles_d_echange_geojson = cell_string
            adresse_complete_poles_d_echange_geojson = folder_de_l_application_et_folder_root + "\" + adresse_locale_poles_d_echange_geojson
            file_name_avec_extension_noeuds_de_correspondance_geojson = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(adresse_complete_poles_d_echange_geojson)
            avec_pole_d_echange = True
        Else
            avec_pole_d_echange = False
        End If

        ' The two folder paths are stored without a trailing separator, so code that appends file
        ' names must add its own backslash.
        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 15, multiple_col)
        adresse_locale_trip_matrices_folder = cell_string
        adresse_complete_trip_matrices_folder = folder_de_l_application_et_folder_root + "\" + adresse_locale_trip_matrices_folder


        multiple_col = 2
        cell_string = var_array_parameters_string(ligne_0_du_tab + 17, multiple_col)
        adresse_locale_results_folder = cell_string
        adresse_complete_results_folder = folder_de_l_application_et_folder_root + "\" + adresse_locale_results_folder

    End Sub

End Class
