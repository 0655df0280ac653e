' Writes an SVG map of the road network for the current scenario, comparing traffic counts with
' the modelled total flow on each link. A single method does the work. It opens the file and has
' En_tete_du_fichier_svg_inkscape write the header. It then emits shapes in successive passes over
' the links, the legend, the nodes and the zones, and finally closes the root element. All inputs
' are form-level state shared with the rest of the class (link_2_suite and debits_tv_link indexed
' by scenario_i, the Nodes table with its id-to-row map, and the zone arrays), so these must be
' filled before the call. SVG paints later elements over earlier ones, so the order of the passes
' decides which bands and labels stay visible.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Math

Partial Public Class Form1
	Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Takes the full output path. Any exception raised by File or StreamWriter for an unwritable
    ''' path propagates to the caller. Band widths scale linearly with the flows through
    ''' coeff_mult_largeur_trait_dbl(1), which is doubled into coeff_largeur_trait_troncons_dbl just
    ''' above the file handling.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_base_et_comptages(ByVal fichier As String)
        ' Ne convient pas pour fichiers situés sur réseau, ne pas utiliser Directory.têxist
        '---------------------------------------------------------------------------------

        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(1) * 2

        ' Any earlier file at this path is removed first, so the output holds only this drawing.
        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If


        ' The writer is disposed at End Using even if a pass throws; in that case the file keeps
        ' whatever lines were already written.
        Using sw As New System.IO.StreamWriter(fichier)

        ' The header has to come before any shape; this method itself writes only the closing
        ' </svg> tag, never an opening one.
        Call En_tete_du_fichier_svg_inkscape(sw, fichier)

        '   2) Trait rouge derriere flux comptabilisés
        '   ------------------------------------------
        For i = 1 To row_max_link_dont_connecteurs

            ' Red pass, limited to links open to cars and trucks that have a positive count. The
            ' band is sized by the count and is drawn only where the count exceeds the modelled
            ' flow, so it is wider than the grey flow band written next and remains visible as a
            ' red fringe beyond it.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then

                If link_2_suite(scenario_i, i).comptages_a_utiliser > debits_tv_link(scenario_i, 0, i) Then

                    ' Half-width in drawing units. For example, a count of 1200 with
                    ' coeff_mult_largeur_trait_dbl(1) = 0.01 gives 1200 × 0.02 = 24, hence a 48px
                    ' stroke. Abs keeps the result positive if the coefficient is negative.
                    demi_largeur_trait_dbl = Abs(link_2_suite(scenario_i, i).comptages_a_utiliser * coeff_largeur_trait_troncons_dbl)
                    ' The clamp keeps links with tiny counts drawn at 2px instead of vanishing.
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    couleur_trait = "red"

                    ' The start node's row is turned into its id and back into a row through
                    ' row_noeud_du_id_noeud, so the coordinates come from whatever row that map
                    ' holds for the id.
                    StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage 'le x du noeud est en metres
                    StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage 'le y du noeud est en metres

                    EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                    EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                    'on se décale de la demi distance de largeur du trait, le trait étant à 90° par rapport à la ligne
                    '------------------------------------------------------------------------------------------------

                    decalage_x = -(EndY - StartY)
                    ' (decalage_x, decalage_y) = (−(EndY−StartY), EndX−StartX) is the link
                    ' direction turned a quarter turn. Because the SVG y axis points down, a link
                    ' running left to right (dx = 100, dy = 0) gives (0, 100), a downward shift.
                    ' The reverse link of a two-way pair is therefore shifted to the opposite
                    ' side.
                    decalage_y = -(StartX - EndX)

                    ' This perpendicular has the same length as the link. If both nodes share a
                    ' position the length is 0, and the divisions below have no finite result.
                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    ' Shifting by half-width + 1 puts the band's inner edge 1 unit from the link
                    ' axis and its outer edge at 2 × half-width + 1. The red, grey and green bands
                    ' all follow this rule, so bands of different widths share the inner edge and
                    ' a narrower band drawn later sits inside a wider one.
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                    ' Both ends move by the same vector, so the band stays parallel to the link.
                    StartX = StartX + decalage_x
                    EndX = EndX + decalage_x

                    StartY = StartY + decalage_y
                    EndY = EndY + decalage_y

                    '------------------------------------------------------------------------------------------------

                    ligne_as_string = "<line"
                    ' Fix truncates toward zero before CInt, so a shifted point at 10.9 is written
                    ' as 10 and one at −10.9 as −10.
                    ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
                    ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
                    ' The butt line cap stops the band at the two nodes instead of extending past
                    ' them. The width is truncated too, so a half-width of 1.4 gives 2.8, written
                    ' as a 2px stroke.
                    ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                    sw.WriteLine(ligne_as_string)

                End If

            End If

        Next i

        '   3) Trait gris
        '   -------------
        For i = 1 To row_max_link_dont_connecteurs

            ' Grey pass: every link open to cars and trucks gets a band sized by the modelled
            ' flow, whatever its count. Because it is written after the red pass, it covers the
            ' inner part of each red band, leaving only the excess of count over flow showing in
            ' red.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' Uses the same scale as the count bands but without Abs, so a negative flow or
                ' coefficient drops to the clamp of 1.
                demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(1) * 2
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                couleur_trait = "silver"

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage

                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                '------------------------------------------------------------------------------------------------

                decalage_x = -(EndY - StartY)
                decalage_y = -(StartX - EndX)

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                StartX = StartX + decalage_x
                EndX = EndX + decalage_x

                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                '------------------------------------------------------------------------------------------------

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                sw.WriteLine(ligne_as_string)

            End If

        Next i

        '   1) on dessine les légendes
        '   -------------------------
        pipo_int_1 = 0
        ' Legend pass: twelve horizontal bars 400 units long, starting at the graph margin.
        ' pipo_int_1 runs 10, 20 … 120 and y = margin + 10 × pipo_int_1, so the bars are stacked
        ' every 100 units downward.
        For i = 1 To 12

            couleur_trait = "gainsboro"

            ' The colour is set by the first threshold that pipo_int_1 exceeds. For example, 10
            ' stays gainsboro, 20 gives palegreen, 50 gives yellow, 110 gives darkred and 120
            ' gives black.
            pipo_int_1 = pipo_int_1 + 10
            If pipo_int_1 > 110 Then
                couleur_trait = "black"
            ElseIf pipo_int_1 > 100 Then
                couleur_trait = "darkred"
            ElseIf pipo_int_1 > 90 Then
                couleur_trait = "red"
            ElseIf pipo_int_1 > 80 Then
                couleur_trait = "tomato"
            ElseIf pipo_int_1 > 70 Then
                couleur_trait = "orange"
            ElseIf pipo_int_1 > 60 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > 50 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > 40 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > 20 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > 10 Then
                couleur_trait = "palegreen"
            End If

            StartX = marge_des_graphes_en_metre + 0
            EndX = marge_des_graphes_en_metre + 400
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = marge_des_graphes_en_metre + 10 * pipo_int_1

            ' Unlike the link bands, the legend stroke width is written as 2 ×
            ' demi_largeur_trait_legende_40 without truncation.
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40

            '   dessin du gros trait
            '   --------------------

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & 2 * demi_largeur_trait_dbl & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            sw.WriteLine(ligne_as_string)

        Next i

        '   2) Trait lawngeen derriere pour véhicules comptabilisés
        '   -----------------------------------------------------
        For i = 1 To row_max_link_dont_connecteurs

            ' Green pass: links with a positive count below the modelled flow. The band is sized
            ' by the count, so it is narrower than the grey band already written and lands on top
            ' of it, covering its inner part.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then

                ' This comparison is strict, like the red one, so a count exactly equal to the
                ' flow gets neither a red nor a green band.
                If link_2_suite(scenario_i, i).comptages_a_utiliser < debits_tv_link(scenario_i, 0, i) Then

                    ' Worked example with a coefficient of 0.02: flow 1500 and count 900 give
                    ' half-widths of 30 for grey and 18 for green. The grey band then spans 1 to
                    ' 61 units from the axis and the green band 1 to 37, so green covers the inner
                    ' 36px.
                    demi_largeur_trait_dbl = Abs(link_2_suite(scenario_i, i).comptages_a_utiliser * coeff_largeur_trait_troncons_dbl)
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    couleur_trait = "lawngreen"

                    StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage 'le x du noeud est en metres
                    StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage 'le y du noeud est en metres

                    EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                    EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                    'on se décale de la demi distance de largeur du trait, le trait étant à 90° par rapport à la ligne
                    '------------------------------------------------------------------------------------------------

                    decalage_x = -(EndY - StartY)
                    decalage_y = -(StartX - EndX)

                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                    StartX = StartX + decalage_x
                    EndX = EndX + decalage_x

                    StartY = StartY + decalage_y
                    EndY = EndY + decalage_y

                    '------------------------------------------------------------------------------------------------

                    ligne_as_string = "<line"
                    ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
                    ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
                    ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                    sw.WriteLine(ligne_as_string)

                End If

            End If

        Next i

        '   4) On affiche les flux non encore relies en rouge
        '   -------------------------------------------------

        taille_texte = 20
        ' First label pass, at 20px: the modelled flow is printed beside each open link that has a
        ' positive count.
        For i = 1 To row_max_link_dont_connecteurs

            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And (link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Or link_2_suite(scenario_i, i).comptages_a_utiliser > 0) Then

                ' Label spacing follows the flow's half-width, so labels on busy links sit further
                ' out and clear of the grey band.
                demi_largeur_trait_dbl = Abs(debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage

                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' Midpoint of the link; for example, nodes at (0,0) and (200,100) give (100,50).
                coord_x = StartX + EndX
                coord_x = coord_x / 2
                coord_y = StartY + EndY
                coord_y = coord_y / 2

                '------------------------------------------------------------------------------------------------

                decalage_x = -(EndY - StartY)
                decalage_y = -(StartX - EndX)

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                ' The label goes twice the band shift out from the midpoint, which is 2 ×
                ' half-width + 2 from the axis. That is just past the grey band's outer edge at 2
                ' × half-width + 1, on the same side as the bands.
                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=" & Chr(34) & CInt(Fix(coord_x)) & Chr(34) & " y=" & Chr(34) & CInt(Fix(coord_y)) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                ' The flow is truncated, so 1499.8 is printed as 1499.
                ligne_as_string = ligne_as_string & CInt(Fix(debits_tv_link(scenario_i, 0, i))) & ""
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)

            End If

        Next i

        '   2 - 5) on affiche les flux non encore relies en rouge
        '   -----------------------------------------------------
        taille_texte = 40
        ' Second label pass, at 40px, for the same links: prints flow minus count. Flow 1500 and
        ' count 900 print 600, and the value is negative where the count exceeds the flow.
        For i = 1 To row_max_link_dont_connecteurs

            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then

                ' The 1.5 factor places these larger labels at 3 × half-width + 2 rather than 2 ×
                ' half-width + 2. For a flow half-width of 30 the 20px label sits 62 units out and
                ' this one 92. When both half-widths clamp to 1, the two labels land on the same
                ' point.
                demi_largeur_trait_dbl = Abs(1.5 * debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage 'le x du noeud est en metres
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage 'le y du noeud est en metres

                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                coord_x = StartX + EndX
                coord_x = coord_x / 2
                coord_y = StartY + EndY
                coord_y = coord_y / 2

                '------------------------------------------------------------------------------------------------

                decalage_x = -(EndY - StartY)
                decalage_y = -(StartX - EndX)

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=" & Chr(34) & CInt(Fix(coord_x)) & Chr(34) & " y=" & Chr(34) & CInt(Fix(coord_y)) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                ' The difference is taken before truncation, so 1500.6 − 900 = 600.6 is written as
                ' 600.
                ligne_as_string = ligne_as_string & CInt(Fix(debits_tv_link(scenario_i, 0, i) - link_2_suite(scenario_i, i).comptages_a_utiliser)) & ""
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)

            End If

        Next i

        '   6) on met les noeuds
        '   --------------------

        For id = 1 To num_id_noeud_max
            ' Node pass: one square per existing node id from 1 to num_id_noeud_max, centred on
            ' the node by subtracting the half-width from x and y.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                ' Later tests override earlier ones, so a zone node is drawn fuchsia at half-width
                ' 6 even if it is also "feux". Any other type_intersection value keeps the grey
                ' default.
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If

                ' Node coordinates are written as their raw Double text, unlike link endpoints, so
                ' fractional positions keep their decimals in the file.
                ligne_as_string = "<rect" & " width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34) & " y=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                sw.WriteLine(ligne_as_string)
            End If
        Next id

        '   8) on ecrit les numeros de noeud
        '   --------------------------------

        For id = 1 To num_id_noeud_max
            ' Node numbers are written after all the squares, so no square hides a number. Each
            ' number sits 10 units right of and 20 below its node centre.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ' taille_texte_numero_noeud is not set here; only taille_texte is reset by this
                ' method before each labelling pass.
                ligne_as_string = "<text x=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & taille_texte_numero_noeud & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)
            End If
        Next id

        '   9) on ajoute les zones
        '   ----------------------
        taille_texte = 50

        ' Zone pass: for each existing zone row whose attached node id is above 0, "Zone j" is
        ' written 50 units right of and 20 below that node in 50px text. Here j is the zone row,
        ' not the node id.
        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & Chr(34) & " y=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "Zone " & j
                    ligne_as_string = ligne_as_string & "</text>"
                    sw.WriteLine(ligne_as_string)
                End If
            End If
        Next j

        ' The root element is closed last; every shape above must come before this tag for the
        ' file to stay well-formed SVG.
        ligne_as_string = "</svg>"
        sw.WriteLine(ligne_as_string)

        sw.Close()
        End Using

    End Sub

End Class
