' Helpers shared by the rest of Form1 for text, numbers and the network. They cut and test
' strings, check that table cells hold integers or decimals, and read positive integers from the
' input and parameter arrays. They also strip WKT geometry text, find the nearest network node by
' squared distance, and check shortest-path potentials. The last ones take file names apart and
' show an estimated run time. Most methods work through variables that are not declared locally,
' such as pipotage_double_*, position_du_separateur_decimal_dans_la_chaine, mantissa_str or
' nom_fichier_local. Any method may overwrite them, so a caller must not expect them to keep a
' value across another helper call.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class Form1
	Inherits System.Windows.Forms.Form
	
        'global variables for the  graph dijkstra
		
        'declaration
		'3 types principaux (noeuds, links, trains ) plus TYPES fixes de demandes , de modes, de zones
		
        'variables generiques

        'local math
        'local
    Public Sub Calcul_angle_absolu_en_degre_des_links_ne_sert_plus()
        'calculer l'angle ne sert plus : si latitude vers sud positive je suis obligé d'inverser l'angle
        For row_link_i = 1 To row_max_link_dont_connecteurs
            ' Works on the display coordinates of each link's end node minus its start node. The
            ' result is an angle in degrees, measured counter-clockwise from the +x axis and kept
            ' in (-180, 180]. If both deltas are 0, none of the branches below fires, and
            ' angle_absolu_du_link keeps the value left by the previous link.
            delta_x = Nodes(noeud_row_arrivee_du_row_link(row_link_i)).x_pour_affichage
            delta_x = delta_x - Nodes(noeud_row_depart_du_row_link(row_link_i)).x_pour_affichage
            delta_y = Nodes(noeud_row_arrivee_du_row_link(row_link_i)).y_pour_affichage
            delta_y = delta_y - Nodes(noeud_row_depart_du_row_link(row_link_i)).y_pour_affichage
            ' Vertical and horizontal links are handled apart, because the ratios used for the
            ' four quadrants would divide by zero.
            If delta_x = 0 Then
                If delta_y > 0 Then angle_absolu_du_link = Math.PI / 2
                If delta_y < 0 Then angle_absolu_du_link = -Math.PI / 2
            End If
            If delta_y = 0 Then
                If delta_x > 0 Then angle_absolu_du_link = 0.0#
                ' A link pointing in -x gets -PI here (-180 degrees), which the normalisation
                ' below turns into +180.
                If delta_x < 0 Then angle_absolu_du_link = -Math.PI
            End If
            If delta_x > 0 And delta_y > 0 Then
                angle_absolu_du_link = delta_y / delta_x
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link) '1er quadrant trigo
            End If
            ' Second quadrant: atan(-dx/dy) is the angle past +y. For dx=-1, dy=1 that gives PI/4
            ' + PI/2, which is 135 degrees.
            If delta_x < 0 And delta_y > 0 Then
                angle_absolu_du_link = (-1 * delta_x) / delta_y
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link + Math.PI / 2 '2eme quadrant trigo
            End If
            ' Fourth quadrant: for dx=1, dy=-1, atan(1) - PI/2 gives -45 degrees.
            If delta_x > 0 And delta_y < 0 Then
                angle_absolu_du_link = delta_x / (-1 * delta_y)
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link - Math.PI / 2 '4eme quadrant trigo
            End If
            ' Third quadrant: for dx=-1, dy=-1, atan(1) + PI gives 225 degrees, which is brought
            ' back to -135 below.
            If delta_x < 0 And delta_y < 0 Then
                angle_absolu_du_link = delta_y / delta_x
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link + Math.PI '3eme quadrant trigo
            End If
            angle_absolu_du_link = (angle_absolu_du_link * 180) / Math.PI
            ' Folds the angle into (-180, 180], so that -180 becomes 180 and 225 becomes -135.
            If angle_absolu_du_link > 180.0# Then angle_absolu_du_link = angle_absolu_du_link - 360.0#
            If angle_absolu_du_link <= -180.0# Then angle_absolu_du_link = angle_absolu_du_link + 360.0#
            ' When y_inverses is 2, the sign is flipped so that the angle matches an axis with y
            ' growing the other way.
            If y_inverses = 2 Then angle_absolu_du_link = -1.0# * angle_absolu_du_link
            ' CInt rounds to the nearest whole degree, with .5 going to the even number, so 22.5
            ' is stored as 22.
            link_1_fixe(row_link_i).angle_absolu_sens_trigo_en_deg = CInt(angle_absolu_du_link)
        Next row_link_i
    End Sub
        ''' <summary>
        ''' Substring throws if the string has fewer than two characters. All of these one-line
        ''' helpers work on a copy passed ByVal and return a new string.
        ''' </summary>
        Public Function Deuxieme_char_de(ByVal my_string_local As String) As String
            Deuxieme_char_de = my_string_local.Substring(1, 1)
        End Function
        ''' <summary>
        ''' Throws on an empty string, because Substring(0, 1) needs at least one character.
        ''' </summary>
        Public Function Premier_char_de(ByVal my_string_local As String) As String
            Premier_char_de = my_string_local.Substring(0, 1)
        End Function
        ''' <summary>
        ''' On "", Length - 1 is -1 and Substring throws.
        ''' </summary>
        Public Function Dernier_char_de(ByVal my_string_local As String) As String
            Dernier_char_de = my_string_local.Substring(my_string_local.Length - 1, 1)
        End Function
        ''' <summary>
        ''' Substring(1) gives "" for a one-character string and throws for "".
        ''' </summary>
        Public Function Supprime_le_premier_char(ByVal my_string_local As String) As String
            Supprime_le_premier_char = my_string_local.Substring(1)
        End Function
        ''' <summary>
        ''' Gives "" for a one-character string and throws for "".
        ''' Recupere_le_nom_du_fichier_ss_extension_depuis_l_adresse_complete calls it in a loop.
        ''' </summary>
        Public Function Supprime_le_dernier_char(ByVal my_string_local As String) As String
            Supprime_le_dernier_char = my_string_local.Substring(0, my_string_local.Length - 1)
        End Function
        Public Function Ajoute_un_char_au_debut(ByVal my_string_local As String, _
                                            ByVal mon_char_local As String) As String
            Ajoute_un_char_au_debut = mon_char_local & my_string_local
        End Function
        Public Function Ajoute_un_char_a_la_fin(ByVal my_string_local As String, _
                                            ByVal mon_char_local As String) As String
            Ajoute_un_char_a_la_fin = my_string_local & mon_char_local
        End Function
        ''' <summary>
        ''' Moves the first decimal separator one place to the right in the text, which multiplies
        ''' the written value by ten: "12.34" becomes "123.4". Any later separators are left where
        ''' they are.
        ''' </summary>
        Public Function Decale_le_point_vers_la_droite(ByVal numberStr As String) As String
            ' Check if the string contains the separator '
            If Not numberStr.Contains(computer_system_decimal_separator) Then
                ' A string without the system separator, such as an integer, comes back unchanged.
                Decale_le_point_vers_la_droite = numberStr
            Else
                ' Get the index of the decimal separator '
                position_du_separateur_decimal_dans_la_chaine = numberStr.IndexOf(computer_system_decimal_separator)
                ' Convert the string to a List of characters for easier manipulation '
                Dim chars As List(Of Char) = numberStr.ToList()
                ' Remove the decimal separator from its current position '
                chars.RemoveAt(position_du_separateur_decimal_dans_la_chaine)
                ' Shift it one place to the right '
                position_du_separateur_decimal_dans_la_chaine = Math.Min(position_du_separateur_decimal_dans_la_chaine + 1, chars.Count)
                ' Insert the decimal separator at the new position '
                If computer_system_decimal_separator = "." Then
                    ' The character put back is '.' when the system separator is "."; any other
                    ' separator is written back as ','.
                    chars.Insert(position_du_separateur_decimal_dans_la_chaine, "."c)
                Else
                    chars.Insert(position_du_separateur_decimal_dans_la_chaine, ","c)
                End If
                ' Convert the list back to a string and return it '
                Decale_le_point_vers_la_droite = New String(chars.ToArray())
            End If
        End Function
        ''' <summary>
        ''' Mirror of the right shift: moves the first separator one place to the left, which
        ''' divides the written value by ten, so "12.34" becomes "1.234".
        ''' </summary>
        Public Function Decale_le_point_vers_la_gauche(ByVal numberStr As String) As String
            ' Check if the string contains the separator '
            If Not numberStr.Contains(computer_system_decimal_separator) Then
                Decale_le_point_vers_la_gauche = numberStr
            Else
                ' Get the index of the decimal separator '
                position_du_separateur_decimal_dans_la_chaine = numberStr.IndexOf(computer_system_decimal_separator)
                ' Convert the string to a List of characters for easier manipulation '
                Dim chars As List(Of Char) = numberStr.ToList()
                ' Remove the decimal separator from its current position '
                chars.RemoveAt(position_du_separateur_decimal_dans_la_chaine)
                ' Shift it one place to the left '
                position_du_separateur_decimal_dans_la_chaine = Math.Max(position_du_separateur_decimal_dans_la_chaine - 1, 0)
                ' Insert the decimal separator at the new position '
                If computer_system_decimal_separator = "." Then
                    ' Same rule as the right shift: '.' if the system separator is ".", ','
                    ' otherwise.
                    chars.Insert(position_du_separateur_decimal_dans_la_chaine, "."c)
                Else
                    chars.Insert(position_du_separateur_decimal_dans_la_chaine, ","c)
                End If
                ' Convert the list back to a string and return it '
                Decale_le_point_vers_la_gauche = New String(chars.ToArray())
            End If
        End Function

        ''' <summary>
        ''' Writes value in scientific form with nbre_chiffres significant digits, cut off rather
        ''' than rounded. Example with "." as separator, 1234.5 and 3 digits: the mantissa "12345"
        ''' with exponent -1 becomes "1.2345" with exponent 3, which is cut to "1.23", giving "1.23
        ''' E+3". For 0.00123 the result is "1.23 E-3", and 0 gives "0.00 E0".
        ''' </summary>
        Public Function Extrait_les_premiers_chiffres_significatifs(ByVal nbre_chiffres As Integer, ByVal value As Double) As String
            Extrait_les_premiers_chiffres_significatifs = "0"
            mantissa_est_negatif = False
            ' ToString uses the current culture, so its decimal mark has to match
            ' computer_system_decimal_separator for the steps below to find it.
            strValue = value.ToString()
            If Premier_char_de(strValue) = "+" Then
                strValue = Supprime_le_premier_char(strValue)
                mantissa_est_negatif = False
            End If
            If Premier_char_de(strValue) = "-" Then
                strValue = Supprime_le_premier_char(strValue)
                mantissa_est_negatif = True
            End If
            ' For values that .NET already prints in E notation, such as 1.5E-10, the text before
            ' the E becomes the mantissa and the signed part after it the exponent. CInt accepts a
            ' leading '+' or '-'.
            If strValue.Contains("E") Then
                position_du_e_dans_la_chaine = strValue.IndexOf("E"c)
                mantissa_str = strValue.Substring(0, position_du_e_dans_la_chaine)
                pipo_string = strValue.Substring(position_du_e_dans_la_chaine + 1, strValue.Length - (position_du_e_dans_la_chaine + 1))
                exponent = CInt(strValue.Substring(position_du_e_dans_la_chaine + 1, strValue.Length - (position_du_e_dans_la_chaine + 1)))
            Else 'Pas de notation scientifique
                mantissa_str = strValue
                exponent = 0
            End If
            'la mantissa doit avoir un seul chiffre non nul
            If mantissa_str.Contains(computer_system_decimal_separator) Then
                ' Removing the separator turns the mantissa into an integer. The exponent drops by
                ' the number of digits that followed the separator: "1234.5" has one, so the
                ' exponent goes from 0 to -1.
                position_du_separateur_decimal_dans_la_chaine = mantissa_str.IndexOf(computer_system_decimal_separator)
                exponent = exponent - (mantissa_str.Length - position_du_separateur_decimal_dans_la_chaine - 1)
                mantissa_str = mantissa_str.Replace(computer_system_decimal_separator, "")
            End If
            ' Leading zeros left by small values are dropped: "000123" becomes "123". The length
            ' test keeps a single "0" for the value zero.
            While Premier_char_de(mantissa_str) = "0" And mantissa_str.Length > 1
                mantissa_str = Supprime_le_premier_char(mantissa_str)
            End While
            If mantissa_str.Length = 0 Then mantissa_str = "00"
            ' Puts the separator after the first digit and adds the number of digits moved behind
            ' it to the exponent: "12345" with -1 becomes "1.2345" with 3.
            If mantissa_str.Length > 1 Then
                premier_caractere_de_la_chaine = Premier_char_de(mantissa_str)
                mantissa_str = Supprime_le_premier_char(mantissa_str)
                exponent = exponent + mantissa_str.Length
                mantissa_str = premier_caractere_de_la_chaine & computer_system_decimal_separator & mantissa_str
            Else
                ' A one-digit mantissa gets a trailing separator so that the padding below yields
                ' "d.000...".
                mantissa_str = mantissa_str & computer_system_decimal_separator
            End If
            'A ce stade la mantissa a un seul chiffre non nul suivi d'un separateur et ou non de decimales
            If mantissa_str.Length > nbre_chiffres + 1 Then mantissa_str = mantissa_str.Substring(0, nbre_chiffres + 1)
            While mantissa_str.Length < nbre_chiffres + 1
                mantissa_str = Ajoute_un_char_a_la_fin(mantissa_str, "0")
            End While
            ' A negative value gets "- " with a space, which the formatting of the result depends
            ' on.
            If mantissa_est_negatif Then mantissa_str = "- " & mantissa_str
            ' Only positive exponents get an explicit "+". Zero prints as "E0", and negative
            ' exponents already carry their '-'.
            If exponent > 0 Then
                Extrait_les_premiers_chiffres_significatifs = mantissa_str + " E+" & exponent
            Else
                Extrait_les_premiers_chiffres_significatifs = mantissa_str + " E" & exponent
            End If
        End Function
        ''' <summary>
        ''' Cuts toward zero after nbre_decimals_local places: (2.567, 2) gives 2.56 and (-2.567, 2)
        ''' gives -2.56. A negative count cuts to tens: (1234, -2) gives 1200.
        ''' </summary>
        Public Function Tronque_dble_a_x_decimale(ByVal nbre_decimals_local As Double, ByVal my_local_double As Double) As Double
            Dim pipo_double_local As Double = 0.0#
            pipo_double_local = Math.Truncate(my_local_double * (10.0# ^ nbre_decimals_local)) / (10.0# ^ nbre_decimals_local)
            Tronque_dble_a_x_decimale = pipo_double_local
        End Function

        ''' <summary>
        ''' VB treats Nothing as equal to "", so a missing cell also gives False.
        ''' </summary>
        Public Function Cell_pas_vide(ByVal my_local_string As String) As Boolean
            Dim tempo_bool As Boolean = False
            If my_local_string <> "" Then tempo_bool = True
            Cell_pas_vide = tempo_bool
        End Function
        ''' <summary>
        ''' True only for a one-character string that is an ASCII digit 0 to 9. "", "12", " " and
        ''' "+" all give False.
        ''' </summary>
        Public Function Char_est_chiffre(ByVal my_local_string As String) As Boolean
            Dim tempo_bool As Boolean = False
            If my_local_string.Length = 1 Then
                If my_local_string = "0" Then tempo_bool = True
                If my_local_string = "1" Then tempo_bool = True
                If my_local_string = "2" Then tempo_bool = True
                If my_local_string = "3" Then tempo_bool = True
                If my_local_string = "4" Then tempo_bool = True
                If my_local_string = "5" Then tempo_bool = True
                If my_local_string = "6" Then tempo_bool = True
                If my_local_string = "7" Then tempo_bool = True
                If my_local_string = "8" Then tempo_bool = True
                If my_local_string = "9" Then tempo_bool = True
            End If
            Char_est_chiffre = tempo_bool
        End Function
        ''' <summary>
        ''' Accepts only non-empty strings of 1 to 12 ASCII digits whose value lies in
        ''' [borne_inf_locale, borne_sup_locale]. Signs, spaces and separators are refused, and
        ''' leading zeros are allowed, so "007" counts as 7.
        ''' </summary>
        Public Function Cell_est_integer_entre_bornes_incluses(ByVal my_local_string As String, _
                                                           ByVal borne_inf_locale As Integer, _
                                                           ByVal borne_sup_locale As Integer) As Boolean
            Dim tempo_bool As Boolean = True
            If tempo_bool = True Then If my_local_string = "" Then tempo_bool = False
            ' With at most 12 digits the value is below 10^12, which fits in the Long used by CLng
            ' below, so the bound tests cannot overflow.
            If tempo_bool = True Then If my_local_string.Length > 12 Then tempo_bool = False
            If tempo_bool = True Then
                If my_local_string.Length > 0 Then
                    For oulipoupo = 0 To my_local_string.Length - 1 Step 1
                        If Char_est_chiffre(my_local_string.Chars(oulipoupo).ToString) = False Then tempo_bool = False
                    Next
                End If
            End If
            ' The digit check above guarantees by this point that CLng gets only digits.
            If tempo_bool = True Then If CLng(my_local_string) < borne_inf_locale Then tempo_bool = False
            If tempo_bool = True Then If CLng(my_local_string) > borne_sup_locale Then tempo_bool = False
            Cell_est_integer_entre_bornes_incluses = tempo_bool
        End Function
        ''' <summary>
        ''' Checks only that the string is non-empty, at most 12 characters long and holds no '.' or
        ''' ','. Other characters are not inspected, so "-5" and "x" both give True.
        ''' </summary>
        Public Function Cell_non_vide_est_un_integer(ByVal my_local_string As String) As Boolean
            Dim tempo_bool As Boolean = True
            If tempo_bool = True Then If my_local_string = "" Then tempo_bool = False 'vide donc pas un integer
            If tempo_bool = True Then If my_local_string.Length > 12 Then tempo_bool = False
            If tempo_bool = True Then If my_local_string = "0" Then tempo_bool = True
            If tempo_bool = True Then If my_local_string.Contains(".") Or my_local_string.Contains(",") Then tempo_bool = False
            Cell_non_vide_est_un_integer = tempo_bool
        End Function
        ''' <summary>
        ''' Rejects "", more than 12 characters, only zeros, and any non-digit, so "+5" and "-5"
        ''' are refused. The loop consumes only the ByVal copy.
        ''' </summary>
        Public Function Cell_est_integer_strictement_positif(ByVal my_local_string As String) As Boolean
            Dim tempo_bool As Boolean = True
            If tempo_bool = True Then If my_local_string = "" Then tempo_bool = False
            If tempo_bool = True Then If my_local_string.Length > 12 Then tempo_bool = False
            If tempo_bool = True Then If my_local_string.TrimStart("0"c) = "" Then tempo_bool = False
            If tempo_bool = True Then
                If my_local_string.Length > 0 Then
                    'on teste que lentier saisi ne contient que des chiffres
                    While tempo_bool = True And my_local_string.Length > 0
                        premier_caractere_de_la_chaine = my_local_string.Substring(0, 1)
                        If Char_est_chiffre(premier_caractere_de_la_chaine) = False Then tempo_bool = False
                        my_local_string = my_local_string.Remove(0, 1) 'on enleve le 1er caractere
                    End While
                End If
            End If
            Cell_est_integer_strictement_positif = tempo_bool
        End Function
        ''' <summary>
        ''' Accepts strings of the form digit, then one '.' or ',', then digits ending on a digit,
        ''' up to 12 characters. "3.14" and "3,14" pass. "5", "12", ".5", "5.", "-1.5" and "1.2.3"
        ''' fail, so the shortest accepted form is "d.d".
        ''' </summary>
        Public Function Cell_est_decimal_non_nul_avec_point_ou_virgule(ByVal my_local_string As String) As Boolean
            Dim tempo_bool As Boolean = True
            'on vire tout decimal de longueur superieure a 12 car trop grand
            If tempo_bool = True Then If my_local_string.Length = 0 Then tempo_bool = False
            If tempo_bool = True Then If my_local_string.Length > 12 Then tempo_bool = False
            'on enleve le 1er chiffre
            If tempo_bool = True Then
                If my_local_string.Length > 0 Then
                    ' Checks the first character and removes it, so a leading sign or separator is
                    ' refused.
                    premier_caractere_de_la_chaine = my_local_string.Substring(0, 1)
                    If Char_est_chiffre(premier_caractere_de_la_chaine) = False Then tempo_bool = False
                    my_local_string = my_local_string.Remove(0, 1) 'on enleve le 1er caractere
                End If
            End If
            'on enleve le dernier chiffre
            If tempo_bool = True Then
                If my_local_string.Length > 0 Then
                    ' Checks the last character and removes it, so a trailing separator is
                    ' refused.
                    dernier_caractere_de_la_chaine = my_local_string.Substring(my_local_string.Length - 1, 1)
                    If Char_est_chiffre(dernier_caractere_de_la_chaine) = False Then tempo_bool = False
                    my_local_string = my_local_string.Remove(my_local_string.Length - 1, 1) 'on enleve le dernier caractere
                End If
            End If
            'on verifie qu'il y a 1 et 1 seul signe separateur de decimale possible ( virgule ou point)
            If tempo_bool = True Then
                If my_local_string.Length > 0 Then
                    ' Each count is the length lost when that character is removed. The sum must
                    ' be exactly 1 for the string to be a valid decimal.
                    nombre_de_points_ds_la_chaine = my_local_string.Length - my_local_string.Replace(".", "").Length
                    nombre_de_virgules_ds_la_chaine = my_local_string.Length - my_local_string.Replace(",", "").Length
                    ' Either exactly one point and no comma, or exactly one comma and no point.
                    If (nombre_de_points_ds_la_chaine + nombre_de_virgules_ds_la_chaine) = 1 Then
                        my_local_string = my_local_string.Replace(".", "")
                        my_local_string = my_local_string.Replace(",", "")
                    Else
                        tempo_bool = False
                    End If
                Else
                    ' Only two characters were given, both digits, with no separator between them,
                    ' so the string is a plain integer and is refused.
                    tempo_bool = False 'la chaine etait vide auparavant
                End If
            End If
            'on teste que lentier saisi ne contient que des chiffres
            If tempo_bool = True Then
                If my_local_string.Length > 0 Then
                    ' What is left once the one separator is removed must be all digits. Unlike
                    ' the positive-integer check, this loop keeps going after a failure.
                    While my_local_string.Length > 0
                        premier_caractere_de_la_chaine = my_local_string.Substring(0, 1)
                        If Char_est_chiffre(premier_caractere_de_la_chaine) = False Then tempo_bool = False
                        my_local_string = my_local_string.Remove(0, 1) 'on enleve le 1er caractere
                    End While
                End If
            End If
            Cell_est_decimal_non_nul_avec_point_ou_virgule = tempo_bool
        End Function
        ''' <summary>
        ''' Reads the cell at (line, column) of array_du_fichier_txt_data_input. It returns its
        ''' value if the cell holds an integer from 1 to Integer.MaxValue, so CInt cannot overflow.
        ''' Otherwise it returns 0 and reports the line and adresse_complete_du_fichier_csv through
        ''' Proc_warning_non_critical_without_termination. Callers can take 0 to mean the cell was
        ''' rejected.
        ''' </summary>
        Public Function Function_recupere_integer_strict_positif_cell_line_col_du_txt_tableau(ByVal mon_num_de_ligne_local As Integer, _
                                                                                       ByVal mon_num_de_colonne_local As Integer) As Integer
		
            Function_recupere_integer_strict_positif_cell_line_col_du_txt_tableau = 0
            If Cell_pas_vide(array_du_fichier_txt_data_input(mon_num_de_ligne_local, mon_num_de_colonne_local)) Then
                If Cell_est_integer_entre_bornes_incluses(array_du_fichier_txt_data_input(mon_num_de_ligne_local, mon_num_de_colonne_local), 1, Integer.MaxValue) Then
                    Function_recupere_integer_strict_positif_cell_line_col_du_txt_tableau = CInt(array_du_fichier_txt_data_input(mon_num_de_ligne_local, mon_num_de_colonne_local))
                Else
                    Proc_warning_non_critical_without_termination("Line " & mon_num_de_ligne_local & " in " & adresse_complete_du_fichier_csv & " - Required a positive integer value")
                End If
            Else
                ' An empty cell gets the same warning text as a cell that is not a positive
                ' integer.
                Proc_warning_non_critical_without_termination("Line " & mon_num_de_ligne_local & " in " & adresse_complete_du_fichier_csv & " - Required a positive integer value")
            End If
        End Function
        ''' <summary>
        ''' Same rules and 0 return as the input-table reader, applied to
        ''' var_array_parameters_string, with a warning that names only the parameter line.
        ''' </summary>
        Public Function Function_recupere_integer_strict_positif_cell_line_col_du_param(ByVal mon_num_de_ligne_local As Integer, _
                                                                                         ByVal mon_num_de_colonne_local As Integer) As Integer
		
            Function_recupere_integer_strict_positif_cell_line_col_du_param = 0
            If Cell_pas_vide(var_array_parameters_string(mon_num_de_ligne_local, mon_num_de_colonne_local)) Then
                If Cell_est_integer_entre_bornes_incluses(var_array_parameters_string(mon_num_de_ligne_local, mon_num_de_colonne_local), 1, Integer.MaxValue) Then
                    Function_recupere_integer_strict_positif_cell_line_col_du_param = CInt(var_array_parameters_string(mon_num_de_ligne_local, mon_num_de_colonne_local))
                Else
                    Proc_warning_non_critical_without_termination("Line " & mon_num_de_ligne_local & " in parameters - Required a positive integer value")
                End If
            Else
                Proc_warning_non_critical_without_termination("Line " & mon_num_de_ligne_local & " in parameters - Required a positive integer value")
            End If
        End Function

        ''' <summary>
        ''' Drops the decimal part of every number in a coordinate string written with '.': "6.2959
        ''' 50.7469" becomes "6 50". Digits are cut, not rounded.
        ''' </summary>
        Public Function Supprime_les_decimales_de_la_coordonnee_wkt_en_chaine(ByVal ma_coordonnee_xy_en_string As String) As String
            ' Each pass removes at least the digit right after every '.', because all ten digits
            ' are tried. Twenty-two passes therefore clear up to 22 decimals, and any digits past
            ' that would stay stuck to the integer part.
            For oulipoupo = 1 To 22 Step 1
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".0", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".1", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".2", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".3", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".4", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".5", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".6", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".7", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".8", ".")
                ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".9", ".")
            Next
            Supprime_les_decimales_de_la_coordonnee_wkt_en_chaine = ma_coordonnee_xy_en_string.Replace(".", "")
        End Function
        ''' <summary>
        ''' Looks for a node just before row_noeud_x_arrivee on a shortest path, using column 1 of
        ''' potentiel_du_row_noeud_depuis_O. A link counts if it ends at that node, is open to VL/PL
        ''' in scenario_i, and has both ends reached below cout_gen_trajet_max. Its cost must also
        ''' match P(arrival) - P(departure) within tolerance_cout_gen_parcours_troncon. With
        ''' potentials 10 and 15, a cost of 5.02 and a tolerance of 0.05, the link matches. When
        ''' several links match, the last one in link order wins, and 0 means none did.
        ''' </summary>
        Public Function Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL(ByVal row_noeud_x_arrivee As Integer) As Integer
            Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL = 0
            For row_link_i = 1 To row_max_link_dont_connecteurs Step 1
                If noeud_row_arrivee_du_row_link(row_link_i) = row_noeud_x_arrivee Then
                    If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                        If potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) < cout_gen_trajet_max Then
                            If potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) < cout_gen_trajet_max Then
                                ' These two tests together give |cost - (P_arr - P_dep)| <=
                                ' tolerance, which means the link lies on a tight shortest-path
                                ' arc.
                                If cout_generalise_troncon_ds_trafic(row_link_i) <= tolerance_cout_gen_parcours_troncon + potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) - potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) Then
                                    If cout_generalise_troncon_ds_trafic(row_link_i) + tolerance_cout_gen_parcours_troncon >= potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) - potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) Then
                                        Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL = noeud_row_depart_du_row_link(row_link_i)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next row_link_i
        End Function
        ''' <summary>
        ''' Squared distance between the x_qgis/y_qgis positions of two nodes: (0,0) to (3,4) gives
        ''' 25. CInt rounds the Double and throws OverflowException once the square passes
        ''' Integer.MaxValue, that is, for a distance above about 46 340 coordinate units.
        ''' </summary>
        Public Function Fonction_distance_au_carre_en_m_entre_deux_row_noeuds(ByVal row_noeud_x_depart As Integer, _
                                                                            ByVal row_noeud_x_arrivee As Integer) As Integer

            Fonction_distance_au_carre_en_m_entre_deux_row_noeuds = 0
            pipo_double_1 = Nodes(row_noeud_x_arrivee).x_qgis
            pipo_double_1 = pipo_double_1 - Nodes(row_noeud_x_depart).x_qgis
            pipo_double_1 = pipo_double_1 * pipo_double_1
            pipo_double_2 = Nodes(row_noeud_x_arrivee).y_qgis
            pipo_double_2 = pipo_double_2 - Nodes(row_noeud_x_depart).y_qgis
            pipo_double_2 = pipo_double_2 * pipo_double_2
            pipo_double_3 = pipo_double_1 + pipo_double_2
            Fonction_distance_au_carre_en_m_entre_deux_row_noeuds = CInt(pipo_double_3)
        End Function
        ''' <summary>
        ''' Linear search over rows row_max_zone + 1 to row_max_noeud, so rows up to row_max_zone
        ''' are left out. It returns the row nearest to the exchange pole by squared x_qgis/y_qgis
        ''' distance. It returns 0 if the range is empty or no node is within sqrt(1e13), about
        ''' 3.16e6 units. After the call, dist_min_au_carre_en_m holds the best squared distance.
        ''' </summary>
        Public Function Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance(ByVal mon_row_i_pole_correspondance_local As Integer) As Integer
            Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance = 0
            ' The starting threshold of 1e13 squared units acts as "no node found yet".
            dist_min_au_carre_en_m = 10000000000000.0#
            For row_i_noeud = row_max_zone + 1 To row_max_noeud Step 1
                pipotage_double_1 = Nodes(row_i_noeud).x_qgis
                pipotage_double_1 = pipotage_double_1 - pole_d_echange(mon_row_i_pole_correspondance_local).x_qgis
                pipotage_double_1 = pipotage_double_1 * pipotage_double_1
                ' Early cut: if dx² alone already reaches the current best, the full sum cannot
                ' beat it, so the y part is skipped. The same holds for dy² below.
                If pipotage_double_1 < dist_min_au_carre_en_m Then
                    pipotage_double_2 = Nodes(row_i_noeud).y_qgis
                    pipotage_double_2 = pipotage_double_2 - pole_d_echange(mon_row_i_pole_correspondance_local).y_qgis
                    pipotage_double_2 = pipotage_double_2 * pipotage_double_2
                    If pipotage_double_2 < dist_min_au_carre_en_m Then
                        pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                        ' The strict < keeps the first node found when two are equally near.
                        If pipotage_double_4 < dist_min_au_carre_en_m Then
                            dist_min_au_carre_en_m = pipotage_double_4
                            Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance = row_i_noeud
                        End If
                    End If
                End If
            Next row_i_noeud
        End Function
        ''' <summary>
        ''' Same pruned search and 0 result as for the exchange pole, measured from
        ''' zone(mon_row_i_zone_local) instead.
        ''' </summary>
        Public Function Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(ByVal mon_row_i_zone_local As Integer) As Integer
            Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone = 0
            dist_min_au_carre_en_m = 10000000000000.0#
            For row_i_noeud = row_max_zone + 1 To row_max_noeud Step 1
                pipotage_double_1 = Nodes(row_i_noeud).x_qgis
                pipotage_double_1 = pipotage_double_1 - zone(mon_row_i_zone_local).x_qgis
                pipotage_double_1 = pipotage_double_1 * pipotage_double_1
                If pipotage_double_1 < dist_min_au_carre_en_m Then
                    pipotage_double_2 = Nodes(row_i_noeud).y_qgis
                    pipotage_double_2 = pipotage_double_2 - zone(mon_row_i_zone_local).y_qgis
                    pipotage_double_2 = pipotage_double_2 * pipotage_double_2
                    If pipotage_double_2 < dist_min_au_carre_en_m Then
                        pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                        If pipotage_double_4 < dist_min_au_carre_en_m Then
                            dist_min_au_carre_en_m = pipotage_double_4
                            Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone = row_i_noeud
                        End If
                    End If
                End If
            Next row_i_noeud
        End Function
        ''' <summary>
        ''' Turns a WKT LINESTRING or MULTILINESTRING into a plain list of numbers separated by
        ''' spaces. The example above becomes "6.295943593187086 50.74698650219883
        ''' 6.297547493287103 50.74684550130186", with two spaces where the comma was, so whoever
        ''' splits it must skip empty pieces.
        ''' </summary>
        Public Function Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(ByVal ma_chaine_a_epurer_1_en_string As String) As String
            'LINESTRING (6.295943593187086 50.74698650219883, 6.297547493287103 50.74684550130186)
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace(Chr(34), "")
            ' "LINESTRING " goes first, so "MULTILINESTRING ((" becomes "MULTI((" and the next two
            ' replaces clear it fully. The parts of a multi-line end up joined into one list of
            ' coordinates.
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("LINESTRING ", "")
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("MULTI", "")
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("((", "")
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("))", "")
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("(", "")
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace(")", "")
            ' Commas split coordinate pairs in WKT. Turning them into spaces leaves x and y
            ' alternating in a single list.
            ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace(",", " ")
            Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet = ma_chaine_a_epurer_1_en_string
        End Function
        ''' <summary>
        ''' Same clean-up for a WKT POINT: "POINT (6.29 50.74)", with or without the CSV quotes,
        ''' becomes "6.29 50.74".
        ''' </summary>
        Public Function Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(ByVal ma_chaine_a_epurer_2_en_string As String) As String
            'POINT (6.295943593187086 50.74698650219883)
            ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace(Chr(34), "")
            ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("POINT ", "")
            ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("(", "")
            ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace(")", "")
            ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace(",", " ")
            Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet = ma_chaine_a_epurer_2_en_string
        End Function

        ''' <summary>
        ''' The destination counts as reached when row_zone_arrivee has a potential below
        ''' cout_gen_trajet_max in either the second_sub_mode_de_fin_de_trajet_possible column or
        ''' the sub_mode_de_debut_du_trajet column.
        ''' </summary>
        Public Function Zone_dest_atteinte() As Boolean
            Zone_dest_atteinte = False
            If potentiel_du_row_noeud_depuis_O(row_zone_arrivee, second_sub_mode_de_fin_de_trajet_possible) < cout_gen_trajet_max Then Zone_dest_atteinte = True
            If potentiel_du_row_noeud_depuis_O(row_zone_arrivee, sub_mode_de_debut_du_trajet) < cout_gen_trajet_max Then Zone_dest_atteinte = True
        End Function

        ''' <summary>
        ''' Splits on '\' and '/': "C:\a\b.csv" gives "b.csv", and a path ending in '\' gives "".
        ''' </summary>
        Public Function Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(ByVal nom_fichier_complet As String) As String
            nom_fichier_local = nom_fichier_complet
            ' Each pass drops everything up to and including the first '\' or '/', so mixed
            ' separators such as "a/b\c.csv" are handled too.
            While nom_fichier_local.Contains("\") Or nom_fichier_local.Contains("/")
                position_du_separateur_de_dossier_dans_la_chaine = nom_fichier_local.IndexOfAny({"\"c, "/"c})
                nom_fichier_local = nom_fichier_local.Substring(position_du_separateur_de_dossier_dans_la_chaine + 1, nom_fichier_local.Length - (position_du_separateur_de_dossier_dans_la_chaine + 1))
            End While
            Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete = nom_fichier_local
        End Function
        Public Function Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete(ByVal adresse_fichier_complete_local As String) As String
            ' The path must start with folder_de_l_application_et_folder_root & "\". Only that
            ' length is skipped, the prefix itself is not compared; a shorter path (the "0" that a
            ' cancelled folder picker stores) is returned as it is.
            adresse_locale_local = If(adresse_fichier_complete_local.Length < (folder_de_l_application_et_folder_root & "\").Length, adresse_fichier_complete_local, adresse_fichier_complete_local.Substring((folder_de_l_application_et_folder_root & "\").Length))
            Recupere_l_adresse_locale_du_fichier_avec_extension_depuis_l_adresse_complete = adresse_locale_local
        End Function
        ''' <summary>
        ''' Removes characters from the end as long as any '.' is left, which cuts at the first dot
        ''' and not only at the extension: "data.v2.csv" gives "data", and ".csv" gives "".
        ''' </summary>
        Public Function Recupere_le_nom_du_fichier_ss_extension_depuis_l_adresse_complete(ByVal nom_fichier_complet As String) As String
            nom_fichier_local = Recupere_le_nom_du_fichier_avec_extension_depuis_l_adresse_complete(nom_fichier_complet)
            While nom_fichier_local.Contains(".")
                nom_fichier_local = Supprime_le_dernier_char(nom_fichier_local)
            End While
            Recupere_le_nom_du_fichier_ss_extension_depuis_l_adresse_complete = nom_fichier_local
        End Function

	    ''' <summary>
	    ''' Puts a rough run-time estimate in TextBox_Estimated_Calculation_Time. With L links, Z
	    ''' zones and F = scenarios × matrices × iterations, it takes seconds = 3 + (L/10000)^1.7 ×
	    ''' Z^1.7 × F / 1500, times 2 or 8 depending on the arbo option. Example: L = 10000, Z =
	    ''' 100, F = 1, no arbo gives 3 + 2512/1500, about 4.7, shown as "5 seconds".
	    ''' </summary>
	    Public Sub Calcul_et_affiche_le_temps_de_calcul_estime()
		    'fontions utilitaires pour calculer la duree estimee dun calcul long et / ou afficher des messages de suivi du deroulement
            estimated_calc_time = ""
            pipotage_double_4 = 1.0#
            ' The product starts from the Double 1.0, so every multiplication is done in Double
            ' and large counts cannot overflow an Integer.
            pipotage_double_4 = pipotage_double_4 * nbre_de_scenarios * row_max_matrices_trips_input_utilisees * Nbre_d_iterations_max
            'Processing ten thousand link*zone combinaisons and 1500 link*scenario*zone*assigned_trip Takes One second(about one minute with arbo 1 or 120  minutes with arbo 2 if qgis on my laptop from 2015
            If row_max_link_dont_connecteurs > 0 And row_max_zone > 0 Then
                pipotage_double_2 = row_max_link_dont_connecteurs / 10000.0#
                pipotage_double_2 = pipotage_double_2 ^ 1.7
                pipotage_double_2 = pipotage_double_2 * row_max_zone ^ 1.7
            Else
                ' With no links or zones counted yet, nbre_max_troncons stands for both, and
                ' nbre_max_troncons / 200 takes the place of the zone count.
                pipotage_double_2 = nbre_max_troncons / 10000.0#
                pipotage_double_2 = pipotage_double_2 ^ 1.7
                pipotage_double_2 = pipotage_double_2 * (nbre_max_troncons / 200.0#) ^ 1.7
            End If
            pipotage_double_2 = pipotage_double_2 * pipotage_double_4
            pipotage_double_2 = pipotage_double_2 / 1500.0#
            ' Tree-file output makes the estimate twice as long for option 1 and eight times as
            ' long for option 2.
            If creer_les_fichiers_arbo_0_1_2 = 1 Then pipotage_double_2 = pipotage_double_2 * 2.0#
            If creer_les_fichiers_arbo_0_1_2 = 2 Then pipotage_double_2 = pipotage_double_2 * 8.0#
            pipotage_double_2 = 3.0# + pipotage_double_2
            If pipotage_double_2 < 1.0# Then pipotage_double_2 = 1.0#
            ' Above 3600 s the time is shown in hours, above 60 s in minutes. Math.Round goes to
            ' the even number on .5, so 90 s shows as "2 min" and 150 s also as "2 min".
            If pipotage_double_2 > 3600.0# Then
                'en heures
                estimated_calc_time = CStr(Math.Round(pipotage_double_2 / 3600.0#)) & " hour(s)"
            ElseIf pipotage_double_2 > 60.0# Then
                'en minutes
                estimated_calc_time = CStr(Math.Round(pipotage_double_2 / 60.0#)) & " min"
            Else
                'en secondes
                estimated_calc_time = CStr(Math.Round(pipotage_double_2)) & " seconds"
            End If
            TextBox_Estimated_Calculation_Time.Text = estimated_calc_time
            ' DoEvents lets the text box repaint before the long calculation that follows holds
            ' the UI thread.
            Application.DoEvents()
        End Sub
    End Class
