' Writes a network map for the current scenario as an SVG text file: the header, then offset bands
' comparing traffic counts with assigned flows on each open link, a 12-step colour legend, flow
' and difference labels, node squares, node numbers and zone labels, and finally the closing tag.
' Element order is painting order, so the silver flow bands cover the red count bands and the
' green count bands cover the silver ones. Every link band and label is shifted to one side of its
' link along the unit normal, so the two directions of a two-way link land on opposite sides. It
' reads shared state (scenario_i, link_2_suite, debits_tv_link, noeud and the id-to-row maps) and
' overwrites shared scratch variables such as x1..y2, decalage_x and ligne_as_string.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Déclaration des variables globales"
#End Region

    ''' <summary>
    ''' fichier is the full output path and any file already there is replaced; the link, flow, node
    ''' and zone tables for scenario_i must be filled beforehand, since every loop indexes them
    ''' directly.
    ''' </summary>
    Public Sub Dessin_du_reseau_base_et_comptages(ByVal fichier As String)

        ' Shared half-width scale for the count bands and the labels: half-width = value × 2 ×
        ' coeff_mult_largeur_trait_dbl(1). The silver loop recomputes the same product inline, so
        ' changing one without the other draws counts and flows at different scales.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(1) * 2

        '------------------------------------------------------------
        ' Texte qui ira dans le fichier .svg
        '------------------------------------------------------------

        If (File.Exists(fichier)) Then
            ' Removing the old file first makes the writer always start from an empty file.
            File.Delete(fichier)
        End If

        ' The Try/Finally below closes the writer even if a lookup or conversion throws part-way;
        ' the partial file then stays on disk without its closing tag.
        Dim monstream As New StreamWriter(fichier)
        Try

        '------------------------------------------------------------
        ' Entête en dur avec la description de l'en-tête
        '------------------------------------------------------------

        En_tete_du_fichier_svg_inkscape(monstream, fichier)

        '------------------------------------------------------------------------
        ' Traits colorés avec largeur proportionnelle aux comptages insuffisants
        '------------------------------------------------------------------------
        '------------------------------------------------------------------------
        ' Différence (le coeff_largeur_trait_troncons_dbl est un double !!)
        '------------------------------------------------------------------------

        For i = 1 To row_max_link
            ' Only links open to VL/PL traffic with a positive count can receive a count band.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then
                ' Strict comparison: a count equal to the assigned flow gets neither a red band
                ' here nor a green band later, so that link shows only its silver band.
                If link_2_suite(scenario_i, i).comptages_a_utiliser > debits_tv_link(scenario_i, 0, i) Then
                    demi_largeur_trait_dbl = Abs(link_2_suite(scenario_i, i).comptages_a_utiliser * coeff_largeur_trait_troncons_dbl)
                    ' Flooring the half-width at 1 draws even a tiny count 2 px wide.
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If
                    couleur_trait = "red"

                    ' Endpoints come from the link's start and end node ids, mapped to node rows,
                    ' in display coordinates.
                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).X_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).Y_pour_affichage
                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).X_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).Y_pour_affichage

                    ' (y1 − y2, x2 − x1) is the link direction rotated by 90°; reversing the link
                    ' flips its sign, putting opposite directions on opposite sides. Example: from
                    ' (0,0) to (100,0) gives (0,100), unit normal (0,1).
                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2

                    ' Normalising needs distinct end positions; a zero-length link would divide by
                    ' zero here.
                    longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                    longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    ' Shifting the centre line by half-width + 1 makes the band span 1 to
                    ' 2·half-width + 1 units off the axis. Every band starts at the same 1-unit
                    ' gap, so overlapping bands share their inner edge and only the excess of the
                    ' wider one shows. Example: count 500, flow 300, scale 0.01 give red 1..11 and
                    ' silver 1..7, so red stays visible from 7 to 11.
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                    x1 = x1 + decalage_x
                    x2 = x2 + decalage_x
                    y1 = y1 + decalage_y
                    y2 = y2 + decalage_y

                    '-------------------------------------------------------------------------------------------------------
                    '  ajout de x1,x2,y1,y2
                    '-------------------------------------------------------------------------------------------------------

                    ligne_as_string = "<line"
                    ' Coordinates are truncated toward zero with Fix before CInt, so the SVG gets
                    ' whole-number attributes; values outside the Integer range make CInt throw.
                    ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                    ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                    ' The stroke width is the full width 2 × half-width; butt caps end the band
                    ' exactly at the shifted endpoints instead of extending past the nodes.
                    ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                    monstream.WriteLine(ligne_as_string)
                End If
            End If
        Next

        '---------------------------------------------------------------------------------------------------------
        ' Traits colorés avec largeur proportionnelle aux débits affectés
        '---------------------------------------------------------------------------------------------------------

        For i = 1 To row_max_link
            ' Every open link gets a silver flow band, with or without a count, written after the
            ' red bands so it covers them.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' Same scale as coeff_largeur_trait_troncons_dbl but without Abs; a negative flow
                ' falls below 1 and is floored to 1.
                demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(1) * 2
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                couleur_trait = "silver"

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).X_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).Y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).X_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).Y_pour_affichage

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2

                longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                '-------------------------------------------------------------------------------------------------------
                '  ajout de x1,x2,y1,y2
                '-------------------------------------------------------------------------------------------------------

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

                monstream.WriteLine(ligne_as_string)

            End If

        Next

        '------------------------------------------------------------
        ' ++ seuil 100% ++
        '------------------------------------------------------------

        pipo_int_1 = 0

        ' Legend: 12 horizontal bars, 400 units long, stacked below the graph margin.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            ' pipo_int_1 accumulates col_arbo, so on pass i it equals i × col_arbo and picks the
            ' colour against thresholds 10 to 110. Example with col_arbo = 10: pass 1 (10) stays
            ' gainsboro, pass 2 (20) is palegreen, pass 3 (30) lawngreen, pass 11 (110) darkred
            ' and pass 12 (120) black.
            pipo_int_1 = pipo_int_1 + col_arbo
            If pipo_int_1 > 100 + 10 Then
                couleur_trait = "black"
            ElseIf pipo_int_1 > 90 + 10 Then
                couleur_trait = "darkred"
            ElseIf pipo_int_1 > 80 + 10 Then
                couleur_trait = "red"
            ElseIf pipo_int_1 > 70 + 10 Then
                couleur_trait = "tomato"
            ElseIf pipo_int_1 > 60 + 10 Then
                couleur_trait = "orange"
            ElseIf pipo_int_1 > 50 + 10 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > 40 + 10 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > 30 + 10 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 20 + 10 Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > 10 + 10 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > 0 + 10 Then
                couleur_trait = "palegreen"
            End If

            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 400
            ' y is col_arbo × pipo_int_1, i.e. i × col_arbo², so with col_arbo = 10 the bars sit
            ' 100 units apart.
            y1 = marge_des_graphes_en_metre + col_arbo * (pipo_int_1)
            y2 = marge_des_graphes_en_metre + col_arbo * (pipo_int_1)

            demi_largeur_trait_dbl = demi_largeur_trait_legende_40

            '-------------------------------------------------------------------------------------------------------
            '  ajout de x1,x2,y1,y2
            '-------------------------------------------------------------------------------------------------------

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
            ' Unlike the link bands, this width is written without truncation.
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            monstream.WriteLine(ligne_as_string)
        Next

        '---------------------------------------------------------------------------------------------------------
        ' Traits colorés avec largeur proportionnelle aux comptages satisfaits
        ' car acceptés par le réseau de base, et donc affectés par le lien réseau de base (et de base).
        '---------------------------------------------------------------------------------------------------------

        For i = 1 To row_max_link
            ' Green bands follow the silver ones, so where the count is below the flow the
            ' narrower green band sits on top and the silver excess shows beyond it.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then
                ' Strict: only counts below the assigned flow; counts above were drawn red
                ' earlier.
                If link_2_suite(scenario_i, i).comptages_a_utiliser < debits_tv_link(scenario_i, 0, i) Then
                    demi_largeur_trait_dbl = Abs(link_2_suite(scenario_i, i).comptages_a_utiliser * coeff_largeur_trait_troncons_dbl)
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    couleur_trait = "lawngreen"

                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).X_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).Y_pour_affichage
                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).X_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).Y_pour_affichage

                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2

                    longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                    longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                    x1 = x1 + decalage_x
                    x2 = x2 + decalage_x
                    y1 = y1 + decalage_y
                    y2 = y2 + decalage_y

                    '-------------------------------------------------------------------------------------------------------
                    '  ajout de x1,x2,y1,y2
                    '-------------------------------------------------------------------------------------------------------

                    ligne_as_string = "<line"
                    ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                    ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                    ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                    monstream.WriteLine(ligne_as_string)
                End If
            End If
        Next

        '------------------------------------------------------------
        ' Textes : insuffisances
        '------------------------------------------------------------
        taille_texte = demi_largeur_4

        For i = 1 To row_max_link
            ' The label is written for each open link with a positive count.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And (link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Or link_2_suite(scenario_i, i).comptages_a_utiliser > 0) Then


                ' This offset is based on the assigned flow, so the label sits just outside the
                ' silver band.
                demi_largeur_trait_dbl = Abs(debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).X_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).Y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).X_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).Y_pour_affichage

                ' Labels are anchored at the link midpoint.
                coord_x = x1 + x2
                coord_x = coord_x / 2
                coord_y = y1 + y2
                coord_y = coord_y / 2

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2

                longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                ' Moving by twice (half-width + 1) puts the anchor at 2·half-width + 2, one unit
                ' beyond the silver band's outer edge. Example: flow 300, scale 0.01 give
                ' half-width 3, an anchor 8 units from the axis and the band ending at 7.
                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=" & Chr(34) & CStr(CInt(Fix(coord_x))) & Chr(34) & " y=" & Chr(34) & CStr(CInt(Fix(coord_y))) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                ' The text is the assigned flow, truncated to an integer.
                ligne_as_string = ligne_as_string + CStr(CInt(Fix(debits_tv_link(scenario_i, 0, i)))) + ""
                ligne_as_string = ligne_as_string + "</text>"
                monstream.WriteLine(ligne_as_string)
            End If
        Next


        '---------------------------------------------------------------------------------------------------------
        ' Textes : écarts entre débits affectés et comptages
        '---------------------------------------------------------------------------------------------------------
        taille_texte = demi_largeur_trait_legende_40

        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then

                ' The factor 1.5 pushes the difference label farther out than the flow label: with
                ' the numbers above, half-width 4.5 places it 11 units from the axis instead of 8.
                demi_largeur_trait_dbl = Abs(1.5 * debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).X_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).Y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).X_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).Y_pour_affichage

                coord_x = x1 + x2
                coord_x = coord_x / 2
                coord_y = y1 + y2
                coord_y = coord_y / 2

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2

                longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=" & Chr(34) & CStr(CInt(Fix(coord_x))) & Chr(34) & " y=" & Chr(34) & CStr(CInt(Fix(coord_y))) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                ' Flow minus count, truncated: positive where the assigned flow exceeds the count
                ' (green links), negative on red links. Example: flow 300 and count 500 print
                ' -200.
                ligne_as_string = ligne_as_string + CStr(CInt(Fix(debits_tv_link(scenario_i, 0, i) - link_2_suite(scenario_i, i).comptages_a_utiliser))) + ""
                ligne_as_string = ligne_as_string + "</text>"
                monstream.WriteLine(ligne_as_string)
            End If
        Next

        '------------------------------------------------------------
        ' Caré (car un rectangle !) de chaque noeud-noeud
        '------------------------------------------------------------

        For id = 1 To num_id_noeud_max
            ' Node ids 1..num_id_noeud_max are mapped to rows; ids whose node does not exist are
            ' skipped.
            If noeud(Me.row_noeud_du_id_noeud(id)).noeud_existe Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                ' The checks run in sequence and a later match overrides an earlier one, so a node
                ' flagged est_une_zone is fuchsia whatever its type_intersection.
                If noeud(Me.row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If noeud(Me.row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                If noeud(Me.row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If
                ' Each side is 2 × half-width and the top-left corner is offset by half-width,
                ' centring the square on the node: 20 × 20 for "feux", 12 × 12 otherwise. Squares
                ' follow all bands, so they cover the link ends.
                ligne_as_string = "<rect width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " x=" & Chr(34) & CStr(noeud(Me.row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " y=" & Chr(34) & CStr(noeud(Me.row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                monstream.WriteLine(ligne_as_string)
            End If
        Next

        ' A second pass over the same ids writes the numbers after all squares, so no square
        ' covers a label.
        For id = 1 To num_id_noeud_max
            ' The number is placed 10 units right of and demi_largeur_4 below the node centre, and
            ' shows the node id rather than its row.
            If noeud(Me.row_noeud_du_id_noeud(id)).noeud_existe Then
                '---------------------------------------------------------------------
                ' Texte : ecriture du numéro de noeud
                '---------------------------------------------------------------------

                ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(Me.row_noeud_du_id_noeud(id)).X_pour_affichage + 10) & Chr(34) & " y=" & Chr(34) & CStr(noeud(Me.row_noeud_du_id_noeud(id)).Y_pour_affichage + demi_largeur_4) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud) & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string + CStr(id) + ""
                ligne_as_string = ligne_as_string + "</text>"
                monstream.WriteLine(ligne_as_string)
            End If
        Next

        '------------------------------------------------------------
        ' Texte : ecriture du numéro de ZONE
        ' Les numéros de zones ont la couleur des noeuds de transit.
        '------------------------------------------------------------

        taille_texte = demi_largeur_17

        ' Zone labels are written last so they lie on top; only existing zones tied to a positive
        ' node id get one.
        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ' Placed demi_largeur_17 right of the zone's node; the text uses the zone row
                    ' j, not the node id.
                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(Me.row_noeud_du_id_noeud(id_noeud)).X_pour_affichage + demi_largeur_17) & Chr(34) & " y=" & Chr(34) & CStr(noeud(Me.row_noeud_du_id_noeud(id_noeud)).Y_pour_affichage + demi_largeur_4) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string + "Zone " + CStr(j) + ""
                    ligne_as_string = ligne_as_string + "</text>"
                    monstream.WriteLine(ligne_as_string)

                End If
            End If
        Next

        '------------------------------------------------------------
        ' Fermeture du fichier svg
        '------------------------------------------------------------

        ligne_as_string = "</svg>"
        ' The closing tag must be the final element; anything written after it would fall outside
        ' the SVG root.
        monstream.WriteLine(ligne_as_string)
        Finally
        ' Runs whether or not drawing succeeded, flushing buffered text and releasing the file.
        monstream.Close()
        End Try

    End Sub
End Class
