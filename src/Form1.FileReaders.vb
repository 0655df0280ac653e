' Loads tabular data into the shared 1-based string grid array_du_fichier_txt_data_input from
' three sources: a delimited file on disk, a GeoJSON file with one feature per line, and CSV text
' already held in memory. Each loader redimensions the grid with one spare row and column, blanks
' it, fills it cell by cell, then cleans the cells, for example by stripping surrounding quotes.
' Progress lives in class fields (ligne, colonne, quote_est_ouverte, le_fichier_existe and the row
' and column counts), so callers read those fields after a load. Smaller helpers count separators
' outside quotes, build date stamps for file names and create output folders. A final routine runs
' the parameter loaders in a fixed sequence.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' For each line, builds a copy with every quoted segment removed, then adds that line's
    ''' commas, semicolons and points to the running totals. For example, a,"b,c";d becomes a,;d,
    ''' which adds one comma, one semicolon and no point.
    ''' </summary>
    Public Sub Compte_les_car_speciaux_hors_quotes_du_fichier_csv(ByVal nom_fichier_csv_adresse_complete_local As String)
        commaCount = 0
        semicolonCount = 0
        pointCount = 0
        lineCount = 0
        For Each ma_ligne_en_cours As String In File.ReadLines(nom_fichier_csv_adresse_complete_local)
            ' Quote state is reset on each line, so an unmatched quote only hides the rest of its
            ' own line.
            Est_entre_Quotes = False
            ligne_sans_entre_quotes = ""
            For i As Integer = 0 To ma_ligne_en_cours.Length - 1
                un_char = ma_ligne_en_cours(i)
                ' Quote characters are never copied; they only flip the inside/outside state.
                If un_char = ControlChars.Quote Then
                    Est_entre_Quotes = Not Est_entre_Quotes
                Else
                    If Not Est_entre_Quotes Then
                        ligne_sans_entre_quotes = ligne_sans_entre_quotes & CStr(un_char)
                    End If
                End If
            Next i
            ' Split returns one more part than there are separators, so subtracting one gives the
            ' count; an empty line yields one part and adds zero.
            commaCount = commaCount + (ligne_sans_entre_quotes.Split(","c)).Length - 1
            semicolonCount = semicolonCount + (ligne_sans_entre_quotes.Split(";"c)).Length - 1
            pointCount = pointCount + (ligne_sans_entre_quotes.Split("."c)).Length - 1
            ' lineCount counts every line, including empty ones.
            lineCount = lineCount + 1
        Next ma_ligne_en_cours
    End Sub
    ''' <summary>
    ''' Builds three stamps from the current local time: YYMMDD_HHhMM, YYMMDD_HHh and YYMMDD.
    ''' </summary>
    Public Sub Recupere_la_date_actuelle()
        Dim maintenant As Date = Date.Now
        ' Subtracting 2000 leaves the last two digits for years 2010 to 2099; this part is not
        ' zero-padded.
        annee_as_string = CStr(maintenant.Year - 2000)
        month_as_string = CStr(maintenant.Month)
        If maintenant.Month < 10 Then
            ' Month, day, hour and minute are padded to two digits, so month 3 becomes 03 and
            ' minute 5 becomes 05.
            month_as_string = "0" & month_as_string
        End If
        day_as_string = CStr(maintenant.Day)
        If maintenant.Day < 10 Then
            day_as_string = "0" & day_as_string
        End If
        hour_as_string = CStr(maintenant.Hour)
        If maintenant.Hour < 10 Then
            hour_as_string = "0" & hour_as_string
        End If
        min_as_string = CStr(maintenant.Minute)
        If maintenant.Minute < 10 Then
            min_as_string = "0" & min_as_string
        End If
        date_nom_fichier_avec_les_minutes = annee_as_string & month_as_string & day_as_string & "_" & hour_as_string & "h" & min_as_string
        date_nom_fichier_sans_les_minutes = annee_as_string & month_as_string & day_as_string & "_" & hour_as_string & "h"
        date_nom_fichier_sans_les_heures = annee_as_string & month_as_string & day_as_string
    End Sub
    Public Sub Cree_directory_only_if_doesn_t_exist(nom_du_directory_local As String)
        ' Creates the folder only when it is absent, so the call can be repeated for a folder that
        ' already exists.
        If Not My.Computer.FileSystem.DirectoryExists(nom_du_directory_local) Then
            My.Computer.FileSystem.CreateDirectory(nom_du_directory_local)
        End If
    End Sub
    ''' <summary>
    ''' Takes the running executable's file name without its extension and strips characters from
    ''' the front until a digit leads.
    ''' </summary>
    Public Sub Recupere_le_num_de_version_du_programme()
        Dim fichier_sans_ext_as_string As String = ""
        fichier_sans_ext_as_string = Path.GetFileNameWithoutExtension(System.Diagnostics.Process.GetCurrentProcess.MainModule.FileName)
        ' Stops at the first leading digit or when one character is left; Prog12 becomes 12, and a
        ' name with no digit shrinks to its last character, so Prog becomes g.
        Do While Not Char_est_chiffre(Premier_char_de(fichier_sans_ext_as_string)) And fichier_sans_ext_as_string.Length > 1
            fichier_sans_ext_as_string = Supprime_le_premier_char(fichier_sans_ext_as_string)
        Loop
    End Sub
    Public Sub Cree_dossier_des_resultats_svg()
        ' Both SVG output folders are created only if missing, so an existing folder's contents
        ' are kept.
        Cree_directory_only_if_doesn_t_exist(dossier_reseau_output_svg)
        Cree_directory_only_if_doesn_t_exist(dossier_reseau_output_arbos_svg)
    End Sub
    Public Sub Cree_dossier_des_resultats_qgis()
        Cree_directory_only_if_doesn_t_exist(dossier_racine_output_result_qgis)
    End Sub
    Public Sub Cree_dossier_des_matrices_calees()
        ' The folder name is row 14 of the translation table in the current language column,
        ' placed under the trip-matrices folder with a trailing backslash, so later code can
        ' append file names directly.
        dossier_racine_output_matrices_calees = adresse_complete_trip_matrices_folder & "\" & array_translation_string(14, column_lang) & "\"
        Cree_directory_only_if_doesn_t_exist(dossier_racine_output_matrices_calees)
    End Sub
    ''' <summary>
    ''' Reads only lines that begin with the exact text { "type": "Feature", "properties": {, so
    ''' each feature must sit on one line with that spacing. Each such line is flattened into a
    ''' comma list and split into one grid row, numbered by feature count rather than file line. The
    ''' first feature row is then searched for the coordinates column, and true, false and null
    ''' words are normalised.
    ''' </summary>
    Public Sub Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_geojson_en_cours_avec_decimal_delimiter_dot(ByVal nbr_de_lignes_local2 As Integer, ByVal nbr_de_colonnes_local2 As Integer, ByVal nom_fichier_geojson_adresse_complete_local As String)
        Dim char_as_string_lu As String
        ' Bounds are one larger than requested and only indices from 1 upward are blanked, so row
        ' 0 and column 0 stay Nothing and the spare last row and column are never written.
        ReDim array_du_fichier_txt_data_input(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2
                array_du_fichier_txt_data_input(ligne, colonne) = ""
            Next colonne
        Next ligne
        If File.Exists(nom_fichier_geojson_adresse_complete_local) Then
            le_fichier_existe = True
            nombre_de_colonnes_du_fichier = 0
            Using file_as_csv_file As New System.IO.StreamReader(nom_fichier_geojson_adresse_complete_local)
            ligne = 0
            nombre_de_lignes_data_du_fichier_geojson = 0
            ' ligne counts physical lines, header lines included, so the row limit also caps how
            ' many file lines are read.
            Do Until file_as_csv_file.Peek = -1 Or ligne = nbr_de_lignes_local2
                ligne += 1
                Ligne_en_cours_as_string = file_as_csv_file.ReadLine
                ' The crs line is kept verbatim only when it starts with no indentation.
                If Ligne_en_cours_as_string.StartsWith(ControlChars.Quote & "crs" & ControlChars.Quote & ": { ") Then
                    ligne_crs_du_file_geojson = Ligne_en_cours_as_string
                End If
                quote_est_ouverte = False
                If Ligne_en_cours_as_string.Length > 8 AndAlso Ligne_en_cours_as_string.StartsWith("{ " & ControlChars.Quote & "type" & ControlChars.Quote & ": " & ControlChars.Quote & "Feature" & ControlChars.Quote & ", " & ControlChars.Quote & "properties" & ControlChars.Quote & ": {") Then
                    nombre_de_lignes_data_du_fichier_geojson = nombre_de_lignes_data_du_fichier_geojson + 1
                    Dim reste_tempo_de_la_ligne As String = ""
                    reste_de_la_ligne = Ligne_en_cours_as_string
                    ' Character filter: quoted text and the quote marks themselves are kept;
                    ' outside quotes braces, brackets and spaces are dropped, colons become commas
                    ' and other characters, including commas, are kept. A line such as { "type":
                    ' "Feature", "properties": { "id": 7, "name": "A" }, "geometry": { "type":
                    ' "Point", "coordinates": [ 1.5, 2.5 ] } } becomes
                    ' "type","Feature","properties","id",7,"name","A","geometry","type","Point","coordinates",1.5,2.5.
                    Do Until reste_de_la_ligne.Length = 0
                        char_as_string_lu = Premier_char_de(reste_de_la_ligne)
                        reste_de_la_ligne = Supprime_le_premier_char(reste_de_la_ligne)
                        If char_as_string_lu = ControlChars.Quote Then
                            quote_est_ouverte = Not quote_est_ouverte
                        End If
                        If char_as_string_lu = ControlChars.Quote Then reste_tempo_de_la_ligne += char_as_string_lu
                        If quote_est_ouverte AndAlso char_as_string_lu <> ControlChars.Quote Then
                            reste_tempo_de_la_ligne += char_as_string_lu
                        End If
                        If Not quote_est_ouverte AndAlso char_as_string_lu <> ControlChars.Quote Then
                            If char_as_string_lu <> "{" AndAlso char_as_string_lu <> "}" AndAlso char_as_string_lu <> "[" AndAlso char_as_string_lu <> "]" AndAlso char_as_string_lu <> ":" AndAlso char_as_string_lu <> " " Then
                                reste_tempo_de_la_ligne += char_as_string_lu
                            End If
                            If char_as_string_lu = ":" Then reste_tempo_de_la_ligne += ","
                        End If
                    Loop
                    If quote_est_ouverte Then MsgBox("Line " & CStr(ligne) & " of file " & nom_fichier_geojson_adresse_complete_local & " : Quotes opened and not closed", MsgBoxStyle.Information)
                    '  si il contient non "properties" ni "geometry" apres "type" : il apporte des infos en plus ou passe "geometry" apres "type"
                    reste_tempo_de_la_ligne = reste_tempo_de_la_ligne.Replace(ControlChars.Quote & "type" & ControlChars.Quote & "," & ControlChars.Quote & "Feature" & ControlChars.Quote & "," & ControlChars.Quote & "properties" & ControlChars.Quote & ",", "")
                    ' After the leading "type","Feature","properties", prefix is removed, this
                    ' collapses "geometry","type", so the example reads
                    ' "id",7,"name","A","geometry","Point","coordinates",1.5,2.5.
                    reste_tempo_de_la_ligne = reste_tempo_de_la_ligne.Replace(ControlChars.Quote & "geometry" & ControlChars.Quote & "," & ControlChars.Quote & "type" & ControlChars.Quote & ",", ControlChars.Quote & "geometry" & ControlChars.Quote & ",")
                    ' A trailing comma is dropped first so that the comma appended next never
                    ' produces an empty last cell.
                    If Dernier_char_de(reste_tempo_de_la_ligne) = "," Then reste_tempo_de_la_ligne = Supprime_le_dernier_char(reste_tempo_de_la_ligne)
                    If Not reste_tempo_de_la_ligne = "" Then
                        ' The appended comma terminates the final field, so the scan below always
                        ' finds an end for it.
                        reste_tempo_de_la_ligne = reste_tempo_de_la_ligne & ","
                        reste_de_la_ligne = reste_tempo_de_la_ligne
                        colonne = 0
                        Do
                            colonne = colonne + 1
                            nbre_car = -1
                            cellule_string = ""
                            ' Advances to the first comma outside quotes; Substring then takes the
                            ' text before it and Remove discards the text plus that comma. The
                            ' example yields nine cells: "id", 7, "name", "A", "geometry",
                            ' "Point", "coordinates", 1.5, 2.5.
                            Do
                                nbre_car = nbre_car + 1
                                If reste_de_la_ligne.Substring(nbre_car, 1) = ControlChars.Quote Then quote_est_ouverte = Not quote_est_ouverte
                            Loop Until (quote_est_ouverte = False And reste_de_la_ligne.Substring(nbre_car, 1) = ",") Or nbre_car = reste_de_la_ligne.Length - 1
                            cellule_string = reste_de_la_ligne.Substring(0, nbre_car)
                            reste_de_la_ligne = reste_de_la_ligne.Remove(0, nbre_car + 1)
                            array_du_fichier_txt_data_input(nombre_de_lignes_data_du_fichier_geojson, colonne) = cellule_string
                        Loop Until reste_de_la_ligne.Length = 0 Or colonne = nbr_de_colonnes_local2
                        If quote_est_ouverte Then MsgBox("Line " & CStr(ligne) & " of file " & nom_fichier_geojson_adresse_complete_local & " : Quotes opened and not closed", MsgBoxStyle.Information)
                        ' nombre_de_colonnes_du_fichier ends as the widest row seen.
                        If colonne > nombre_de_colonnes_du_fichier Then nombre_de_colonnes_du_fichier = colonne
                    End If
                End If
            Loop
            End Using
            ' A cell longer than one character that starts and ends with a quote loses both; a
            ' lone quote character is left unchanged.
            For ligne = 1 To nbr_de_lignes_local2
                For colonne = 1 To nbr_de_colonnes_local2
                    cell_string = array_du_fichier_txt_data_input(ligne, colonne)
                    If cell_string.Length > 1 Then
                        premier_caractere_de_la_chaine = Premier_char_de(cell_string)
                        dernier_caractere_de_la_chaine = Dernier_char_de(cell_string)
                        If premier_caractere_de_la_chaine = ControlChars.Quote And dernier_caractere_de_la_chaine = ControlChars.Quote Then
                            cell_string = Supprime_le_premier_char(cell_string)
                            cell_string = Supprime_le_dernier_char(cell_string)
                            array_du_fichier_txt_data_input(ligne, colonne) = cell_string
                        End If
                    End If
                Next colonne
            Next ligne
            ' Searches only the first feature row for the cell coordinates, which is 7 in the
            ' example. If no cell matches, the loop stops at the last column, so
            ' colonne_coordinates then equals the column limit.
            colonne_coordinates = 0
            ligne = 1
            colonne = 0
            Do
                colonne = colonne + 1
            Loop Until array_du_fichier_txt_data_input(ligne, colonne) = "coordinates" Or colonne = nbr_de_colonnes_local2
            colonne_coordinates = colonne
        Else
            le_fichier_existe = False
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    There is NO file : " & nom_fichier_geojson_adresse_complete_local)
        End If
        ' Runs whether or not the file existed. Exact matches of vrai or true become 1, while
        ' faux, false and null become empty.
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2
                If array_du_fichier_txt_data_input(ligne, colonne) = "vrai" Then array_du_fichier_txt_data_input(ligne, colonne) = "1"
                If array_du_fichier_txt_data_input(ligne, colonne) = "true" Then array_du_fichier_txt_data_input(ligne, colonne) = "1"
                If array_du_fichier_txt_data_input(ligne, colonne) = "faux" Then array_du_fichier_txt_data_input(ligne, colonne) = ""
                If array_du_fichier_txt_data_input(ligne, colonne) = "false" Then array_du_fichier_txt_data_input(ligne, colonne) = ""
                If array_du_fichier_txt_data_input(ligne, colonne) = "null" Then array_du_fichier_txt_data_input(ligne, colonne) = ""
            Next colonne
        Next ligne
    End Sub
    ''' <summary>
    ''' Splits each line on the chosen column separator, keeping separators inside quotes, and
    ''' stores it in the grid row matching its physical line number, so an empty line leaves a blank
    ''' row. Surrounding quotes are then stripped and decimal cells are rewritten with the system
    ''' separator.
    ''' </summary>
    Public Sub Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours_avec_choix_delimiter(ByVal nbr_de_lignes_local2 As Integer, ByVal nbr_de_colonnes_local2 As Integer, ByVal nom_fichier_csv_adresse_complete_local As String)
        ReDim array_du_fichier_txt_data_input(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2
                array_du_fichier_txt_data_input(ligne, colonne) = ""
            Next colonne
        Next ligne
        If File.Exists(nom_fichier_csv_adresse_complete_local) Then
            ' Runs before any line is read; the split below uses
            ' car_separateur_colonne_csv_input_files.
            Choix_commas_ou_semicolons_du_fichier_d_entree_csv_en_cours(nom_fichier_csv_adresse_complete_local)
            le_fichier_existe = True
            nombre_de_lignes_du_fichier_csv = 0
            nombre_de_colonnes_du_fichier = 0
            Using file_as_csv_file As New StreamReader(nom_fichier_csv_adresse_complete_local)
            ligne = 0
            Do Until file_as_csv_file.Peek = -1 Or ligne = nbr_de_lignes_local2
                ligne += 1
                Ligne_en_cours_as_string = file_as_csv_file.ReadLine
                quote_est_ouverte = False
                ' Empty lines are skipped without consuming a different row, so row numbers keep
                ' matching file lines.
                If Not Ligne_en_cours_as_string = "" Then
                    ' Appending a separator terminates the last field; with ; as separator,
                    ' a;"b;c";d becomes a;"b;c";d; and yields a, "b;c" and d.
                    Ligne_en_cours_as_string = Ligne_en_cours_as_string & car_separateur_colonne_csv_input_files
                    Dim reste_tempo_de_la_ligne As String = Ligne_en_cours_as_string
                    colonne = 0
                    Do
                        colonne = colonne + 1
                        nbre_car = -1
                        cellule_string = ""
                        Do
                            nbre_car = nbre_car + 1
                            If reste_tempo_de_la_ligne.Substring(nbre_car, 1) = ControlChars.Quote Then quote_est_ouverte = Not quote_est_ouverte
                        Loop Until (quote_est_ouverte = False And reste_tempo_de_la_ligne.Substring(nbre_car, 1) = car_separateur_colonne_csv_input_files) Or nbre_car = reste_tempo_de_la_ligne.Length - 1
                        ' The cell excludes the separator it stopped on; if a quote stays open the
                        ' scan runs to the end of the line and the whole remainder becomes one
                        ' cell.
                        cellule_string = reste_tempo_de_la_ligne.Substring(0, nbre_car)
                        reste_tempo_de_la_ligne = reste_tempo_de_la_ligne.Remove(0, nbre_car + 1)
                        array_du_fichier_txt_data_input(ligne, colonne) = cellule_string
                    Loop Until reste_tempo_de_la_ligne.Length = 0 Or colonne = nbr_de_colonnes_local2
                    If quote_est_ouverte Then MsgBox("Line " & CStr(ligne) & " of file " & nom_fichier_csv_adresse_complete_local & " : Quotes opened and not closed", MsgBoxStyle.Information)
                    If colonne > nombre_de_colonnes_du_fichier Then nombre_de_colonnes_du_fichier = colonne
                End If
            Loop
            ' The count includes skipped empty lines, since it is the last physical line number
            ' read.
            nombre_de_lignes_du_fichier_csv = ligne
            End Using
            For ligne = 1 To nbr_de_lignes_local2
                For colonne = 1 To nbr_de_colonnes_local2
                    cell_string = array_du_fichier_txt_data_input(ligne, colonne)
                    If cell_string.Length > 1 Then
                        premier_caractere_de_la_chaine = Premier_char_de(cell_string)
                        dernier_caractere_de_la_chaine = Dernier_char_de(cell_string)
                        If premier_caractere_de_la_chaine = ControlChars.Quote And dernier_caractere_de_la_chaine = ControlChars.Quote Then
                            cell_string = Supprime_le_premier_char(cell_string)
                            cell_string = Supprime_le_dernier_char(cell_string)
                            array_du_fichier_txt_data_input(ligne, colonne) = cell_string
                        End If
                    End If
                Next colonne
            Next ligne
            ' Cells accepted by Cell_est_decimal_non_nul_avec_point_ou_virgule have their point or
            ' comma swapped to the system decimal separator; with a comma system, 1.5 becomes 1,5.
            ' Other cells are left untouched.
            For ligne = 1 To nbr_de_lignes_local2
                For colonne = 1 To nbr_de_colonnes_local2
                    If Not array_du_fichier_txt_data_input(ligne, colonne) = "" Then
                        If Cell_est_decimal_non_nul_avec_point_ou_virgule(array_du_fichier_txt_data_input(ligne, colonne)) Then
                            If computer_system_decimal_separator = "," Then
                                array_du_fichier_txt_data_input(ligne, colonne) = array_du_fichier_txt_data_input(ligne, colonne).Replace(".", ",")
                            End If
                            If computer_system_decimal_separator = "." Then
                                array_du_fichier_txt_data_input(ligne, colonne) = array_du_fichier_txt_data_input(ligne, colonne).Replace(",", ".")
                            End If
                        End If
                    End If
                Next colonne
            Next ligne
        Else
            le_fichier_existe = False
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    There is NO file : " & nom_fichier_csv_adresse_complete_local)
        End If
    End Sub
    ''' <summary>
    ''' Parses in-memory text with no quote handling: rows end at vbNewLine and fields end at
    ''' car_separateur_colonne_csv_input_files.
    ''' </summary>
    Public Sub Redim_et_remplit_mon_tableau_a_partir_du_contenu_txt_brut_d_un_fichier_csv_passe_en_ressources_dans_propriete(ByVal nbr_de_lignes_local2 As Integer, ByVal nbr_de_colonnes_local2 As Integer, ByVal mon_contenu_txt_local As String)
        ReDim array_du_fichier_txt_data_input(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2
                array_du_fichier_txt_data_input(ligne, colonne) = ""
            Next colonne
        Next ligne
        ligne = 0
        colonne = 0
        ' string_reste_du_fichier shrinks as each row is consumed; the outer loop ends when it is
        ' empty.
        string_reste_du_fichier = mon_contenu_txt_local
        Do
            ligne += 1
            ' Column numbering restarts at 1 for each row.
            colonne = 1
            position_du_premier_lr_fin_de_ligne = string_reste_du_fichier.IndexOf(vbNewLine)
            If position_du_premier_lr_fin_de_ligne >= 0 Then
                Ligne_en_cours_as_string = string_reste_du_fichier.Substring(0, position_du_premier_lr_fin_de_ligne)
                ' Adding 2 skips both characters of vbNewLine, which is carriage return plus line
                ' feed.
                string_reste_du_fichier = string_reste_du_fichier.Remove(0, position_du_premier_lr_fin_de_ligne + 2)
                Do
                    ' Each found separator closes one cell; the text after the last separator
                    ' becomes the final cell, and a row ending in a separator adds no extra cell.
                    position_du_premier_pt_virgule_dans_la_chaine = Ligne_en_cours_as_string.IndexOf(car_separateur_colonne_csv_input_files)
                    If position_du_premier_pt_virgule_dans_la_chaine >= 0 Then
                        array_du_fichier_txt_data_input(ligne, colonne) = Ligne_en_cours_as_string.Substring(0, position_du_premier_pt_virgule_dans_la_chaine)
                        Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, position_du_premier_pt_virgule_dans_la_chaine + 1)
                        colonne += 1
                    Else
                        array_du_fichier_txt_data_input(ligne, colonne) = Ligne_en_cours_as_string
                        Ligne_en_cours_as_string = ""
                    End If
                Loop Until Ligne_en_cours_as_string.Length <= 0
            Else
                ' Handles a last row with no line break, so a;b then a line break then c fills row
                ' 1 with a and b and row 2 with c.
                If string_reste_du_fichier.Length > 0 Then
                    Ligne_en_cours_as_string = string_reste_du_fichier
                    string_reste_du_fichier = ""
                    Do
                        position_du_premier_pt_virgule_dans_la_chaine = Ligne_en_cours_as_string.IndexOf(car_separateur_colonne_csv_input_files)
                        If position_du_premier_pt_virgule_dans_la_chaine >= 0 Then
                            array_du_fichier_txt_data_input(ligne, colonne) = Ligne_en_cours_as_string.Substring(0, position_du_premier_pt_virgule_dans_la_chaine)
                            Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, position_du_premier_pt_virgule_dans_la_chaine + 1)
                            colonne += 1
                        Else
                            array_du_fichier_txt_data_input(ligne, colonne) = Ligne_en_cours_as_string
                            Ligne_en_cours_as_string = ""
                        End If
                    Loop Until Ligne_en_cours_as_string.Length <= 0
                Else
                    ' Empty input, or text ending in a line break, ends the loop here; empty input
                    ' leaves the grid blank.
                    string_reste_du_fichier = ""
                End If
            End If
        Loop Until string_reste_du_fichier.Length <= 0
    End Sub
    ''' <summary>
    ''' Calls each loader in this order, then runs the computation-time estimate last, after all of
    ''' them have returned.
    ''' </summary>
    Public Sub Programme_Part_5a_de_7_affecte_les_variables_parametres_cree_des_erreurs()
        Charge_lang_et_speed()
        Charge_les_variables_des_noms_de_fichiers_input_csv_fait()
        Charge_les_variables_des_scenarios_csv_fait()
        Charge_les_variables_calculation_du_prog_csv_fait()
        Charge_les_variables_veh_1_parent_types_csv_fait()
        Charge_les_variables_veh_2_sub_parent_types_link_autorization_csv_fait()
        Charge_les_variables_veh_3_types_trips_csv_fait()
        Charge_les_variables_du_fichier_categories_troncons_fait()
        Charge_les_variables_courbes_fait()
        Charge_les_variables_miscellaneous_du_prog_csv_fait()
        Calcul_et_affiche_le_temps_de_calcul_estime()
    End Sub
End Class
