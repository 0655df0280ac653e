' Writes the road network as an SVG drawing in two styles, each to a file path the caller gives.
' The first method draws 100 m and 500 m grid lines, then draws each link with a width set by its
' priority and a category label, then node squares, node numbers and zone labels. The second
' method has no grid: it draws each link with a width set by its capacity and a colour set by its
' category. Both methods read the same node, link and zone tables for the current `scenario_i`,
' and write their output in paint order, so later shapes cover earlier ones. Their working
' variables are declared outside these methods and are overwritten on each call.
Imports System.Drawing.Text
Imports System.Security.Cryptography
Imports System.Threading.Thread
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Net.Mime.MediaTypeNames

Partial Public Class Form1
    Inherits Form




    ''' <summary>
    ''' Builds the file in layers, from back to front: grid, links, link labels, node squares, node
    ''' numbers, zone labels. A shape written later paints over one written earlier, so changing the
    ''' order of these blocks changes what stays visible.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_categories_des_noeuds_et_troncons_et_grille(fichier As String)

        ' Removes any earlier drawing at this path before the new one is written.
        If System.IO.File.Exists(fichier) Then
            System.IO.File.Delete(fichier)
        End If

        ' Everything after this is inside Try, so the Finally block closes the writer even if a
        ' lookup or a conversion throws partway through.
        Dim objWriter = New System.IO.StreamWriter(fichier)
        Try

        ' Called before any shape is written, with the same writer and path, so its output comes
        ' first in the file.
        En_tete_du_fichier_svg_inkscape(objWriter, fichier)


        'dessin des lignes horizontales de la grille à  100 m
        ordonnee_ligne = 0
        ' Do…Loop Until runs at least once, so the line at 0 is drawn even when the frame height
        ' is 0. A line that falls exactly on `cadre_reseau_y2_positif` is still drawn. For
        ' example, a height of 1250 gives lines at 0, 100, …, 1200, which is 13 lines.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & cadre_reseau_x1_egal_0 & Chr(34) & " y1=" & Chr(34) & ordonnee_ligne & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & cadre_reseau_x2_positif & Chr(34) & " y2=" & Chr(34) & ordonnee_ligne & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "silver" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & "1px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 100
        Loop Until ordonnee_ligne > cadre_reseau_y2_positif

        'dessin des lignes verticales de la grille à 100 m
        abscisse_ligne = 0
        ' Same pattern along x: vertical lines at 0, 100, … up to the last multiple of 100 that
        ' does not pass `cadre_reseau_x2_positif`.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & abscisse_ligne & Chr(34) & " y1=" & Chr(34) & cadre_reseau_y1_egal_0 & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & abscisse_ligne & Chr(34) & " y2=" & Chr(34) & cadre_reseau_y2_positif & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "silver" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & "1px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 100
        Loop Until abscisse_ligne > cadre_reseau_x2_positif

        'dessin des lignes horizontales de la grille à 500 m
        ordonnee_ligne = 0
        ' The 500 m lines are 5px wide and are written after the 100 m lines, so they paint over
        ' the thin lines at the same positions. With a height of 1250 they fall at 0, 500 and
        ' 1000.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & cadre_reseau_x1_egal_0 & Chr(34) & " y1=" & Chr(34) & ordonnee_ligne & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & cadre_reseau_x2_positif & Chr(34) & " y2=" & Chr(34) & ordonnee_ligne & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "silver" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & "5px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 500
        Loop Until ordonnee_ligne > cadre_reseau_y2_positif

        'dessin des lignes verticales de la grille à 500 m
        abscisse_ligne = 0
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & abscisse_ligne & Chr(34) & " y1=" & Chr(34) & cadre_reseau_y1_egal_0 & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & abscisse_ligne & Chr(34) & " y2=" & Chr(34) & cadre_reseau_y2_positif & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "silver" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & "5px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 500
        Loop Until abscisse_ligne > cadre_reseau_x2_positif


        ' Draws one line per link row, from 1 to `row_max_link`, using the link's state in the
        ' current scenario.
        For i = 1 To row_max_link
            demi_largeur_trait_dbl = 15
            couleur_trait = "grey"

            ' Sets the half-width: priority 2 gives 20, and every other value keeps 15. The stroke
            ' is twice this value, so 40px or 30px.
            If (link_2_suite(scenario_i, i).priority = 2) Then demi_largeur_trait_dbl = 20
            If (link_2_suite(scenario_i, i).priority = 1) Then demi_largeur_trait_dbl = 15

            ' A link closed to traffic is drawn in orange at half-width 15, whatever its priority,
            ' because this check comes after the priority checks.
            If (link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False) Then
                couleur_trait = "orange"
                demi_largeur_trait_dbl = 15
            End If

            ' Link rows store node ids, and `row_noeud_du_id_noeud` maps each id to its row in
            ' `noeud`. Both lookups must resolve for every link row, or the indexing fails.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            ' The vector (y1−y2, x2−x1) is the link direction turned a quarter turn. A link stored
            ' in the opposite direction gets the opposite vector, so the two directions of a
            ' street are drawn on opposite sides of the centreline.
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2

            ' This length is the length of the link itself. It is only non-zero when the two end
            ' nodes have different display positions.
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

            ' Scales the unit normal to half-width + 1, so the line's inner edge stays just off
            ' the centreline. Example: from (0,0) to (300,400), the vector is (−400,300), the
            ' length is 500 and the unit vector is (−0.8,0.6). With half-width 15 this gives the
            ' offset (−12.8,9.6).
            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)


            ' Both endpoints move by the same offset, so the drawn line stays parallel to the
            ' link.
            x1 += decalage_x
            x2 += decalage_x
            y1 += decalage_y
            y2 += decalage_y

            ligne_as_string = "<line"
            ' Fix truncates toward zero. In the example above, the shifted start (−12.8,9.6) is
            ' written as (−12,9) and the end (287.2,409.6) as (287,409).
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & couleur_trait & Chr(34)
            ' The stroke width is the full width, twice the half-width, so the offset above places
            ' the whole stroke on one side of the centreline.
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & 2 * demi_largeur_trait_dbl & "px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)
        Next i

        ' The label font size comes from `demi_largeur_4` and is used for every link label below.
        taille_texte = demi_largeur_4
        ' A second pass over the links repeats the half-width rules of the drawing loop. The label
        ' offsets then match the drawn lines, and all labels are written after every line, so
        ' lines never cover them. The two width blocks must be kept the same.
        For i = 1 To row_max_link
            demi_largeur_trait_dbl = 15
            If (link_2_suite(scenario_i, i).priority = 2) Then demi_largeur_trait_dbl = 20
            If (link_2_suite(scenario_i, i).priority = 1) Then demi_largeur_trait_dbl = 15
            If (link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False) Then demi_largeur_trait_dbl = 15
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            ' The midpoint of the link is where its label is anchored, before the sideways shift.
            coord_x = x1 + x2
            coord_x = coord_x / 2
            coord_y = y1 + y2
            coord_y = coord_y / 2

            decalage_x = -y2 + y1
            decalage_y = -x1 + x2

            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

            ' The label moves twice the line offset from the midpoint, past the outer edge of the
            ' stroke. Example: midpoint (150,200) plus 2×(−12.8,9.6) gives (124.4,219.2), which is
            ' truncated to (124,219).
            coord_x = Fix(coord_x + 2 * decalage_x)
            coord_y = Fix(coord_y + 2 * decalage_y)


            ligne_as_string = "<text x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "red" & Chr(34)
            ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
            ' The label is the link's `row_category`, written for every link, including closed
            ' ones.
            ligne_as_string = ligne_as_string & link_1_fixe(i).row_category & ""
            ligne_as_string = ligne_as_string & "</text>"
            objWriter.WriteLine(ligne_as_string)
        Next i

        'tracé des noeuds
        For id = 1 To num_id_noeud_max

            ' Loops over node ids from 1 to `num_id_noeud_max` and skips ids whose mapped row is
            ' not marked as existing.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"

                ' Any `type_intersection` value that none of these four strings matches keeps the
                ' default: grey, half-width 7.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If

                ' The checks run in sequence, so a later match replaces an earlier one. A node
                ' under construction overrides its intersection type, and a zone node overrides
                ' both.
                If (noeud(row_noeud_du_id_noeud(id))).de_construction = True Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "orange"
                End If

                If (noeud(row_noeud_du_id_noeud(id))).est_une_zone = True Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ' Scales the half-width by `coeff_taille_noeud`/10, so 10 leaves the sizes
                ' unchanged and 20 doubles them. CInt rounds halves to even: with a coefficient of
                ' 15, half-width 7 gives 10.5, which becomes 10.
                demi_largeur_du_noeud = CInt(coeff_taille_noeud / 10.0 * demi_largeur_du_noeud)

                ' Moving the top-left corner back by the half-width centres a square of side
                ' 2×half-width on the node's display position.
                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & CStr(CInt(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud)) & Chr(34) & " y=" & Chr(34) & CStr(CInt(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud)) & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next id


        ' Node numbers are written in a separate pass after all the squares, so no square covers a
        ' number. Each number is the node id, placed at an offset of `col_arbo` in x and
        ' `demi_largeur_4` in y from the node.
        For id = 1 To num_id_noeud_max

            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                ligne_as_string = "<text x=" & Chr(34) & CStr((noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + col_arbo)) & Chr(34) & " y=" & Chr(34) & CStr((noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4)) & Chr(34)
                ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "black" & Chr(34)
                ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud) & "px" & Chr(34) & ">"

                ligne_as_string = ligne_as_string & id & ""
                ligne_as_string = ligne_as_string & "</text>"

                objWriter.WriteLine(ligne_as_string)
            End If

        Next id


        ' The zone label font size comes from `demi_largeur_17` and replaces the link label size
        ' set earlier.
        taille_texte = demi_largeur_17


        For j = 1 To row_max_zone

            ' A zone row is labelled only if it exists and its node id is positive. A zone with id
            ' 0 or less has no position to anchor a label, so it is skipped.
            If zone_existe_row(j) = True Then

                If noeud_id_de_la_zone_row_zone(j) > 0 Then

                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4) & Chr(34)
                    ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "black" & Chr(34)
                    ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ' The text shows the zone row number `j`, not the node id of the zone.
                    ligne_as_string = ligne_as_string & "Zone " & j & ""
                    ligne_as_string = ligne_as_string & "</text>"

                    objWriter.WriteLine(ligne_as_string)

                End If

            End If

        Next j


        'fin du fichier
        ligne_as_string = "</svg>"
        ' The closing tag is written only when every layer was written without an error. If an
        ' exception is thrown, the file is closed without it.
        objWriter.WriteLine(ligne_as_string)

        'on referme
        Finally
            ' Closing the writer flushes the buffered lines to disk. Without this, the end of the
            ' file could be lost.
            objWriter.Close()
        End Try


    End Sub


    ''' <summary>
    ''' Draws the links coloured by category, with widths that scale with capacity. Only open links
    ''' get category labels, and node squares use fixed sizes with no construction colour. The file
    ''' is assembled in the same paint order as the gridded drawing, but without the grid.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_categorie_des_troncons(fichier As String)

        ' Reads the width multiplier for the current scenario once, before any link is drawn. Both
        ' the line loop and the label loop use it.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        If System.IO.File.Exists(fichier) Then
            System.IO.File.Delete(fichier)
        End If

        Dim objWriter = New System.IO.StreamWriter(fichier)
        Try
        En_tete_du_fichier_svg_inkscape(objWriter, fichier)

        'tracé des troncons
        For i = 1 To row_max_link

            ' For a real link, the width comes from capacity × multiplier. A virtual connector is
            ' always given 20, whatever its capacity.
            If (link_1_fixe(i).est_connecteur_virtuel = False) Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If

            demi_largeur_trait_dbl = Fix(pippox_double)
            ' Fix truncates the product, and any result below 1 becomes 1. Example with a
            ' multiplier of 0.01: capacity 1800 gives half-width 18 and a 36px stroke, while
            ' capacity 50 gives 0.5, which truncates to 0 and is raised to 1, for a 2px stroke.
            If (demi_largeur_trait_dbl < 1) Then demi_largeur_trait_dbl = 1
            couleur_trait = "gainsboro"
            pipo_int_1 = link_1_fixe(i).row_category
            ' Closed links keep gainsboro. For an open link, the first branch whose value equals
            ' the category sets the colour. A category that matches no branch, such as 0 or a
            ' negative value, also stays gainsboro.
            If (link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True) Then

                If pipo_int_1 = 1 Then
                    couleur_trait = "black"
                ElseIf pipo_int_1 = 2 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 = 3 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 = 4 Then
                    couleur_trait = "tomato"
                ElseIf pipo_int_1 = 5 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 = 6 Then
                    couleur_trait = "gold"
                ElseIf pipo_int_1 = 7 Then
                    couleur_trait = "khaki"
                ElseIf pipo_int_1 = 8 Then
                    couleur_trait = "yellow"
                ElseIf pipo_int_1 = 9 Then
                    couleur_trait = "Chocolate"
                ElseIf pipo_int_1 = col_arbo Then
                    couleur_trait = "Coral"
                ElseIf pipo_int_1 = col_hpm Then
                    couleur_trait = "DarkBlue"
                ElseIf pipo_int_1 = 12 Then
                    couleur_trait = "DarkGoldenRod"
                ElseIf pipo_int_1 = col_hps Then
                    couleur_trait = "DarkKhaki"
                ElseIf pipo_int_1 = 14 Then
                    couleur_trait = "DarkMagenta"
                ElseIf pipo_int_1 = 15 Then
                    couleur_trait = "DarkOliveGreen"
                ElseIf pipo_int_1 = 16 Then
                    couleur_trait = "DarkOrchid"
                ElseIf pipo_int_1 = 17 Then
                    couleur_trait = "DarkSeaGreen"
                ElseIf pipo_int_1 = 18 Then
                    couleur_trait = "DarkSlateBlue"
                ElseIf pipo_int_1 = 19 Then
                    couleur_trait = "DarkSlateGray"
                ElseIf pipo_int_1 = demi_largeur_4 Then
                    couleur_trait = "DeepPink"
                ElseIf pipo_int_1 = 21 Then
                    couleur_trait = "DeepSkyBlue"
                ElseIf pipo_int_1 = 22 Then
                    couleur_trait = "IndianRed"
                ElseIf pipo_int_1 = 23 Then
                    couleur_trait = "Indigo"
                ElseIf pipo_int_1 = 24 Then
                    couleur_trait = "Khaki"
                ElseIf pipo_int_1 = demi_largeur_5 Then
                    couleur_trait = "LightBlue"
                ElseIf pipo_int_1 = 26 Then
                    couleur_trait = "LightSeaGreen"
                ElseIf pipo_int_1 = 27 Then
                    couleur_trait = "LightSteelBlue"
                ElseIf pipo_int_1 = 28 Then
                    couleur_trait = "MediumPurple"
                ElseIf pipo_int_1 = 29 Then
                    couleur_trait = "MediumSeaGreen"
                ElseIf pipo_int_1 = 29 Then
                    couleur_trait = "OliveDrab"
                ElseIf pipo_int_1 = 30 Then
                    couleur_trait = "Peru"
                ElseIf pipo_int_1 = 31 Then
                    couleur_trait = "Plum"
                ElseIf pipo_int_1 = 32 Then
                    couleur_trait = "Teal"
                ElseIf pipo_int_1 >= 32 Then
                    couleur_trait = "Thistle"
                End If

            End If

            ' Uses the same offset to the side as the gridded drawing, scaled by the
            ' capacity-based half-width. Links with wider strokes therefore sit further from the
            ' centreline.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2

            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

            x1 += decalage_x
            x2 += decalage_x
            y1 += decalage_y
            y2 += decalage_y

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & couleur_trait & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)

        Next i

        ' The category label font size comes from `demi_largeur_19`.
        taille_texte = demi_largeur_19
        For i = 1 To row_max_link

            ' Only open links with a positive category get a label. The rest get no text, but
            ' their lines were still drawn above.
            If (link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True) Then

                If (link_1_fixe(i).row_category > 0) Then

                    If (link_1_fixe(i).est_connecteur_virtuel = False) Then
                        pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                    Else
                        pippox_double = 20
                    End If

                    ' Repeats the width rules of the line loop so each label lands at twice that
                    ' link's offset, just past its stroke. Change both places together.
                    demi_largeur_trait_dbl = Fix(pippox_double)
                    If (demi_largeur_trait_dbl < 1) Then demi_largeur_trait_dbl = 1

                    pipo_int_2 = link_1_fixe(i).row_category

                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                    coord_x = x1 + x2
                    coord_x = coord_x / 2
                    coord_y = y1 + y2
                    coord_y = coord_y / 2

                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2

                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                    coord_x = Fix(coord_x + 2 * decalage_x)
                    coord_y = Fix(coord_y + 2 * decalage_y)

                    ligne_as_string = "<text x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34)
                    ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "red" & Chr(34)
                    ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ' The label is the category number that chose the line colour above.
                    ligne_as_string = ligne_as_string & pipo_int_2 & ""
                    ligne_as_string = ligne_as_string & "</text>"
                    objWriter.WriteLine(ligne_as_string)
                End If

            End If

        Next i

        'tracé des noeuds
        For id = 1 To num_id_noeud_max

            ' The node squares here are not scaled by `coeff_taille_noeud`. A signal node ("feux")
            ' uses half-width 8, not 10.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If

                ' This method has no construction check, so the zone override applies directly
                ' after the intersection type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & CStr(CInt(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud)) & Chr(34) & " y=" & Chr(34) & CStr(CInt(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud)) & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)

            End If


        Next id

        'numeros des noeuds
        For id = 1 To num_id_noeud_max

            ' Node numbers are written after every square, at the same offsets as in the gridded
            ' drawing.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                ligne_as_string = "<text x=" & Chr(34) & CStr((noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + col_arbo)) & Chr(34) & " y=" & Chr(34) & CStr((noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4)) & Chr(34)
                ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "black" & Chr(34)
                ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte_numero_noeud & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & id & ""
                ligne_as_string = ligne_as_string & "</text>"
                objWriter.WriteLine(ligne_as_string)

            End If

        Next id

        'zones
        taille_texte = demi_largeur_17


        ' Uses the same rules for zone labels as the gridded drawing: an existing zone row with a
        ' positive node id, labelled by row number.
        For j = 1 To row_max_zone

            If zone_existe_row(j) = True Then

                If noeud_id_de_la_zone_row_zone(j) > 0 Then

                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4) & Chr(34)
                    ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "black" & Chr(34)
                    ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "Zone " & j & ""
                    ligne_as_string = ligne_as_string & "</text>"
                    objWriter.WriteLine(ligne_as_string)

                End If

            End If


        Next j


        'fin du fichier
        ligne_as_string = "</svg>"
        ' Closes the svg element. As in the other method, this line is reached only when every
        ' layer was written.
        objWriter.WriteLine(ligne_as_string)

        'on referme
        Finally
            ' Runs even after a failure, which releases the file so the next call can delete and
            ' rewrite it.
            objWriter.Close()
        End Try


    End Sub


End Class
