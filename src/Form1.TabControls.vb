' Builds the parameter editing screen at run time from a grid of row and column cell descriptions,
' placing separators, titles, labels, text boxes, check boxes, help marks and folder icons on
' seven panels. Each row is routed to a panel by comparing its index with the first-row constants,
' so every tab's content is a contiguous range of rows. A running vertical offset moves down row
' by row, while a horizontal offset restarts at each row and grows as each cell's controls are
' added left to right. Once all rows are placed, check boxes in fixed row ranges are gathered into
' groups and passed to the exclusivity routine, so the layout loop must run first.
Imports System.IO
Imports System.Drawing


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Private Const nombre_max_de_reseaux_const As Integer = 24
    Private Const nombre_max_de_scenarios_const As Integer = 41
    Private Const nbre_col_supp_du_tableau_links As Integer = 30
    ''' <summary>
    ''' Width in pixels of every separator line, drawn from x 0, so it sets the visible span of each
    ''' tab's dividers.
    ''' </summary>
    Private Const longueur_ligne_de_separation_dans_les_tabs As Integer = 740
    ''' <summary>
    ''' Each of these constants is the first parameter row shown on its tab; rows below 27 go to the
    ''' Files panel. The panel routing tests them in ascending order with Is &lt;, so they must stay
    ''' sorted, and changing one moves rows between panels.
    ''' </summary>
    Private Const premiere_ligne_du_tab_scenarios As Integer = 27
    Private Const premiere_ligne_du_tab_vehicles As Integer = 172
    Private Const premiere_ligne_du_tab_link_categories As Integer = 224
    Private Const premiere_ligne_du_tab_calculations As Integer = 280
    Private Const premiere_ligne_du_tab_miscellaneous As Integer = 302
    Private Const premiere_ligne_du_tab_curves As Integer = 324



#Region "affichage_des_cases"
    ''' <summary>
    ''' Walks every parameter row from 4 to nbre_de_lignes_du_file_parameter and, for each of up to
    ''' 17 columns, adds the controls that ui_cell describes at the current x and y offsets. It
    ''' reads var_array_parameters_string for text box values and speed_in_kph_unit for one heading,
    ''' and it writes the shared fields decalage_y_affichage, decalage_x_en_colonnes,
    ''' hauteur_de_ligne and la_ligne_est_vide. Controls get names built from zero-padded row and
    ''' column numbers so other code can find them by name.
    ''' </summary>
    Public Sub Affichage_des_cases()
        Dim largeur_ligne As Integer
        Dim i As Integer
        Dim j As Integer
        Dim labelline As Label
        Dim targetPanel As Panel
        Dim labeltitre As Label
        Dim textBoxCell As TextBox
        Dim checkBoxCell As CheckBox
        Dim checkbox_panel_0_6_lig As List(Of CheckBox)
        Dim checkbox37_130 As List(Of CheckBox)
        Dim checkbox_130_170_lig As List(Of CheckBox)
        Dim checkbox_227_242_lig As List(Of CheckBox)
        Dim Helplabel As Label

        ' The Files panel content starts 40 px from the top; each later panel restarts its
        ' vertical offset at 35 instead.
        decalage_y_affichage = 40
        decalage_x_en_colonnes = 0

        ' Rows 1 to 3 are never shown; the upper bound comes from the loaded parameter file's row
        ' count.
        For i = 4 To nbre_de_lignes_du_file_parameter
            ' Per-row state: the row height is the tallest element placed in it, x restarts at the
            ' left edge, and the row stays empty unless something is added.
            hauteur_de_ligne = 0
            decalage_x_en_colonnes = 0
            la_ligne_est_vide = True

            ' The vertical offset is reset on the row just before each tab's first row, so the
            ' next panel's content starts near its top rather than continuing below the previous
            ' panel's rows.
            If i = premiere_ligne_du_tab_scenarios - 1 Then decalage_y_affichage = 35
            If i = premiere_ligne_du_tab_vehicles - 1 Then decalage_y_affichage = 35
            If i = premiere_ligne_du_tab_link_categories - 1 Then decalage_y_affichage = 35
            If i = premiere_ligne_du_tab_calculations - 1 Then decalage_y_affichage = 35
            If i = premiere_ligne_du_tab_miscellaneous - 1 Then decalage_y_affichage = 35
            If i = premiere_ligne_du_tab_curves - 1 Then decalage_y_affichage = 35

            ' A gap of 24 is added above a separator line. Its 4 px height becomes the row height
            ' unless a title or cell is taller.
            If est_ligne_de_separation_a_afficher_avant(i) = True Then
                decalage_y_affichage = decalage_y_affichage + 24

                largeur_label = longueur_ligne_de_separation_dans_les_tabs
                labelline = New Label()
                labelline.Name = "Label_line_" & i.ToString
                labelline.BorderStyle = BorderStyle.Fixed3D
                labelline.AutoSize = False
                ' Sets the starting row height to the separator's own 4 px; a title or measured
                ' label on the same row can raise it.
                hauteur_de_ligne = 4
                labelline.Height = hauteur_de_ligne
                labelline.Width = largeur_label
                labelline.Location = New Point(0, decalage_y_affichage)
                ' The first matching Case wins, so a row goes to the panel of the first boundary
                ' it falls below; for example row 200 is not below 27 or 172 but is below 224, so
                ' it lands on the Vehicles panel.
                Select Case i
                    Case Is < premiere_ligne_du_tab_scenarios
                        targetPanel = dynamicPanel_Parameters_Files_1
                    Case Is < premiere_ligne_du_tab_vehicles
                        targetPanel = dynamicPanel_Parameters_Scenarios_2
                    Case Is < premiere_ligne_du_tab_link_categories
                        targetPanel = dynamicPanel_Parameters_Vehicles_3
                    Case Is < premiere_ligne_du_tab_calculations
                        targetPanel = dynamicPanel_Parameters_Link_Categories_4
                    Case Is < premiere_ligne_du_tab_miscellaneous
                        targetPanel = dynamicPanel_Parameters_Calculation_5
                    Case Is < premiere_ligne_du_tab_curves
                        targetPanel = dynamicPanel_Parameters_Miscellaneous_7
                    Case Else
                        targetPanel = dynamicPanel_Curves_6
                End Select
                targetPanel.Controls.Add(labelline)
                la_ligne_est_vide = False
            End If


            ' A title is drawn at x 0 in large bold blue text and does not move the horizontal
            ' offset, so cells on the same row start at the left edge too.
            If est_titre_a_afficher(i) <> "" Then
                labeltitre = New Label()
                labeltitre.Name = "Label_title_" & i.ToString
                labeltitre.Text = est_titre_a_afficher(i)
                labeltitre.Font = New Font("Segoe UI", 20, FontStyle.Bold)
                labeltitre.ForeColor = Color.Blue
                labeltitre.AutoSize = True
                labeltitre.Location = New Point(0, decalage_y_affichage)
                Select Case i
                    Case Is < premiere_ligne_du_tab_scenarios
                        targetPanel = dynamicPanel_Parameters_Files_1
                    Case Is < premiere_ligne_du_tab_vehicles
                        targetPanel = dynamicPanel_Parameters_Scenarios_2
                    Case Is < premiere_ligne_du_tab_link_categories
                        targetPanel = dynamicPanel_Parameters_Vehicles_3
                    Case Is < premiere_ligne_du_tab_calculations
                        targetPanel = dynamicPanel_Parameters_Link_Categories_4
                    Case Is < premiere_ligne_du_tab_miscellaneous
                        targetPanel = dynamicPanel_Parameters_Calculation_5
                    Case Is < premiere_ligne_du_tab_curves
                        targetPanel = dynamicPanel_Parameters_Miscellaneous_7
                    Case Else
                        targetPanel = dynamicPanel_Curves_6
                End Select
                targetPanel.Controls.Add(labeltitre)
                ' AutoSize titles are not measured here, so a 50 px floor keeps the next row below
                ' the 20 pt text.
                If hauteur_de_ligne < 50 Then hauteur_de_ligne = 50
                la_ligne_est_vide = False
            End If

            ' Within one column the order is fixed: label, text box, check box, help mark, folder
            ' icon; each one that exists is placed at the running x and pushes x to the right for
            ' the next.
            For j = 1 To 17

                ' A positive label width is what marks a cell as having a label; zero or less
                ' means no label in this column.
                If ui_cell(i, j).label_largeur > 0 Then
                    Dim labelui As New Label()

                    cell_string = ui_cell(i, j).label_txt_a_afficher
                    ' Row 227 column 4 ignores the stored heading and shows the free-flow speed
                    ' heading in the unit chosen by speed_in_kph_unit.
                    If i = 227 And j = 3 + 1 Then
                        If speed_in_kph_unit Then
                            cell_string = "Free-flow Speed (km/h)"
                        Else
                            cell_string = "Free-flow Speed (mi/h)"
                        End If
                    End If
                    ' Names are zero-padded to three digits, for example row 9 column 2 gives
                    ' Label_009_002.
                    labelui.Name = "Label_" & i.ToString("D3") & "_" & j.ToString("D3")
                    labelui.Text = cell_string

                    If ui_cell(i, j).label_bold Then
                        labelui.Font = New Font(labelui.Font, labelui.Font.Style Or FontStyle.Bold)
                    End If
                    largeur_label = ui_cell(i, j).label_largeur
                    labelui.Width = largeur_label
                    labelui.AutoSize = False
                    labelui.MaximumSize = New Size(largeur_label, 0)      'la hauteur sera ajustée en fonction du nombre de ligne de texte
                    labelui.TextAlign = ContentAlignment.MiddleLeft

                    ' Alignment checks run in order, so right alignment overrides centering when
                    ' both flags are set, and both override the left default.
                    If ui_cell(i, j).label_a_centrer Then
                        labelui.TextAlign = ContentAlignment.MiddleCenter
                    End If
                    If ui_cell(i, j).label_a_droite Then
                        labelui.TextAlign = ContentAlignment.MiddleRight
                    End If
                    ' Row 81 column 3 is the one label aligned to the top and, after measuring,
                    ' switched to AutoSize.
                    If i = 8 + 64 + 9 And j = 3 Then
                        labelui.TextAlign = ContentAlignment.TopLeft
                    End If


                    labelui.ForeColor = Color.Black
                    If ui_cell(i, j).label_color_is_gray Then
                        labelui.ForeColor = Color.Gray
                    End If

                    ' Height is measured with word wrap at the fixed label width, so long text
                    ' grows downward; the tallest label sets the row height and thus how far the
                    ' next row moves down.
                    Dim text_size As Size = TextRenderer.MeasureText(labelui.Text, labelui.Font, New Size(labelui.Width, Integer.MaxValue), TextFormatFlags.WordBreak)
                    labelui.Height = text_size.Height
                    If text_size.Height > hauteur_de_ligne Then hauteur_de_ligne = text_size.Height

                    If i = 8 + 64 + 9 And j = 3 Then
                        labelui.AutoSize = True
                    End If

                    ' These rows carry the folder icons; their labels are held at 18 px and
                    ' bottom-aligned so the text lines up with the icon, whatever height was
                    ' measured.
                    If i = 9 Or i = 11 Or i = 13 Or i = 18 Or i = 20 Then
                        labelui.Height = 18
                        labelui.TextAlign = ContentAlignment.BottomLeft
                    End If

                    ' Every column after the first gets a 25 px gap before its label, except row
                    ' 39, which uses only 5 px.
                    If j > 1 Then
                        If i = 39 Then
                            decalage_x_en_colonnes = decalage_x_en_colonnes + 5
                        Else
                            decalage_x_en_colonnes = decalage_x_en_colonnes + 25            'espacement apres label
                        End If
                    End If
                    ' From row 26 on, labels sit 4 px lower than the controls on the same row;
                    ' rows before that keep them level.
                    If i > premiere_ligne_du_tab_scenarios - 2 Then
                        labelui.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage + 4)
                    Else
                        labelui.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage)
                    End If
                    Select Case i
                        Case Is < premiere_ligne_du_tab_scenarios
                            targetPanel = dynamicPanel_Parameters_Files_1
                        Case Is < premiere_ligne_du_tab_vehicles
                            targetPanel = dynamicPanel_Parameters_Scenarios_2
                        Case Is < premiere_ligne_du_tab_link_categories
                            targetPanel = dynamicPanel_Parameters_Vehicles_3
                        Case Is < premiere_ligne_du_tab_calculations
                            targetPanel = dynamicPanel_Parameters_Link_Categories_4
                        Case Is < premiere_ligne_du_tab_miscellaneous
                            targetPanel = dynamicPanel_Parameters_Calculation_5
                        Case Is < premiere_ligne_du_tab_curves
                            targetPanel = dynamicPanel_Parameters_Miscellaneous_7
                        Case Else
                            targetPanel = dynamicPanel_Curves_6
                    End Select
                    targetPanel.Controls.Add(labelui)
                    la_ligne_est_vide = False
                    ' Row 39 column 3 leaves an extra 30 px after the label before the next
                    ' control.
                    If i = 39 And j = 3 Then
                        decalage_x_en_colonnes = decalage_x_en_colonnes + labelui.Width + 30
                    Else
                        decalage_x_en_colonnes = decalage_x_en_colonnes + labelui.Width
                    End If
                End If

                ' The text box starts from the stored string for this row and column in
                ' var_array_parameters_string.
                If ui_cell(i, j).est_var_dynamic_textbox Then
                    cell_string = var_array_parameters_string(i, j)

                    textBoxCell = New TextBox()
                    textBoxCell.Name = "Tab_control_" & i.ToString("D3") & "_" & j.ToString("D3")
                    textBoxCell.Text = cell_string
                    ' The 80 px width is only provisional; the cell's own dynamic_textbox_largeur
                    ' replaces it a few lines below.
                    textBoxCell.Width = 80
                    textBoxCell.ForeColor = Color.Black
                    If ui_cell(i, j).label_color_is_gray Then
                        textBoxCell.ForeColor = Color.Gray
                    End If

                    textBoxCell.Width = ui_cell(i, j).dynamic_textbox_largeur
                    textBoxCell.MaximumSize = New Size(textBoxCell.Width, 0)

                    ' Rows 10, 12, 14, 19 and 21 add no gap before a text box, so their boxes sit
                    ' directly after the preceding control.
                    If j > 1 Then
                        If i <> 10 And i <> 10 + 1 + 1 And i <> 10 + 3 + 1 And
                       i <> 10 + 8 + 1 And i <> 10 + 10 + 1 Then
                            decalage_x_en_colonnes = decalage_x_en_colonnes + 25                'espacement avant textbox (et combo donc)
                        End If
                    End If
                    textBoxCell.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage)
                    Select Case i
                        Case Is < premiere_ligne_du_tab_scenarios
                            targetPanel = dynamicPanel_Parameters_Files_1
                        Case Is < premiere_ligne_du_tab_vehicles
                            targetPanel = dynamicPanel_Parameters_Scenarios_2
                        Case Is < premiere_ligne_du_tab_link_categories
                            targetPanel = dynamicPanel_Parameters_Vehicles_3
                        Case Is < premiere_ligne_du_tab_calculations
                            targetPanel = dynamicPanel_Parameters_Link_Categories_4
                        Case Is < premiere_ligne_du_tab_miscellaneous
                            targetPanel = dynamicPanel_Parameters_Calculation_5
                        Case Is < premiere_ligne_du_tab_curves
                            targetPanel = dynamicPanel_Parameters_Miscellaneous_7
                        Case Else
                            targetPanel = dynamicPanel_Curves_6
                    End Select
                    targetPanel.Controls.Add(textBoxCell)
                    la_ligne_est_vide = False
                    decalage_x_en_colonnes = decalage_x_en_colonnes + textBoxCell.Width
                End If

                If ui_cell(i, j).est_checkbox Then
                    checkBoxCell = New CheckBox()
                    checkBoxCell.Text = ""
                    checkBoxCell.AutoSize = False
                    checkBoxCell.Width = ui_cell(i, j).checkbox_largeur     'Si on met (19, 17) ça a l'avantage de bien aligner le bas des boutons radio
                    checkBoxCell.Checked = False                            '(un checkbox est légèrement plus petit qu'un combo ou une Textbox)
                    ' Check boxes use the same Tab_control_ name pattern as text boxes, so a
                    ' lookup by row and column finds whichever control the cell holds.
                    checkBoxCell.Name = "Tab_control_" & i.ToString("D3") & "_" & j.ToString("D3")

                    If j > 1 Then
                        ' Rows 39 to 41 get no extra gap before a check box, so their boxes sit
                        ' right after the previous control.
                        If i >= 31 + 8 + 0 And i <= 41 Then
                            decalage_x_en_colonnes = decalage_x_en_colonnes
                        End If
                        ' Rows 42 to 129 add the standard 25 px gap before each later check box.
                        If i > 41 And i < 108 + 22 Then
                            decalage_x_en_colonnes = decalage_x_en_colonnes + 25
                        End If

                        If i >= 108 + 22 And i <= 169 + 1 Then     'tableau de 2 colonnes + une colonne label en 3
                            If j = 2 Then
                                decalage_x_en_colonnes = decalage_x_en_colonnes + 25 + 28       'espacement entre l'espace entre label colonne 1 (started at) et ses colonnes de checkbox (elles mêmes espacées de 25)
                            End If
                            ' Column 3 in rows 130 to 170 gets 43 px before it; together with the
                            ' 7 px trimmed after it, this spaces the third check box in that
                            ' range.
                            If j = 3 Then
                                decalage_x_en_colonnes = decalage_x_en_colonnes + 25 + 18
                            End If
                        End If
                        If i >= 204 + 2 And i <= 219 + 2 Then           '(centroïds file names)
                            decalage_x_en_colonnes = decalage_x_en_colonnes + 25 + 16       'espacement avant le premier checkbox du texte associé au label initial (qui ne va pas beaucoup s'afficher puisqu'il est en lecture seule)
                        End If
                    End If
                    ' Check boxes are placed at the row's base y, without the 4 px drop used for
                    ' labels.
                    checkBoxCell.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage)
                    Select Case i
                        Case Is < premiere_ligne_du_tab_scenarios
                            targetPanel = dynamicPanel_Parameters_Files_1
                        Case Is < premiere_ligne_du_tab_vehicles
                            targetPanel = dynamicPanel_Parameters_Scenarios_2
                        Case Is < premiere_ligne_du_tab_link_categories
                            targetPanel = dynamicPanel_Parameters_Vehicles_3
                        Case Is < premiere_ligne_du_tab_calculations
                            targetPanel = dynamicPanel_Parameters_Link_Categories_4
                        Case Is < premiere_ligne_du_tab_miscellaneous
                            targetPanel = dynamicPanel_Parameters_Calculation_5
                        Case Is < premiere_ligne_du_tab_curves
                            targetPanel = dynamicPanel_Parameters_Miscellaneous_7
                        Case Else
                            targetPanel = dynamicPanel_Curves_6
                    End Select
                    targetPanel.Controls.Add(checkBoxCell)
                    la_ligne_est_vide = False
                    ' The third check box in rows 130 to 170 gives back 7 px of its width, pulling
                    ' the following control closer.
                    If i >= 108 + 22 And i <= 169 + 1 And j = 3 Then
                        decalage_x_en_colonnes = decalage_x_en_colonnes + ui_cell(i, j).checkbox_largeur - 7
                    Else
                        decalage_x_en_colonnes = decalage_x_en_colonnes + ui_cell(i, j).checkbox_largeur
                    End If
                End If

                ' A non-empty tooltip text adds a help element after the cell's other controls;
                ' its Tag holds the row index so click handlers can tell which row was clicked.
                If ui_cell(i, j).est_tooltip_texte_a_afficher <> "" Then
                    cell_string = ui_cell(i, j).est_tooltip_texte_a_afficher

                    If Not String.IsNullOrEmpty(cell_string) Then
                        Helplabel = New Label()
                        Helplabel.Name = "HelpLabel_" & i.ToString("D3") & "_" & j.ToString("D3")
                        Helplabel.TextAlign = ContentAlignment.MiddleCenter
                        Helplabel.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                        Helplabel.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage)

                        Helplabel.Cursor = Cursors.Hand
                        Dim longueur_texte As Integer
                        longueur_texte = cell_string.Length
                        Helplabel.Tag = i

                        If j > 1 Then
                            ' Help marks after the first column sit 3 px away from the previous
                            ' control.
                            decalage_x_en_colonnes = decalage_x_en_colonnes + 3
                        End If
                        Helplabel.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage)

                        ' These four texts produce a wide, bordered explanation box showing the
                        ' text itself instead of a question mark; any other text becomes a hover
                        ' tooltip.
                        If cell_string = "File Structure Description ?" Or cell_string = "Data Structure Description ?" Or
                            cell_string = "Matrix file names description" Or cell_string = "Time(Flow) curves" Then
                            Helplabel.Font = New Font("Segoe UI", 9, FontStyle.Regular)
                            Helplabel.ForeColor = Color.Gray  ' Définit la couleur en gris pour meilleur affichage de ces explications
                            Helplabel.BackColor = Color.FromArgb(255, 255, 230)
                            Helplabel.BorderStyle = BorderStyle.Fixed3D
                            Helplabel.Size = New Size(170, 20)
                            Helplabel.Text = cell_string
                            ' The explanation box is pinned at x 530 on its row, not at the
                            ' running offset, so it lines up at the same place on every row that
                            ' has one.
                            Helplabel.Location = New Point(530, decalage_y_affichage)
                            ' Click handlers are attached by row: 9 links, 11 zones, 13 PR file,
                            ' 18 matrix, the first Vehicles row, 203 matrix file names and the
                            ' first Curves row; on any other row the box shows text but ignores
                            ' clicks.
                            If i = 9 Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_links
                            End If
                            If i = 9 + 2 Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_zones
                            End If
                            If i = 9 + 4 Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_pr
                            End If
                            If i = 18 Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_matrix
                            End If
                            If i = premiere_ligne_du_tab_vehicles Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_vehicles
                            End If
                            If i = 203 Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_matrix_file_name
                            End If

                            If i = premiere_ligne_du_tab_curves Then
                                AddHandler Helplabel.Click, AddressOf HelpLabel_Click_curves
                            End If

                        Else
                            If Helplabel IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell_string) Then
                                Helplabel.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                                Helplabel.ForeColor = Color.Blue
                                Helplabel.BackColor = Color.FromArgb(255, 255, 230)
                                ' Other help texts become a 20 by 20 blue question mark whose full
                                ' text appears only in the tooltip.
                                Helplabel.Size = New Size(20, 20)
                                Helplabel.Text = "?"
                                ' The delay and ShowAlways settings belong to the single
                                ' helpTooltip component, not to each label, so whichever branch
                                ' runs last sets them for every tooltip.
                                helpTooltip.SetToolTip(Helplabel, cell_string)
                                helpTooltip.InitialDelay = 1100     ' Durée avant l'affichage du tooltip (en ms)
                                helpTooltip.ReshowDelay = 100      ' Durée avant de réafficher le tooltip (en ms)
                                helpTooltip.AutoPopDelay = 8000    ' Durée d'affichage du tooltip (en ms)
                                helpTooltip.ShowAlways = False     ' Afficher le tooltip uniquement si on est actif
                            End If
                        End If
                        Select Case i
                            Case Is < premiere_ligne_du_tab_scenarios
                                targetPanel = dynamicPanel_Parameters_Files_1
                            Case Is < premiere_ligne_du_tab_vehicles
                                targetPanel = dynamicPanel_Parameters_Scenarios_2
                            Case Is < premiere_ligne_du_tab_link_categories
                                targetPanel = dynamicPanel_Parameters_Vehicles_3
                            Case Is < premiere_ligne_du_tab_calculations
                                targetPanel = dynamicPanel_Parameters_Link_Categories_4
                            Case Is < premiere_ligne_du_tab_miscellaneous
                                targetPanel = dynamicPanel_Parameters_Calculation_5
                            Case Is < premiere_ligne_du_tab_curves
                                targetPanel = dynamicPanel_Parameters_Miscellaneous_7
                            Case Else
                                targetPanel = dynamicPanel_Curves_6
                        End Select
                        targetPanel.Controls.Add(Helplabel)

                    End If
                    la_ligne_est_vide = False
                    ' The offset always advances by 20 px, matching the question mark's width; the
                    ' wider explanation box is pinned at x 530 and does not push later controls.
                    decalage_x_en_colonnes = decalage_x_en_colonnes + 20
                End If

                ' The folder icon rows all fall before row 27, so they are Files tab rows, and the
                ' icon is added only in the first column.
                If (i = 9 Or i = 11 Or i = 13 Or i = 18 Or i = 20) And j = 1 Then
                    If i = 9 Or i = 11 Or i = 13 Then
                        cell_string = "Choose a geojson file"
                    End If
                    If i = 18 Or i = 20 Then
                        cell_string = "Choose a folder"
                    End If
                    Dim Folderlabel As New Label()
                    ' The icon reuses the HelpLabel_ name pattern, so a lookup by that name for
                    ' row 9, 11, 13, 18 or 20 column 1 returns this icon.
                    Folderlabel.Name = "HelpLabel_" & i.ToString("D3") & "_" & j.ToString("D3")
                    Folderlabel.Text = ""
                    Folderlabel.Font = New Font("Segoe UI", 10, FontStyle.Bold)
                    Folderlabel.Size = New Size(20, 19)
                    ' The shared icon resource is scaled to 20 by 17 so it fits the 20 by 19
                    ' label.
                    Dim folderIcon As New Bitmap(My.Resources.folder_icon_2, New Size(20, 17))
                    Folderlabel.Image = folderIcon
                    Folderlabel.TextAlign = ContentAlignment.MiddleCenter
                    Folderlabel.Cursor = Cursors.Hand
                    Folderlabel.ForeColor = Color.Blue
                    ' The background matches the Files panel so only the icon shows.
                    Folderlabel.BackColor = dynamicPanel_Parameters_Files_1.BackColor
                    Dim longueur_texte_icone As Integer
                    longueur_texte_icone = cell_string.Length
                    ' Tag carries the row number, like the help labels, for handlers that need it.
                    Folderlabel.Tag = i
                    If Folderlabel IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell_string) Then
                        helpTooltip.SetToolTip(Folderlabel, cell_string)
                    End If
                    helpTooltip.InitialDelay = 1100     ' Durée avant l'affichage du tooltip (en ms)
                    helpTooltip.ReshowDelay = 100      ' Durée avant de réafficher le tooltip (en ms)
                    helpTooltip.AutoPopDelay = 8000    ' Durée d'affichage du tooltip (en ms)
                    helpTooltip.ShowAlways = True

                    If j > 1 Then
                        decalage_x_en_colonnes = decalage_x_en_colonnes + 20 + 25
                    End If
                    Folderlabel.Location = New Point(decalage_x_en_colonnes, decalage_y_affichage)
                    ' Rows 9, 11 and 13 open a file chooser for links, zones and PR; rows 18 and
                    ' 20 choose the matrix and result folders.
                    If i = 9 Then
                        AddHandler Folderlabel.Click, AddressOf Open_Links_File_with_Icon_Click
                    End If
                    If i = 9 + 2 Then
                        AddHandler Folderlabel.Click, AddressOf Open_File_zones_Icon_Click
                    End If
                    If i = 9 + 4 Then
                        AddHandler Folderlabel.Click, AddressOf Open_File_PR_Icon_Click
                    End If
                    If i = 18 Then
                        AddHandler Folderlabel.Click, AddressOf Select_matrix_Folder_with_Icon_Click
                    End If
                    If i = 20 Then
                        AddHandler Folderlabel.Click, AddressOf Select_result_Folder_with_Icon_Click
                    End If
                    ' Added straight to the Files panel without the row routing, which holds only
                    ' because these rows are below the Scenarios start row.
                    dynamicPanel_Parameters_Files_1.Controls.Add(Folderlabel)
                    la_ligne_est_vide = False
                    ' Advances 18 px, a little less than the icon's 20 px width, so the following
                    ' control sits close to the icon.
                    decalage_x_en_colonnes = decalage_x_en_colonnes + 18
                End If
            Next

            ' A configured extra spacing replaces the measured row height rather than adding to
            ' it, and it forces the row to count as non-empty even with no controls.
            If affichage_decalage_vertical_supp_apres_la_ligne(i) > 0 Then
                hauteur_de_ligne = affichage_decalage_vertical_supp_apres_la_ligne(i)
                la_ligne_est_vide = False
            End If
            If la_ligne_est_vide = False Then           'sinon on ne cale rien : on ne l'affiche pas, et décalage_y ne change pas
                ' Rows advance by 14 px plus their height; for example a title-only row adds 14 +
                ' 50 = 64 px, and a separator-only row adds 24 before and 14 + 4 after, 42 px in
                ' all.
                decalage_y_affichage = decalage_y_affichage + 14 + hauteur_de_ligne
            End If
        Next

        'On crée les listes de radio button par intervalles successifs
        checkbox_panel_0_6_lig = Create_list_of_CheckBoxes(dynamicPanel_Parameters_Scenarios_2, 33, 36, 2, 2)
        ' The checkbox groups are built after the loop, once every checkbox is on its panel. The
        ' groups are rows 33 to 36, row 39 alone,
        ' and rows 130 to 170, all on Scenarios, plus rows 206 to 221 on Vehicles. These bounds
        ' must follow the row-range spacing rules above.
        checkbox37_130 = Create_list_of_CheckBoxes(dynamicPanel_Parameters_Scenarios_2, 39, 39, 2, 5)
        ' Rows 130 to 170 on the Scenarios panel form one group; its row bounds are the same ones
        ' used above for the two-column check box spacing.
        checkbox_130_170_lig = Create_list_of_CheckBoxes(dynamicPanel_Parameters_Scenarios_2, 108 + 22, 169 + 1, 3, 3)
        ' Rows 206 to 221 are looked up on the Vehicles panel, matching the row range that gets
        ' the 41 px check box spacing above.
        checkbox_227_242_lig = Create_list_of_CheckBoxes(dynamicPanel_Parameters_Vehicles_3, 204 + 2, 219 + 2, 8, 8)

        ' Each list is passed on its own, so the groups are handled separately and check boxes in
        ' different groups are never mixed.
        Make_exclusive_checkboxes(checkbox_panel_0_6_lig)
        Make_exclusive_checkboxes(checkbox37_130)
        Make_exclusive_checkboxes(checkbox_130_170_lig)
        Make_exclusive_checkboxes(checkbox_227_242_lig)

    End Sub
#End Region


End Class
