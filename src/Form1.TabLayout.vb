Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Builds the per-row layout tables for the settings tabs. The one-dimensional arrays are
    ''' indexed by row, and ui_cell is indexed by (row, column). A later assignment to the same cell
    ''' overrides an earlier one. A row given by a named constant can therefore be overwritten by a
    ''' literal further down if the two values coincide. Every row index used here must stay within
    ''' 1..380 and every column within 1..20, or the array access throws.
    ''' </summary>
    Public Sub Prog_0_Mise_en_forme_des_tabs()
        ' i holds the row index and j the column index for every loop below. Each For header sets
        ' i again, so no loop depends on where the previous one stopped.
        Dim i As Integer
        Dim j As Integer

        ' ReDim without Preserve discards everything an earlier call stored, so each run rebuilds
        ' the whole layout. Row 0 is never written in this method.
        ReDim est_ligne_de_separation_a_afficher_avant(nbre_de_lignes_du_file_parameter)
        ' All three row tables have the same upper bound as the first dimension of ui_cell, so any
        ' row that gets a separator or an extra spacing value can also get a title.
        ReDim est_titre_a_afficher(nbre_de_lignes_du_file_parameter)
        ReDim affichage_decalage_vertical_supp_apres_la_ligne(nbre_de_lignes_du_file_parameter)
        ' The second bound, nbre_de_colonnes_du_file_parameter, caps the column index. The widest
        ' table set up here, the link categories at rows 227 to 277, uses columns 1 through 14.
        ReDim ui_cell(nbre_de_lignes_du_file_parameter, nbre_de_colonnes_du_file_parameter)
        ' Rows 1 to nbre_de_lignes_du_file_parameter are reset; row 0 and column 0 of ui_cell are
        ' never touched.
        For i = 1 To nbre_de_lignes_du_file_parameter
            ' The explicit False, "" and 0 matter most for the strings. After ReDim they would be
            ' Nothing, while after this loop each string field listed here holds an empty string
            ' in rows 1 and up, so reading its length needs no null check.
            est_ligne_de_separation_a_afficher_avant(i) = False
            est_titre_a_afficher(i) = ""
            affichage_decalage_vertical_supp_apres_la_ligne(i) = 0
            For j = 1 To nbre_de_colonnes_du_file_parameter
                ' The assignments below reach only chosen cells, and every other cell keeps the
                ' value it gets here. A field added to the cell type therefore needs its own reset
                ' line in this loop.
                ui_cell(i, j).label_bold = False
                ui_cell(i, j).label_a_centrer = False
                ui_cell(i, j).label_a_droite = False
                ui_cell(i, j).label_largeur = 0
                ui_cell(i, j).label_txt_a_afficher = ""
                ui_cell(i, j).label_color_is_gray = False
                ui_cell(i, j).est_var_dynamic_textbox = False
                ui_cell(i, j).dynamic_textbox_largeur = 0
                ui_cell(i, j).est_checkbox = False
                ui_cell(i, j).checkbox_largeur = 0
                ui_cell(i, j).est_tooltip_texte_a_afficher = ""
            Next
        Next
        ' Each flag draws a separator above the given row, not below it.
        est_ligne_de_separation_a_afficher_avant(15) = True
        ' The separators at 44, 73, 124, 185 and 202 each sit one row above a numbered section
        ' title (45, 74, 125, 186, 203), and 15 sits one row above FOLDERS at 16. Moving a title
        ' row means moving its separator with it.
        est_ligne_de_separation_a_afficher_avant(38) = True
        est_ligne_de_separation_a_afficher_avant(44) = True
        est_ligne_de_separation_a_afficher_avant(73) = True
        est_ligne_de_separation_a_afficher_avant(124) = True
        est_ligne_de_separation_a_afficher_avant(185) = True
        est_ligne_de_separation_a_afficher_avant(202) = True
        ' Rows 325 and 334 sit three rows above the curve titles "Hour" at 328 and "DAY" at 337.
        est_ligne_de_separation_a_afficher_avant(325) = True
        est_ligne_de_separation_a_afficher_avant(334) = True

        ' Titles are keyed by row. Several rows come from constants such as
        ' premiere_ligne_du_tab_scenarios, so changing a tab's first row moves its title with it.
        est_titre_a_afficher(6) = "NETWORKS FILES (QGis layers in ""geojson"" format)"
        ' The title at row 6 heads the three file labels at rows 9, 11 and 13. FOLDERS heads the
        ' two folder labels at rows 18 and 20.
        est_titre_a_afficher(16) = "FOLDERS"
        est_titre_a_afficher(premiere_ligne_du_tab_scenarios) = "SCENARIOS"
        ' Each numbered title comes a few rows before its table header: 45 before the networks
        ' header at 47, 74 before the matrices header at 80 with the prefix row 78 between them,
        ' and 125 before the scenarios header at 129.
        est_titre_a_afficher(45) = "1 - NETWORKS"
        est_titre_a_afficher(74) = "2 - TRIPS MATRICES"
        est_titre_a_afficher(125) = "3 - SCENARIOS"
        est_titre_a_afficher(premiere_ligne_du_tab_vehicles) = "VEHICLES"
        ' These titles serve the vehicle tables the same way: 174 before the class header at 176,
        ' 186 before 191 and 203 before 205. The gray notes at 187 and 204 fall between title and
        ' header.
        est_titre_a_afficher(174) = "1 - CLASS"
        est_titre_a_afficher(186) = "2 - SUB CLASS = LINK AUTHORISATION"
        est_titre_a_afficher(203) = "3 - SUB SUB CLASS = TRIPS MATRIX"
        est_titre_a_afficher(premiere_ligne_du_tab_link_categories) = "LINKS CATEGORIES"
        est_titre_a_afficher(premiere_ligne_du_tab_calculations) = "Calculation"
        ' "Miscellaneous" is keyed by the literal 303. The spacing, width and text of that section
        ' use premiere_ligne_du_tab_miscellaneous, so this title does not follow that constant if
        ' it changes.
        est_titre_a_afficher(303) = "Miscellaneous"
        est_titre_a_afficher(premiere_ligne_du_tab_curves) = "CURVES Time(Flow)"
        ' "Hour" and "DAY" head two tables of the same shape. Their headers are rows 329 and 338,
        ' each with three numbered curve rows below.
        est_titre_a_afficher(328) = "Hour"
        est_titre_a_afficher(337) = "DAY"

        ' Extra vertical space inserted after the given row.
        affichage_decalage_vertical_supp_apres_la_ligne(5) = 25
        affichage_decalage_vertical_supp_apres_la_ligne(8) = 10
        ' Rows 9 to 14 alternate between labels and textboxes. Each file label row (9, 11, 13)
        ' gets 18 extra units and each textbox row (10, 12) gets 42. The last textbox row, 14,
        ' gets 20 just before the separator at 15.
        affichage_decalage_vertical_supp_apres_la_ligne(9) = 18
        affichage_decalage_vertical_supp_apres_la_ligne(10) = 42
        affichage_decalage_vertical_supp_apres_la_ligne(11) = 18
        affichage_decalage_vertical_supp_apres_la_ligne(12) = 42
        affichage_decalage_vertical_supp_apres_la_ligne(13) = 18
        affichage_decalage_vertical_supp_apres_la_ligne(14) = 20
        affichage_decalage_vertical_supp_apres_la_ligne(15) = 0
        affichage_decalage_vertical_supp_apres_la_ligne(17) = 0
        ' The folder rows repeat the file pattern: 18 after the label at 18, 42 after its textbox
        ' at 19, and 18 after the label at 20. Row 21, the last textbox, gets no extra space.
        affichage_decalage_vertical_supp_apres_la_ligne(18) = 18
        affichage_decalage_vertical_supp_apres_la_ligne(19) = 42
        affichage_decalage_vertical_supp_apres_la_ligne(20) = 18
        ' Row 36 is the last time-period row. Its 35 units come before the separator row 38 and
        ' the arborescence choice at 39.
        affichage_decalage_vertical_supp_apres_la_ligne(36) = 35
        affichage_decalage_vertical_supp_apres_la_ligne(79) = 10
        ' Rows 187 and 204 carry the multi-line gray notes of the authorisation and matrix
        ' sections. Each gets 50 extra units before its table header, at 191 and 205.
        affichage_decalage_vertical_supp_apres_la_ligne(187) = 50
        affichage_decalage_vertical_supp_apres_la_ligne(204) = 50
        ' Row 226 lies between the category note at 225 and the header at 227. Row 229 is the
        ' second fixed category row, so its 25 units separate it from the editable rows that start
        ' at 230.
        affichage_decalage_vertical_supp_apres_la_ligne(226) = 10
        affichage_decalage_vertical_supp_apres_la_ligne(229) = 25
        affichage_decalage_vertical_supp_apres_la_ligne(premiere_ligne_du_tab_miscellaneous) = 25

        ' Column 1 widths.
        ui_cell(5, 1).label_largeur = 560

        ' Row 7 is narrower than the 560 of row 5. Its text is built from three lines joined by
        ' two vbCrLf breaks.
        ui_cell(7, 1).label_largeur = 400
        ' The "Time period" header at row 31 is 194 wide, while the four period labels under it
        ' share 180.
        ui_cell(31, 1).label_largeur = 194
        ' The time-period rows 33 to 36 share width 180.
        For i = 33 To 36
            ui_cell(i, 1).label_largeur = 180
        Next
        ui_cell(39, 1).label_largeur = 180
        ui_cell(41, 1).label_largeur = 180
        ' This loop starts on header row 47, so the "ID" header and the 24 numbered network rows
        ' share one column width of 30.
        For i = 47 To 71
            ui_cell(i, 1).label_largeur = 30
        Next
        ui_cell(78, 1).label_largeur = 150
        ' The matrices table repeats the same layout. Header 80 and its 42 numbered rows share
        ' width 30.
        For i = 80 To 122
            ui_cell(i, 1).label_largeur = 30
        Next
        ' Header row 129 gets the same width 30 as its 41 numbered rows even though no column 1
        ' text is set for it.
        ui_cell(129, 1).label_largeur = 30
        For i = 130 To 170
            ui_cell(i, 1).label_largeur = 30
        Next
        ' The vehicle class table uses a narrower ID column, 20, for header 176 and its six rows
        ' 177 to 182.
        For i = 176 To 182
            ui_cell(i, 1).label_largeur = 20
        Next
        ' Rows 187 to 189 all get the full width 560 (and gray at 272 to 274). Only row 187
        ' receives text here.
        ui_cell(187, 1).label_largeur = 560
        ui_cell(188, 1).label_largeur = 560
        ui_cell(189, 1).label_largeur = 560
        ' This ID column is 80 wide for header 191 and its nine rows. Its header carries "Id =
        ' Link Autorization" instead of the short "ID" of the other tables.
        For i = 191 To 200
            ui_cell(i, 1).label_largeur = 80
        Next
        ui_cell(204, 1).label_largeur = 560
        ' The loop starts at header 205, which has no column 1 text, so the header cell and the 16
        ' numbered rows share width 20.
        For i = 205 To 221
            ui_cell(i, 1).label_largeur = 20
        Next
        ui_cell(225, 1).label_largeur = 560
        ' Categories use width 30 from header 227 through row 277, and that range includes the two
        ' fixed rows 228 and 229.
        For i = 227 To 277
            ui_cell(i, 1).label_largeur = 30
        Next
        ' Calculation labels are 220 wide in column 1, each beside a 90-wide textbox in column 2
        ' of the same row. Rows 284, 286, 289, 290, 292, 294 and 295 get no column 1 width here.
        ui_cell(282, 1).label_largeur = 220
        ui_cell(283, 1).label_largeur = 220
        ui_cell(285, 1).label_largeur = 220
        ui_cell(287, 1).label_largeur = 220
        ui_cell(288, 1).label_largeur = 220
        ui_cell(291, 1).label_largeur = 220
        ui_cell(293, 1).label_largeur = 220
        For i = 296 To 299
            ui_cell(i, 1).label_largeur = 220
        Next
        ' The row named by premiere_ligne_du_tab_miscellaneous gets the full width 560, like the
        ' notes at 5, 187 and 204. Its text is the deprecation warning set further down.
        ui_cell(premiere_ligne_du_tab_miscellaneous, 1).label_largeur = 560
        ' The rows 309, 310 and 317 to 319 follow the calculation layout: a 220-wide label in
        ' column 1 and a 90-wide textbox in column 2.
        ui_cell(309, 1).label_largeur = 220
        ui_cell(310, 1).label_largeur = 220
        ui_cell(317, 1).label_largeur = 220
        ui_cell(318, 1).label_largeur = 220
        ui_cell(319, 1).label_largeur = 220
        ' The ID column of both curve tables is 30 wide, for the headers 329 and 338 and their
        ' three rows each.
        For i = 329 To 332
            ui_cell(i, 1).label_largeur = 30
        Next
        For i = 338 To 341
            ui_cell(i, 1).label_largeur = 30
        Next
        ' Column 2 widths for the file and folder labels. Their textboxes sit on the row below
        ' each label.
        ui_cell(9, 2).label_largeur = 180
        ui_cell(11, 2).label_largeur = 180
        ui_cell(13, 2).label_largeur = 250
        ' Row 18 is 470 wide to hold the longest label of the block. Its textbox at row 19 is 700.
        ui_cell(18, 2).label_largeur = 470
        ui_cell(20, 2).label_largeur = 250
        ui_cell(31, 2).label_largeur = 40

        ' The network name header is 190 wide, while the name textboxes under it (rows 48 to 71)
        ' are 220.
        ui_cell(47, 2).label_largeur = 190

        ui_cell(80, 2).label_largeur = 200

        ' Scenario header widths in columns 2 to 5 are 70, 110, 70 and 90. The cells below match
        ' in columns 2, 4 and 5 (checkbox 70, textboxes 70 and 90). Only the column 3 header is
        ' wider than its 70-wide checkbox.
        ui_cell(129, 2).label_largeur = 70

        ui_cell(176, 2).label_largeur = 102
        ' Authorisation header widths in columns 2 to 5 (130, 80, 80, 50) equal the textbox widths
        ' of rows 192 to 200 in those columns. In column 6 the header is 40 and the textbox is 60.
        ui_cell(191, 2).label_largeur = 130
        ui_cell(205, 2).label_largeur = 200
        ui_cell(227, 2).label_largeur = 80
        ' In the fixed rows 228 and 229, columns 2, 5, 6 and 7 are 80 wide and column 14 is 300.
        ' These equal the textbox widths of rows 230 to 277 in the same columns, so each fixed
        ' value takes the room of the box it stands in for.
        ui_cell(228, 2).label_largeur = 80
        ui_cell(229, 2).label_largeur = 80
        ' The formula text in column 2 is 90 wide in both curve tables, in the header rows and in
        ' the three curve rows.
        ui_cell(329, 2).label_largeur = 90
        ui_cell(330, 2).label_largeur = 90
        ui_cell(331, 2).label_largeur = 90
        ui_cell(332, 2).label_largeur = 90
        ui_cell(338, 2).label_largeur = 90
        ui_cell(339, 2).label_largeur = 90
        ui_cell(340, 2).label_largeur = 90
        ui_cell(341, 2).label_largeur = 90

        ' The period codes in column 3 are 60 wide and sit beside the 15-wide checkboxes in column
        ' 2.
        ui_cell(33, 3).label_largeur = 60
        ui_cell(34, 3).label_largeur = 60
        ui_cell(35, 3).label_largeur = 60
        ui_cell(36, 3).label_largeur = 60
        ' In row 39, the 165-wide two-line note in column 3 lies between the checkboxes in columns
        ' 2 and 4, and the 50-wide "All links" label follows in column 5.
        ui_cell(39, 3).label_largeur = 165
        For i = 47 To 71
            ui_cell(i, 3).label_largeur = 70
        Next
        ' Only row 81 of the matrices table gets a column 3 cell. It is 460 wide, bold, and holds
        ' "Automatically updated".
        ui_cell(81, 3).label_largeur = 460
        ui_cell(129, 3).label_largeur = 110
        ui_cell(191, 3).label_largeur = 80
        ' Trips-matrix header widths in columns 2, 3 and 4 (200, 50, 80) equal the textbox widths
        ' of rows 206 to 221. The column 5 header is 102 while its boxes are 125.
        ui_cell(205, 3).label_largeur = 50
        ui_cell(227, 3).label_largeur = 82
        ui_cell(329, 3).label_largeur = 62
        ui_cell(338, 3).label_largeur = 62

        ' Column 4 headers: 70 over the scenario network ID boxes, and 80 over both the
        ' authorisation and trips-matrix boxes.
        ui_cell(129, 4).label_largeur = 70
        ui_cell(191, 4).label_largeur = 80
        ui_cell(205, 4).label_largeur = 80
        ui_cell(227, 4).label_largeur = 80

        ' Column 4 of the curve rows holds the 110-wide " x ( flow / capacity ) ^ " text. The
        ' header rows get the same width with no text.
        ui_cell(329, 4).label_largeur = 110
        ui_cell(330, 4).label_largeur = 110
        ui_cell(331, 4).label_largeur = 110
        ui_cell(332, 4).label_largeur = 110
        ui_cell(338, 4).label_largeur = 110
        ui_cell(339, 4).label_largeur = 110
        ui_cell(340, 4).label_largeur = 110
        ui_cell(341, 4).label_largeur = 110

        ' In the category header, columns 5 and 6 are 59 wide and the fixed rows below them are
        ' 80.
        ui_cell(39, 5).label_largeur = 50
        ui_cell(129, 5).label_largeur = 90
        ui_cell(191, 5).label_largeur = 50
        ui_cell(205, 5).label_largeur = 102
        ui_cell(227, 5).label_largeur = 59
        ui_cell(228, 5).label_largeur = 80
        ui_cell(229, 5).label_largeur = 80
        ui_cell(329, 5).label_largeur = 62
        ui_cell(338, 5).label_largeur = 62

        ui_cell(191, 6).label_largeur = 40
        ui_cell(227, 6).label_largeur = 59
        ui_cell(228, 6).label_largeur = 80
        ui_cell(229, 6).label_largeur = 80
        ui_cell(329, 6).label_largeur = 115
        ui_cell(338, 6).label_largeur = 115

        ui_cell(191, 7).label_largeur = 50
        ui_cell(227, 7).label_largeur = 80
        ui_cell(228, 7).label_largeur = 80
        ui_cell(229, 7).label_largeur = 80

        ui_cell(227, 8).label_largeur = 80

        ' Columns 9 and 10 of header 205 are 50 wide and hold "Pax" and "Matrix to calibrate".
        ui_cell(205, 9).label_largeur = 50
        ui_cell(227, 9).label_largeur = 80

        ui_cell(205, 10).label_largeur = 50
        ui_cell(227, 10).label_largeur = 80

        ' The cost_factor headers are 97 wide. The boxes beneath them take their width from
        ' nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson, set further down.
        ui_cell(227, 11).label_largeur = 97
        ui_cell(227, 12).label_largeur = 97
        ui_cell(227, 13).label_largeur = 97
        ui_cell(227, 14).label_largeur = 80
        ' The description labels of the fixed rows are 300 wide, the same as the description
        ' textboxes from row 230.
        ui_cell(228, 14).label_largeur = 300
        ui_cell(229, 14).label_largeur = 300

        ' Gray labels mark explanatory or secondary text. The numbered rows below each table
        ' header are gray while the header itself is not.
        ui_cell(5, 1).label_color_is_gray = True
        ui_cell(7, 1).label_color_is_gray = True
        ' The loop begins at row 32, one row above the first period, so row 32 is gray though it
        ' gets no text or width here.
        For i = 32 To 36
            ui_cell(i, 1).label_color_is_gray = True
        Next
        ' Row 41 is gray in column 1 and, at 288, in column 2, which is its checkbox cell.
        ui_cell(41, 1).label_color_is_gray = True
        ui_cell(129, 1).label_color_is_gray = True
        For i = 130 To 170
            ui_cell(i, 1).label_color_is_gray = True
        Next
        ' In the trips-matrix table, the note 204 and rows 206 to 221 are gray in column 1. Column
        ' 8 of the same rows is gray from 311, and header 205 is gray only in column 10.
        ui_cell(204, 1).label_color_is_gray = True
        For i = 206 To 221
            ui_cell(i, 1).label_color_is_gray = True
        Next
        ui_cell(227, 1).label_color_is_gray = True
        For i = 228 To 277
            ui_cell(i, 1).label_color_is_gray = True
        Next
        ' Among the calculation rows, 282, 283, 287 and 293 keep the normal color in column 1,
        ' while 285, 288, 291 and 296 to 299 are gray.
        ui_cell(187, 1).label_color_is_gray = True
        ui_cell(188, 1).label_color_is_gray = True
        ui_cell(189, 1).label_color_is_gray = True
        ui_cell(225, 1).label_color_is_gray = True
        ui_cell(285, 1).label_color_is_gray = True
        ui_cell(288, 1).label_color_is_gray = True
        ui_cell(291, 1).label_color_is_gray = True
        For i = 296 To 299
            ui_cell(i, 1).label_color_is_gray = True
        Next
        ui_cell(309, 1).label_color_is_gray = True
        ui_cell(310, 1).label_color_is_gray = True
        ui_cell(317, 1).label_color_is_gray = True
        ui_cell(318, 1).label_color_is_gray = True
        ui_cell(319, 1).label_color_is_gray = True

        ui_cell(41, 2).label_color_is_gray = True
        For i = 177 To 182
            ui_cell(i, 2).label_color_is_gray = True
        Next
        ' Gray in column 2 repeats the column 1 rows and adds row 289, which has no column 1
        ' label. The column 2 cells of 285, 288, 291 and 296 to 299 are textboxes.
        ui_cell(285, 2).label_color_is_gray = True
        ui_cell(288, 2).label_color_is_gray = True
        ui_cell(289, 2).label_color_is_gray = True
        ui_cell(291, 2).label_color_is_gray = True
        ui_cell(296, 2).label_color_is_gray = True
        ui_cell(297, 2).label_color_is_gray = True
        ui_cell(298, 2).label_color_is_gray = True
        ui_cell(299, 2).label_color_is_gray = True

        ui_cell(309, 2).label_color_is_gray = True
        ui_cell(310, 2).label_color_is_gray = True
        ui_cell(317, 2).label_color_is_gray = True
        ui_cell(318, 2).label_color_is_gray = True
        ui_cell(319, 2).label_color_is_gray = True

        ' This loop includes header 47, so the "Field name" header is gray like the Net_01 to
        ' Net_24 names under it.
        For i = 47 To 71
            ui_cell(i, 3).label_color_is_gray = True
        Next
        ' Only "Parent type Name" is gray among the header cells of row 191.
        ui_cell(191, 4).label_color_is_gray = True
        For i = 206 To 221
            ui_cell(i, 8).label_color_is_gray = True
        Next
        ' Row 227 columns 7 to 10 are gray, and their headers are exactly the four that say "(not
        ' used)". Row 205 column 10, "Matrix to calibrate", is gray as well.
        ui_cell(205, 10).label_color_is_gray = True
        ui_cell(227, 7).label_color_is_gray = True
        ui_cell(227, 8).label_color_is_gray = True
        ui_cell(227, 9).label_color_is_gray = True
        ui_cell(227, 10).label_color_is_gray = True

        ' Bold marks the header row of each table.
        ui_cell(47, 1).label_bold = True
        ' Headers 205 and 227 have no column 1 text, so their bold goes to column 2. Header 129
        ' has no bold cell at all.
        ui_cell(80, 1).label_bold = True
        ui_cell(176, 1).label_bold = True
        ui_cell(191, 1).label_bold = True
        ui_cell(205, 2).label_bold = True
        ui_cell(227, 2).label_bold = True

        ' Bold also marks the data cell "Automatically updated" at row 81, and the header cells
        ' "Class Vehicle Id" (191, column 3) and the sub class and authorisation Id column (205,
        ' column 4).
        ui_cell(81, 3).label_bold = True
        ui_cell(191, 3).label_bold = True
        ui_cell(205, 4).label_bold = True

        ' Each table header is centered together with the numbered rows under it, so IDs line up
        ' under the header text.
        ui_cell(47, 1).label_a_centrer = True
        For i = 48 To 71
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(80, 1).label_a_centrer = True
        For i = 81 To 122
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(129, 1).label_a_centrer = True
        For i = 130 To 170
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(176, 1).label_a_centrer = True
        For i = 177 To 182
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(191, 1).label_a_centrer = True
        For i = 192 To 200
            ui_cell(i, 1).label_a_centrer = True
        Next
        ' The centering loop starts at 206, skipping header 205, which has no column 1 text.
        For i = 206 To 221
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(227, 1).label_a_centrer = True
        For i = 228 To 277
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(329, 1).label_a_centrer = True
        For i = 330 To 332
            ui_cell(i, 1).label_a_centrer = True
        Next
        ui_cell(338, 1).label_a_centrer = True
        For i = 339 To 341
            ui_cell(i, 1).label_a_centrer = True
        Next

        ' "Field name" in header 47 column 3 is centered, while the Net_ names below it get no
        ' centering.
        ui_cell(47, 2).label_a_centrer = True
        ui_cell(47, 3).label_a_centrer = True
        ui_cell(80, 2).label_a_centrer = True
        ' Scenario headers in columns 2 to 5 are centered. The cells under them are checkboxes and
        ' textboxes, which get no label_a_centrer here.
        ui_cell(129, 2).label_a_centrer = True
        ui_cell(129, 3).label_a_centrer = True
        ui_cell(129, 4).label_a_centrer = True
        ui_cell(129, 5).label_a_centrer = True
        ui_cell(176, 2).label_a_centrer = True
        ui_cell(191, 2).label_a_centrer = True
        ui_cell(191, 3).label_a_centrer = True
        ui_cell(191, 4).label_a_centrer = True
        ui_cell(191, 5).label_a_centrer = True
        ui_cell(191, 6).label_a_centrer = True
        ui_cell(205, 2).label_a_centrer = True
        ui_cell(205, 3).label_a_centrer = True
        ui_cell(205, 4).label_a_centrer = True
        ui_cell(205, 5).label_a_centrer = True
        ui_cell(205, 6).label_a_centrer = True
        ui_cell(205, 7).label_a_centrer = True
        ui_cell(227, 2).label_a_centrer = True
        ui_cell(227, 3).label_a_centrer = True
        ui_cell(227, 4).label_a_centrer = True
        ui_cell(227, 5).label_a_centrer = True
        ui_cell(227, 6).label_a_centrer = True
        ui_cell(227, 7).label_a_centrer = True
        ui_cell(227, 8).label_a_centrer = True
        ui_cell(227, 9).label_a_centrer = True
        ui_cell(227, 10).label_a_centrer = True
        ui_cell(227, 11).label_a_centrer = True
        ui_cell(227, 12).label_a_centrer = True
        ui_cell(227, 13).label_a_centrer = True
        ' All thirteen header texts of row 227 (columns 2 to 14) are centered. The fixed-row
        ' labels at 228 and 229 are not.
        ui_cell(227, 14).label_a_centrer = True

        ' Among the curve headers, only "Description" is centered. "alpha" and "beta" keep the
        ' default alignment.
        ui_cell(329, 6).label_a_centrer = True
        ui_cell(338, 6).label_a_centrer = True

        ' The folder path is appended when this method runs. The text shows the value current at
        ' that moment.
        ui_cell(5, 1).label_txt_a_afficher = "All files, folders, and subfolders must be located in the folder of the program Q-Traf.exe. This is currently : " & folder_de_l_application_et_folder_root
        ' The text is three lines, joined by two vbCrLf breaks, in a 400-wide cell. The doubled
        ' quotes produce literal quote characters around geojson-related words.
        ui_cell(7, 1).label_txt_a_afficher = "The coordinates of the geojson files must be in ""meter"" unit. In QGIS :" & vbCrLf & "=> Choose a CRS (coordinate reference system) with coordinates in meter." & vbCrLf & "=> Select : ""Project > Properties > General > Length unit"" => ""meter"""
        ' Row 31 has "Time period" in column 1, "Name" in column 2, and in column 3 the tooltip
        ' about file-name Part 4.
        ui_cell(31, 1).label_txt_a_afficher = "Time period"
        ui_cell(33, 1).label_txt_a_afficher = "Morning hour :"
        ui_cell(34, 1).label_txt_a_afficher = "Evening hour :"
        ui_cell(35, 1).label_txt_a_afficher = "Working day (24h) :"
        ui_cell(36, 1).label_txt_a_afficher = "Calendar day (24h) :"
        ui_cell(39, 1).label_txt_a_afficher = "Create arborescence files"
        ' Row 41 pairs this label with a checkbox in column 2 and a tooltip in column 4 saying the
        ' feature is not yet implemented.
        ui_cell(41, 1).label_txt_a_afficher = "Matrix calibration"
        ui_cell(47, 1).label_txt_a_afficher = "ID"
        ' The integer is converted to text on assignment: row 48 shows "1" and row 71 shows "24".
        ' This gives 24 network rows, matching Net_01..Net_24 in column 3.
        For i = 48 To 71
            ui_cell(i, 1).label_txt_a_afficher = i - 47
        Next
        ' The matrix file name is described in four parts across the tabs: the prefix here (Part
        ' 1), column 2 of rows 81 to 122 (Part 2), column 2 of rows 206 to 221 under the "Part 3"
        ' header, and the period codes named Part 4 by the tooltip on row 31.
        ui_cell(78, 1).label_txt_a_afficher = "Matrix file Name Prefix (Part 1) :"
        ui_cell(80, 1).label_txt_a_afficher = "ID"
        ' Rows 81..122 are numbered 1..42.
        For i = 81 To 122
            ui_cell(i, 1).label_txt_a_afficher = i - 80
        Next
        ' Rows 130..170 are numbered 1..41. Header row 129 has no text in column 1.
        For i = 130 To 170
            ui_cell(i, 1).label_txt_a_afficher = i - 129
        Next
        ui_cell(176, 1).label_txt_a_afficher = "ID"
        ' Rows 177..182 are numbered 1..6.
        For i = 177 To 182
            ui_cell(i, 1).label_txt_a_afficher = i - 176
        Next
        ' The first part ends with vbCrLf, so the appended example starts on a new line.
        ui_cell(187, 1).label_txt_a_afficher = "Id autorisations define open or closed links / zones." & vbCrLf & _
            """Ids"" must be specified in the network s field (""Net_01"" and following) of the geojson file / QGis layer" & vbCrLf
        ' += appends to the text assigned just above, so these two statements must stay in this
        ' order.
        ui_cell(187, 1).label_txt_a_afficher += "For example, ""124"" means ""Link/zone open to subclasses 1,2 and 4""" & vbCrLf & "(hence the Id autorisation can only be a digit between 1 and 9)"
        ' The header text replaces the "ID" used by the other tables, and the nine numbers follow
        ' in rows 192 to 200.
        ui_cell(191, 1).label_txt_a_afficher = "Id = Link Autorization"
        ' Rows 192..200 give nine IDs, 1..9. This matches the single-digit rule in row 187's text,
        ' where each digit of a value like "124" names one subclass.
        For i = 192 To 200
            ui_cell(i, 1).label_txt_a_afficher = i - 191
        Next
        ' The second line's exception about Car <-> Bus matches the "Bimodal" header in column 5
        ' of row 205 and its tooltip at 928.
        ui_cell(204, 1).label_txt_a_afficher = "Matrices used in each scenario" & vbCrLf & "Each matrix is linked to a single subclass (except if Car <-> Bus change possible / checked)"
        ' Rows 206..221 are numbered 1..16.
        For i = 206 To 221
            ui_cell(i, 1).label_txt_a_afficher = i - 205
        Next
        ui_cell(225, 1).label_txt_a_afficher = "The ""link category ID"" must be specified in the field ""Category"" of the geojson LINKS file"
        ' Rows 228..277 are numbered 1..50. Column 2 of rows 228 and 229 shows fixed category IDs
        ' "10" and "11" instead of a textbox.
        For i = 228 To 277
            ui_cell(i, 1).label_txt_a_afficher = i - 227
        Next
        ' The ranges "(1 .. 200)" and "(0.5 to 2)" are label text only. Nothing in this method
        ' checks a value entered in the matching textbox.
        ui_cell(282, 1).label_txt_a_afficher = "Number of iterations (1 .. 200) (MSWA)"
        ui_cell(283, 1).label_txt_a_afficher = "Weight of each iteration (0.5 to 2) (MSWA)"
        ui_cell(285, 1).label_txt_a_afficher = "Min travel time of an empty link (in sec)"
        ui_cell(287, 1).label_txt_a_afficher = "Links Max Counts (with connectors)"
        ui_cell(288, 1).label_txt_a_afficher = "Links - Max {fields + vertices} count"
        ui_cell(291, 1).label_txt_a_afficher = "Max generalized Cost of trips"
        ui_cell(293, 1).label_txt_a_afficher = "Time coefficient ""a"" in the generalised cost function"
        ui_cell(296, 1).label_txt_a_afficher = "Cost for the change Car<->Bus"
        ui_cell(297, 1).label_txt_a_afficher = "Tolerance Generalized Cost of a Link"
        ui_cell(298, 1).label_txt_a_afficher = "Max default generalized Cost of links"
        ui_cell(299, 1).label_txt_a_afficher = "supp counts of zones in matrices"
        ui_cell(premiere_ligne_du_tab_miscellaneous, 1).label_txt_a_afficher = "! Do NOT change. Deprecated data."
        ui_cell(309, 1).label_txt_a_afficher = "Isochrone node"
        ui_cell(310, 1).label_txt_a_afficher = "Desired line flow threshold for drawings"
        ui_cell(317, 1).label_txt_a_afficher = "Diff drawings"
        ui_cell(318, 1).label_txt_a_afficher = "Diff threshold (in %) for diff drawings"
        ui_cell(319, 1).label_txt_a_afficher = "Diff threshold (in veh) for diff drawings"

        ' The day table repeats the hour table nine rows lower: 329 to 338 for the header and 330
        ' to 332 to 339 to 341 for the curves, with the same texts, widths and boxes.
        ui_cell(329, 1).label_txt_a_afficher = "ID"
        For i = 330 To 332
            ui_cell(i, 1).label_txt_a_afficher = i - 329
        Next
        ui_cell(338, 1).label_txt_a_afficher = "ID"
        For i = 339 To 341
            ui_cell(i, 1).label_txt_a_afficher = i - 338
        Next

        ui_cell(9, 2).label_txt_a_afficher = "Links file ("".geojson"")"
        ui_cell(11, 2).label_txt_a_afficher = "Nodes-Zones file ("".geojson"")"
        ui_cell(13, 2).label_txt_a_afficher = "Nodes-P+R file ("".geojson"") (optional)"
        ' The label names two folder suffixes, "_csv" for square csv matrices and "_geojson" for
        ' geojson files. The folder textbox is on row 19.
        ui_cell(18, 2).label_txt_a_afficher = "Trip matrices folder (""xxx_csv"" with csv files -square matrix-, or ""xxx_geojson"" for geojson files)"
        ui_cell(20, 2).label_txt_a_afficher = "Results folder"

        ui_cell(31, 2).label_txt_a_afficher = "Name"

        ui_cell(47, 2).label_txt_a_afficher = "Name (in the result files)"

        ui_cell(80, 2).label_txt_a_afficher = "Part 2 of the Matrix file names"

        ' Column 2 and column 3 of rows 130 to 170 are checkboxes under these two headers, and
        ' columns 4 and 5 are textboxes.
        ui_cell(129, 2).label_txt_a_afficher = "Scenario(s) to compute"

        ui_cell(176, 2).label_txt_a_afficher = "Vehicle Class Name"
        ui_cell(191, 2).label_txt_a_afficher = "Name"
        ui_cell(205, 2).label_txt_a_afficher = "Matrix file name" & vbCrLf & "Part 3"
        ' Row 227 opens the widest table here: thirteen header texts in columns 2 to 14 over fifty
        ' numbered rows.
        ui_cell(227, 2).label_txt_a_afficher = "Category ID"
        ' Rows 228 and 229 are fixed categories. Their ID, capacities, width and description
        ' (columns 2, 5, 6, 7, 14) are plain labels, while textboxes in those columns begin at row
        ' 230.
        ui_cell(228, 2).label_txt_a_afficher = "10"
        ui_cell(229, 2).label_txt_a_afficher = "11"

        ' With the column 4 text and the textboxes in columns 3 and 5, each curve row reads t/t0 =
        ' 1 + alpha x (flow/capacity)^beta. Example: alpha 1, beta 2 and flow at half capacity
        ' give 1 + 1 x 0.25 = 1.25, that is, 25 % above free-flow time t0.
        ui_cell(330, 2).label_txt_a_afficher = "( t / t0 ) =      1 + "
        ui_cell(331, 2).label_txt_a_afficher = "( t / t0 ) =      1 + "
        ui_cell(332, 2).label_txt_a_afficher = "( t / t0 ) =      1 + "

        ui_cell(339, 2).label_txt_a_afficher = "( t / t0 ) =      1 + "
        ui_cell(340, 2).label_txt_a_afficher = "( t / t0 ) =      1 + "
        ui_cell(341, 2).label_txt_a_afficher = "( t / t0 ) =      1 + "

        ' Codes shown beside the four time-period checkboxes in column 2.
        ui_cell(33, 3).label_txt_a_afficher = "APH"
        ui_cell(34, 3).label_txt_a_afficher = "PPH"
        ui_cell(35, 3).label_txt_a_afficher = "AAWT"
        ui_cell(36, 3).label_txt_a_afficher = "AADT"
        ui_cell(39, 3).label_txt_a_afficher = "Only the links specified in" & vbCrLf & "the ""With_arbo"" field"
        ui_cell(47, 3).label_txt_a_afficher = "Field name"
        For i = 48 To 71
            ' D2 pads to two digits: row 48 gives "Net_01", row 57 gives "Net_10" and row 71 gives
            ' "Net_24". These are the field names row 187's text asks for in the geojson layer.
            ui_cell(i, 3).label_txt_a_afficher = "Net_" & (i - 47).ToString("D2")
        Next
        ui_cell(81, 3).label_txt_a_afficher = "Automatically updated"
        ' The "(only one)" rule is stated in the header text. The column 3 checkboxes of rows 130
        ' to 170 are all created alike.
        ui_cell(129, 3).label_txt_a_afficher = "Base Scenario for scenarios Comparison (only one)"
        ui_cell(191, 3).label_txt_a_afficher = "Class Vehicle Id"
        ui_cell(205, 3).label_txt_a_afficher = "matrix %"
        ui_cell(227, 3).label_txt_a_afficher = "Time(flow) function ID"
        ui_cell(329, 3).label_txt_a_afficher = "alpha"
        ui_cell(338, 3).label_txt_a_afficher = "alpha"

        ' "Network ID" and "Matrix ID" point back to the numbered tables above: network IDs 1 to
        ' 24 (rows 48 to 71) and matrix IDs 1 to 42 (rows 81 to 122), as the "Part 2 - See above"
        ' text says.
        ui_cell(129, 4).label_txt_a_afficher = "Network ID"
        ui_cell(191, 4).label_txt_a_afficher = "Parent type Name"
        ' This column refers to the authorisation IDs 1 to 9 listed in rows 192 to 200.
        ui_cell(205, 4).label_txt_a_afficher = "Vehicle sub class and Link Autorization Id"
        ui_cell(227, 4).label_txt_a_afficher = "Free flow speed"
        ui_cell(330, 4).label_txt_a_afficher = " x ( flow / capacity ) ^ "
        ui_cell(331, 4).label_txt_a_afficher = " x ( flow / capacity ) ^ "
        ui_cell(332, 4).label_txt_a_afficher = " x ( flow / capacity ) ^ "
        ui_cell(339, 4).label_txt_a_afficher = " x ( flow / capacity ) ^ "
        ui_cell(340, 4).label_txt_a_afficher = " x ( flow / capacity ) ^ "
        ui_cell(341, 4).label_txt_a_afficher = " x ( flow / capacity ) ^ "

        ui_cell(39, 5).label_txt_a_afficher = "All links"
        ui_cell(129, 5).label_txt_a_afficher = "Matrix ID" & vbCrLf & "(of name Part 2 - See above)"
        ' Columns 5 and 6 of the authorisation table are headed "VEH" and "PCE". The PCE cell also
        ' gets the tooltip set at 969.
        ui_cell(191, 5).label_txt_a_afficher = "VEH"
        ui_cell(205, 5).label_txt_a_afficher = "Bimodal - 2d sub parent type  & Link Autorization"
        ui_cell(227, 5).label_txt_a_afficher = "Hourly capacity"
        ui_cell(228, 5).label_txt_a_afficher = "9999"
        ui_cell(229, 5).label_txt_a_afficher = "99990"
        ui_cell(329, 5).label_txt_a_afficher = "beta"
        ui_cell(338, 5).label_txt_a_afficher = "beta"

        ui_cell(191, 6).label_txt_a_afficher = "PCE"
        ui_cell(227, 6).label_txt_a_afficher = "Daily capacity"
        ui_cell(228, 6).label_txt_a_afficher = "99990"
        ui_cell(229, 6).label_txt_a_afficher = "99990"

        ui_cell(329, 6).label_txt_a_afficher = "Description"
        ui_cell(338, 6).label_txt_a_afficher = "Description"


        ui_cell(227, 7).label_txt_a_afficher = "width (in meter) (not used)"
        ui_cell(228, 7).label_txt_a_afficher = ""
        ui_cell(229, 7).label_txt_a_afficher = "3.3"
        ui_cell(227, 8).label_txt_a_afficher = "Free-flow (not used)"

        ui_cell(205, 9).label_txt_a_afficher = "Pax"
        ui_cell(205, 10).label_txt_a_afficher = "Matrix to calibrate"
        ui_cell(227, 9).label_txt_a_afficher = "type 1 (not used)"
        ui_cell(227, 10).label_txt_a_afficher = "Type 2 (not used)"
        ui_cell(227, 11).label_txt_a_afficher = "cost_factor Car (x100)"
        ui_cell(227, 12).label_txt_a_afficher = "cost_factor Truck (x100)"
        ui_cell(227, 13).label_txt_a_afficher = "cost_factor Bus (x100)"
        ui_cell(227, 14).label_txt_a_afficher = "Description"
        ui_cell(228, 14).label_txt_a_afficher = "connector"
        ui_cell(229, 14).label_txt_a_afficher = "Car-bus connexion"

        ' Single checkboxes for the time periods, the arborescence choice and matrix calibration,
        ' each with width 15 set below.
        ui_cell(33, 2).est_checkbox = True
        ui_cell(34, 2).est_checkbox = True
        ui_cell(35, 2).est_checkbox = True
        ui_cell(36, 2).est_checkbox = True
        ui_cell(39, 2).est_checkbox = True
        ' Row 41's checkbox is the only cell with an editable control in that row. Its column 1
        ' and column 2 are both gray.
        ui_cell(41, 2).est_checkbox = True
        ' Each scenario row gets two checkboxes: column 2 matches header "Scenario(s) to compute"
        ' and column 3 matches "Base Scenario".
        For i = 130 To 170
            ui_cell(i, 2).est_checkbox = True
        Next
        For i = 130 To 170
            ui_cell(i, 3).est_checkbox = True
        Next
        ' Row 39 offers two checkboxes: column 2 for the "With_arbo" links only, column 4 for all
        ' links.
        ui_cell(39, 4).est_checkbox = True
        ' Column 8 of rows 206 to 221 gets checkboxes 50 wide. Header 205 has no text in column 8.
        For i = 206 To 221
            ui_cell(i, 8).est_checkbox = True
        Next

        ' The six single checkboxes (rows 33 to 36, 39 and 41) are 15 wide, and the second
        ' checkbox of row 39 in column 4 matches at 626.
        ui_cell(33, 2).checkbox_largeur = 15
        ui_cell(34, 2).checkbox_largeur = 15
        ui_cell(35, 2).checkbox_largeur = 15
        ui_cell(36, 2).checkbox_largeur = 15
        ui_cell(39, 2).checkbox_largeur = 15
        ui_cell(41, 2).checkbox_largeur = 15

        For i = 130 To 170
            ui_cell(i, 2).checkbox_largeur = 70
        Next

        For i = 130 To 170
            ui_cell(i, 3).checkbox_largeur = 70
        Next
        ui_cell(39, 4).checkbox_largeur = 15
        For i = 206 To 221
            ui_cell(i, 8).checkbox_largeur = 50
        Next

        ' Each path label gets its 700-wide textbox on the next row: 10 under 9, 12 under 11, 14
        ' under 13, 19 under 18, 21 under 20.
        ui_cell(10, 2).est_var_dynamic_textbox = True
        ui_cell(12, 2).est_var_dynamic_textbox = True
        ui_cell(14, 2).est_var_dynamic_textbox = True
        ui_cell(19, 2).est_var_dynamic_textbox = True
        ui_cell(21, 2).est_var_dynamic_textbox = True
        For i = 48 To 71
            ui_cell(i, 2).est_var_dynamic_textbox = True
        Next
        ' Unlike the file and folder paths, the prefix textbox shares row 78 with its label, which
        ' sits in column 1.
        ui_cell(78, 2).est_var_dynamic_textbox = True
        For i = 81 To 122
            ui_cell(i, 2).est_var_dynamic_textbox = True
        Next
        ' The class name boxes in rows 177 to 182 are gray in column 2 (loop at 289) and get their
        ' width from a constant at 785.
        For i = 177 To 182
            ui_cell(i, 2).est_var_dynamic_textbox = True
        Next
        For i = 192 To 200
            ui_cell(i, 2).est_var_dynamic_textbox = True
        Next
        For i = 206 To 221
            ui_cell(i, 2).est_var_dynamic_textbox = True
        Next
        ' Starts at 230, not 228, so column 2 of the two fixed category rows stays a label.
        For i = 230 To 277
            ui_cell(i, 2).est_var_dynamic_textbox = True
        Next
        ' These sixteen textboxes fall on exactly the sixteen rows whose column 1 labels were
        ' given width 220 above.
        ui_cell(282, 2).est_var_dynamic_textbox = True
        ui_cell(283, 2).est_var_dynamic_textbox = True
        ui_cell(285, 2).est_var_dynamic_textbox = True
        ui_cell(287, 2).est_var_dynamic_textbox = True
        ui_cell(288, 2).est_var_dynamic_textbox = True
        ui_cell(291, 2).est_var_dynamic_textbox = True
        ui_cell(293, 2).est_var_dynamic_textbox = True
        ui_cell(296, 2).est_var_dynamic_textbox = True
        ui_cell(297, 2).est_var_dynamic_textbox = True
        ui_cell(298, 2).est_var_dynamic_textbox = True
        ui_cell(299, 2).est_var_dynamic_textbox = True
        ui_cell(309, 2).est_var_dynamic_textbox = True
        ui_cell(310, 2).est_var_dynamic_textbox = True
        ui_cell(317, 2).est_var_dynamic_textbox = True
        ui_cell(318, 2).est_var_dynamic_textbox = True
        ui_cell(319, 2).est_var_dynamic_textbox = True

        For i = 192 To 200
            ui_cell(i, 3).est_var_dynamic_textbox = True
        Next
        For i = 206 To 221
            ui_cell(i, 3).est_var_dynamic_textbox = True
        Next
        ' Columns 3 and 4 start at 228, so the fixed category rows still take an editable curve ID
        ' and free-flow speed.
        For i = 228 To 277
            ui_cell(i, 3).est_var_dynamic_textbox = True
        Next
        ' In both curve tables, column 3 takes alpha and column 5 takes beta, on either side of
        ' the fixed text in columns 2 and 4.
        For i = 330 To 332
            ui_cell(i, 3).est_var_dynamic_textbox = True
        Next
        For i = 339 To 341
            ui_cell(i, 3).est_var_dynamic_textbox = True
        Next

        ' In the scenario rows, column 4 holds the network ID and column 5 the matrix ID, under
        ' the headers set at 543 and 555.
        For i = 130 To 170
            ui_cell(i, 4).est_var_dynamic_textbox = True
        Next
        For i = 192 To 200
            ui_cell(i, 4).est_var_dynamic_textbox = True
        Next
        For i = 206 To 221
            ui_cell(i, 4).est_var_dynamic_textbox = True
        Next
        For i = 228 To 277
            ui_cell(i, 4).est_var_dynamic_textbox = True
        Next

        For i = 130 To 170
            ui_cell(i, 5).est_var_dynamic_textbox = True
        Next
        For i = 192 To 200
            ui_cell(i, 5).est_var_dynamic_textbox = True
        Next
        For i = 206 To 221
            ui_cell(i, 5).est_var_dynamic_textbox = True
        Next
        For i = 230 To 277
            ui_cell(i, 5).est_var_dynamic_textbox = True
        Next
        For i = 330 To 332
            ui_cell(i, 5).est_var_dynamic_textbox = True
        Next
        For i = 339 To 341
            ui_cell(i, 5).est_var_dynamic_textbox = True
        Next

        ' Column 6 in rows 192 to 200 is the PCE value box under the header of that name.
        For i = 192 To 200
            ui_cell(i, 6).est_var_dynamic_textbox = True
        Next
        For i = 230 To 277
            ui_cell(i, 6).est_var_dynamic_textbox = True
        Next
        For i = 330 To 332
            ui_cell(i, 6).est_var_dynamic_textbox = True
        Next
        For i = 339 To 341
            ui_cell(i, 6).est_var_dynamic_textbox = True
        Next

        ' For rows 206 to 221, columns 2, 3, 4, 5 and 7 are textboxes and column 8 is a checkbox.
        ' Column 6 gets neither.
        For i = 206 To 221
            ui_cell(i, 7).est_var_dynamic_textbox = True
        Next
        For i = 230 To 277
            ui_cell(i, 7).est_var_dynamic_textbox = True
        Next

        ' Columns 8..13 are editable from row 228, while column 14 (description) is editable only
        ' from row 230.
        For i = 228 To 277
            ui_cell(i, 8).est_var_dynamic_textbox = True
        Next
        For i = 228 To 277
            ui_cell(i, 9).est_var_dynamic_textbox = True
        Next
        For i = 228 To 277
            ui_cell(i, 10).est_var_dynamic_textbox = True
        Next
        For i = 228 To 277
            ui_cell(i, 11).est_var_dynamic_textbox = True
        Next
        For i = 228 To 277
            ui_cell(i, 12).est_var_dynamic_textbox = True
        Next
        For i = 228 To 277
            ui_cell(i, 13).est_var_dynamic_textbox = True
        Next
        For i = 230 To 277
            ui_cell(i, 14).est_var_dynamic_textbox = True
        Next

        ' All five path textboxes share width 700 regardless of their label widths.
        ui_cell(10, 2).dynamic_textbox_largeur = 700
        ui_cell(12, 2).dynamic_textbox_largeur = 700
        ui_cell(14, 2).dynamic_textbox_largeur = 700
        ui_cell(19, 2).dynamic_textbox_largeur = 700
        ui_cell(21, 2).dynamic_textbox_largeur = 700
        For i = 48 To 71
            ui_cell(i, 2).dynamic_textbox_largeur = 220
        Next
        ' The prefix box is 160 wide. Its label in column 1 of the same row is 150.
        ui_cell(78, 2).dynamic_textbox_largeur = 160
        For i = 81 To 122
            ui_cell(i, 2).dynamic_textbox_largeur = 200
        Next
        For i = 177 To 182
            ' The width comes from nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson.
            ' Changing that constant also resizes the curve description boxes and the cost_factor
            ' boxes.
            ui_cell(i, 2).dynamic_textbox_largeur = nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
        Next
        For i = 192 To 200
            ui_cell(i, 2).dynamic_textbox_largeur = 130
        Next
        For i = 206 To 221
            ui_cell(i, 2).dynamic_textbox_largeur = 200
        Next
        ' The category ID boxes are 80 wide, equal to the fixed ID labels "10" and "11" above
        ' them.
        For i = 230 To 277
            ui_cell(i, 2).dynamic_textbox_largeur = 80
        Next
        ui_cell(282, 2).dynamic_textbox_largeur = 90
        ui_cell(283, 2).dynamic_textbox_largeur = 90
        ui_cell(285, 2).dynamic_textbox_largeur = 90
        ui_cell(287, 2).dynamic_textbox_largeur = 90
        ui_cell(288, 2).dynamic_textbox_largeur = 90
        ui_cell(291, 2).dynamic_textbox_largeur = 90
        ui_cell(293, 2).dynamic_textbox_largeur = 90
        ui_cell(296, 2).dynamic_textbox_largeur = 90
        ui_cell(297, 2).dynamic_textbox_largeur = 90
        ui_cell(298, 2).dynamic_textbox_largeur = 90
        ui_cell(299, 2).dynamic_textbox_largeur = 90
        ui_cell(309, 2).dynamic_textbox_largeur = 90
        ui_cell(310, 2).dynamic_textbox_largeur = 90
        ui_cell(317, 2).dynamic_textbox_largeur = 90
        ui_cell(318, 2).dynamic_textbox_largeur = 90
        ui_cell(319, 2).dynamic_textbox_largeur = 90

        ' The class vehicle ID boxes are 80 wide, equal to their header at row 191.
        For i = 192 To 200
            ui_cell(i, 3).dynamic_textbox_largeur = 80
        Next
        For i = 206 To 221
            ui_cell(i, 3).dynamic_textbox_largeur = 50
        Next
        For i = 228 To 277
            ui_cell(i, 3).dynamic_textbox_largeur = 100
        Next
        For i = 330 To 332
            ui_cell(i, 3).dynamic_textbox_largeur = 85
        Next
        For i = 339 To 341
            ui_cell(i, 3).dynamic_textbox_largeur = 85
        Next

        For i = 130 To 170
            ui_cell(i, 4).dynamic_textbox_largeur = 70
        Next
        For i = 192 To 200
            ui_cell(i, 4).dynamic_textbox_largeur = 80
        Next
        For i = 206 To 221
            ui_cell(i, 4).dynamic_textbox_largeur = 80
        Next
        For i = 228 To 277
            ui_cell(i, 4).dynamic_textbox_largeur = 85
        Next

        For i = 130 To 170
            ui_cell(i, 5).dynamic_textbox_largeur = 90
        Next
        For i = 192 To 200
            ui_cell(i, 5).dynamic_textbox_largeur = 50
        Next
        ' These 125-wide boxes sit under the 102-wide "Bimodal" header of row 205.
        For i = 206 To 221
            ui_cell(i, 5).dynamic_textbox_largeur = 125
        Next
        For i = 230 To 277
            ui_cell(i, 5).dynamic_textbox_largeur = 80
        Next
        For i = 330 To 332
            ui_cell(i, 5).dynamic_textbox_largeur = 85
        Next
        For i = 339 To 341
            ui_cell(i, 5).dynamic_textbox_largeur = 85
        Next

        For i = 192 To 200
            ui_cell(i, 6).dynamic_textbox_largeur = 60
        Next
        For i = 230 To 277
            ui_cell(i, 6).dynamic_textbox_largeur = 80
        Next
        For i = 330 To 332
            ' The description boxes of both curve tables take their width from the same constant
            ' as the class name and cost_factor boxes.
            ui_cell(i, 6).dynamic_textbox_largeur = nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
        Next
        For i = 339 To 341
            ui_cell(i, 6).dynamic_textbox_largeur = nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
        Next

        For i = 206 To 221
            ui_cell(i, 7).dynamic_textbox_largeur = 50
        Next
        For i = 230 To 277
            ui_cell(i, 7).dynamic_textbox_largeur = 80
        Next

        For i = 228 To 277
            ui_cell(i, 8).dynamic_textbox_largeur = 80
        Next
        For i = 228 To 277
            ui_cell(i, 9).dynamic_textbox_largeur = 80
        Next
        For i = 228 To 277
            ui_cell(i, 10).dynamic_textbox_largeur = 80
        Next
        For i = 228 To 277
            ui_cell(i, 11).dynamic_textbox_largeur = nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
        Next
        For i = 228 To 277
            ui_cell(i, 12).dynamic_textbox_largeur = nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
        Next
        For i = 228 To 277
            ui_cell(i, 13).dynamic_textbox_largeur = nombre_de_colonnes_max_des_fichiers_reseaux_nodes_geojson
        Next
        For i = 230 To 277
            ui_cell(i, 14).dynamic_textbox_largeur = 300
        Next

        ' Tooltips are attached to label cells. Title rows such as premiere_ligne_du_tab_vehicles
        ' also carry one in column 2.
        ui_cell(9, 2).est_tooltip_texte_a_afficher = "File Structure Description ?"
        ui_cell(11, 2).est_tooltip_texte_a_afficher = "File Structure Description ?"
        ui_cell(13, 2).est_tooltip_texte_a_afficher = "File Structure Description ?"
        ui_cell(18, 2).est_tooltip_texte_a_afficher = "File Structure Description ?"

        ' A constant row gets this tooltip. If the constant equals a row that already has a column
        ' 2 tooltip, the later assignment wins.
        ui_cell(premiere_ligne_du_tab_vehicles, 2).est_tooltip_texte_a_afficher = "Data Structure Description ?"

        ' Row 203 is the "3 - SUB SUB CLASS" title row, so this tooltip sits on a title row, not
        ' on the header at 205.
        ui_cell(203, 2).est_tooltip_texte_a_afficher = "Matrix file names description"


        ui_cell(premiere_ligne_du_tab_curves, 2).est_tooltip_texte_a_afficher = "Time(Flow) curves"

        ' The tooltip sits on the header above the APH, PPH, AAWT and AADT codes in column 3, so
        ' those codes are the part it describes.
        ui_cell(31, 3).est_tooltip_texte_a_afficher = "Part 4 / last part of the matrix file names (See ""2 Trips Matrices"")"

        ' The tooltip sits in column 6 of row 39, next to the "All links" label in column 5.
        ui_cell(39, 6).est_tooltip_texte_a_afficher = "Beware - ""All"" consumes a lot of memory and" & vbCrLf & "disk size for a large network -  (Max ! 3000 links)"
        ' Column 4 of row 41 has no label, width or control set here. It holds only this tooltip.
        ui_cell(41, 4).est_tooltip_texte_a_afficher = "Not yet implemented" & vbCrLf & "Let empty"


        ' The header tooltip refers to the name boxes of rows 48 to 71. The field names Net_01 to
        ' Net_24 in column 3 are what the geojson layer must contain.
        ui_cell(47, 2).est_tooltip_texte_a_afficher = "This name here is only used for the result files."

        ui_cell(176, 2).est_tooltip_texte_a_afficher = "No need to change"

        ui_cell(205, 5).est_tooltip_texte_a_afficher = "Only if connection Bus <-> Car autorized"

        ' The 3 matches the three curve rows per period (330..332 and 339..341). Adding a curve
        ' row means changing this number too.
        ui_cell(227, 3).est_tooltip_texte_a_afficher = "1 to " & 3 & vbCrLf & "See tab ""Curves"""

        ' Suggested defaults: 1000 PCE/h and 15000 PCE/day.
        ui_cell(227, 5).est_tooltip_texte_a_afficher = "in PCE/h" & vbCrLf & "In doubt, enter 1000"
        ui_cell(227, 6).est_tooltip_texte_a_afficher = "in PCE/day" & vbCrLf & "In doubt, enter 15000"

        ' 1 iteration assigns all trips to shortest paths on the empty network. More iterations
        ' approach user equilibrium at the cost of run time.
        ui_cell(282, 3).est_tooltip_texte_a_afficher = "1 : 1 iteration (""All or nothing"" or shortest paths on the empty network)" & vbCrLf & _
            "5-15 iterations : OK" & vbCrLf & _
            "> 15 iterations : Toward ""user equilibrium"" but of course it s slower" & vbCrLf & _
            "In doubt, enter 4"
        ' Step weight is i^(-p). At iteration 4, p = 1 gives 0.25 (that is, 1/n, MSA) and p = 0.9
        ' gives about 0.287, so later iterations keep slightly more weight.
        ui_cell(283, 3).est_tooltip_texte_a_afficher = "Power ""p"" in the step size weight of each iteration ""i"" : Iteration_number^(-p)" & vbCrLf & _
            "In doubt, enter 0.9 or 1 (1 is MSA)"


        ' Upper limit 100 000 links including connectors and zones.
        ui_cell(287, 3).est_tooltip_texte_a_afficher = "Must be greater than the actual number of links + connectors/zones" & vbCrLf & _
        "Must be less than 100 000"
        ' Example: 40 000 links x 30 gives 1 200 000, which fits. 60 000 x 30 gives 1 800 000,
        ' which exceeds 1 500 000.
        ui_cell(288, 3).est_tooltip_texte_a_afficher = "Must be greater than : the count of fields in the links layer + the max count of intermediate vertices" & vbCrLf & _
    "And (Max links count * Max links (fields + max vertices)) must be less than 1 500 000"
        ' The tooltips of rows 291, 297, 298 and 299 quote a value after "Don t change". This
        ' method shows that value only as text and puts nothing into the textbox.
        ui_cell(291, 3).est_tooltip_texte_a_afficher = "Don t change. 99999999"
        ' The tooltip text spans four lines, and its last line suggests 20 for the coefficient
        ' entered in row 293's textbox.
        ui_cell(293, 3).est_tooltip_texte_a_afficher = "coefficient ""a""" & vbCrLf & _
            "The generalized cost per link is :" & vbCrLf & _
            "length (in meter) * ""a"" travel_time (in second)" & vbCrLf & _
            "In doubt, enter 20"
        ui_cell(297, 3).est_tooltip_texte_a_afficher = "Don t change. 0.1"
        ui_cell(298, 3).est_tooltip_texte_a_afficher = "Don t change. 99999999"
        ' Of the "Don t change" tips, only this one adds an explanation, across three lines.
        ui_cell(299, 3).est_tooltip_texte_a_afficher = "Don t change. 300" & vbCrLf & "Allow different counts of zones in" & vbCrLf & "the matrices and the network / nodes"

        ' Alpha 1..6 and beta 1.1..6 for both hour and day curves. The ranges appear only as
        ' tooltip text in this method.
        ui_cell(329, 3).est_tooltip_texte_a_afficher = "Between 1 and 6"
        ' PCE is the unit for the capacities in category columns 5 and 6.
        ui_cell(191, 6).est_tooltip_texte_a_afficher = "Passenger Car Equivalent, or" & vbCrLf & "passenger car unit" & vbCrLf & "In doubt, enter 1.1"
        ui_cell(329, 5).est_tooltip_texte_a_afficher = "Between 1.1 and 6"
        ui_cell(338, 3).est_tooltip_texte_a_afficher = "Between 1 and 6"
        ui_cell(338, 5).est_tooltip_texte_a_afficher = "Between 1.1 and 6"

        ' cost_factor is in %. A value of 100 or an empty box leaves the link cost unchanged,
        ' while 150 multiplies it by 1.5 for that vehicle type. Columns 11, 12 and 13 hold Car,
        ' Truck and Bus.
        ui_cell(227, 11).est_tooltip_texte_a_afficher = "In %" & vbCrLf & "Multiply the generalized cost of the link" & vbCrLf & "No penalty : ""100"" or empty"
        ui_cell(227, 12).est_tooltip_texte_a_afficher = "In %" & vbCrLf & "Multiply the generalized cost of the link" & vbCrLf & "No penalty : ""100"" or empty"
        ui_cell(227, 13).est_tooltip_texte_a_afficher = "In %" & vbCrLf & "Multiply the generalized cost of the link" & vbCrLf & "No penalty : ""100"" or empty"

    End Sub

End Class
