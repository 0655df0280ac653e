' Writes one SVG drawing of the road network and its origin–destination demand, and holds two
' helpers used around that job. Dessin_de_chaque_generateur opens the target file and calls
' En_tete_du_fichier_svg_inkscape to write the XML declaration, the opened svg root and its
' metadata. It then appends shapes in a fixed order, so later ones paint over earlier ones: links,
' a colour legend, node squares, desire lines, their values, zone circles and zone names. It then
' closes the root. Every step reads and writes class-level fields (node and link tables, demand
' matrices, coordinate variables, ligne_as_string). Identifie_les_noeuds_de_construction counts
' links per node, and Kill_kill_excel ends window-less processes of the given name.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices 'DllImport
Imports System.IO
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D 'for DashStyle
Imports System.Collections.ObjectModel 'Collection timer
Imports System.Math
Imports System.Threading 'horaire syst Sleep
Imports System.Runtime.InteropServices.Marshal
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    'en fait, dans la branche "SVG dessin riche avec les courbes de niveau et demi largeur des liens et diam des noeuds proportionnels au pop_capta," 
    '(plus bas dans DERNIERES MODIF ET NOUVELLES EVOLUTIONS)

    '------------------------------------------------------

    '*************************************************
    '*************************************************
    Sub Dessin_de_chaque_generateur(ByVal fichier As String)
        '-------------------------------
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        '.............................

        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then


                '.............................

                demi_largeur_du_noeud = 0
                For row_zone_arrivee = 1 To row_max_zone
                    demi_largeur_du_noeud = demi_largeur_du_noeud + CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)))
                Next row_zone_arrivee
                demi_largeur_du_noeud = CInt(Fix(10 * Sqrt(demi_largeur_du_noeud)))
                couleur_du_noeud = "fuchsia"
            End If
        Next row_zone_depart

        '----------------------------
        If File.Exists(fichier) Then File.Delete(fichier)
        ' Shapes are built one SVG element per text line into this writer. The StreamWriter(path)
        ' constructor creates the file, or truncates it if it exists. The header must go in first
        ' because it writes the svg start tag that every element below belongs to.
        Dim flux = New StreamWriter(fichier)
        ' The header leaves the svg root open; the matching "</svg>" is written at the end of this
        ' method, just before the writer is closed.
        Call En_tete_du_fichier_svg_inkscape(flux, fichier)

        '------------------------------------------------------
        '------------------------------------------------------
        '------------------------------------------------------
        For i = 1 To row_max_link
            ' Only links open to traffic in scenario 1 are drawn, because both the open flag and
            ' the flow use index 1 as the scenario. Flow times the width coefficient gives the
            ' half stroke width.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                demi_largeur_trait_dbl = debits_tv_link(1, 0, i) * coeff_largeur_trait_troncons_dbl

                ' Clamping to 1 keeps links with zero or tiny flow visible as a 2px line instead
                ' of vanishing.
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                couleur_trait = "silver"
                ' Link ends come from the link's start and end node ids, mapped to table rows and
                ' then to display coordinates.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                '..............................
                decalage_x = (-y2 + y1) ' /(2 Racine 2) * Racine 2 * demili largeur eme trait = décalage /2 * racine (y2-y1) ^2 + (x2-x1) ^2
                decalage_y = (-x1 + x2) ' /(2 Racine 2) * Racine 2 * demili largeur eme trait = décalage /2 * racine (y2-y1) ^2 + (x2-x1) ^2
                ' The length of the perpendicular equals the segment length; dividing by it below
                ' gives a unit vector.
                longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                ' The shift is half width plus 1, so the line's inner edge sits 1 unit off the
                ' node-to-node axis. Example: from (0,0) to (100,0) with half width 4 gives a
                ' length of 100, decalage_x 0 and decalage_y 100/100*5 = 5, so the line runs at y
                ' = 5 and spans y 1 to 9.
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                ' The same offset is added to both ends, so the shifted line stays parallel to the
                ' original segment.
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y
                ligne_as_string = "<line"
                ' Coordinates are truncated toward zero by Fix before CInt, so the written
                ' attributes are whole numbers.
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                ' Stroke width is twice the half width, truncated. The butt cap stops the stroke
                ' exactly at the end points instead of running past the nodes.
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                flux.WriteLine(ligne_as_string)
            End If
        Next i


        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        pipo_int_1 = 0
        ' Draws twelve horizontal legend bars, each 400 units long, starting at the graph margin.
        ' pipo_int_1 grows by col_arbo on each pass, so bar i carries the value i*col_arbo.
        For i = 1 To 12 'pas de 4 ccm/h
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + col_arbo
            ' The thresholds are tested from highest to lowest, and the first one exceeded picks
            ' the colour. A value of 95 fails the tests at 110 and 100, then passes at 90 and gets
            ' "red". A value not above col_arbo keeps the default "gainsboro".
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
            ElseIf pipo_int_1 > demi_largeur_19 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > demi_largeur_17 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > demi_largeur_trait_legende_40 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > demi_largeur_4 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > col_arbo Then
                couleur_trait = "palegreen"
            End If
            x1 = marge_des_graphes_en_metre
            x2 = marge_des_graphes_en_metre + 400
            ' The vertical position is col_arbo times the running value, so bars are spaced
            ' col_arbo squared apart below the margin.
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            ' A fixed half width of 40 gives every legend bar the same 80px stroke. The width is
            ' written as CStr(80) without truncation, which still yields a whole number here.
            demi_largeur_trait_dbl = 40
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            flux.WriteLine(ligne_as_string)
        Next i
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        For id = 1 To num_id_noeud_max
            ' Each existing node gets a filled square centred on its display point. The type tests
            ' run in sequence, so a later match replaces the size and colour set by an earlier
            ' one.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                ' Signal-controlled intersections ("feux") get the largest square, 20 units wide.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If


                ' The zone test comes last, so a zone node is always drawn fuchsia at size 6,
                ' whatever its intersection type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If
                ' rect x and y are the top-left corner, so the half width is subtracted from the
                ' centre. With half width 6 at (500,300), the square spans 488–512 by 288–312.
                ligne_as_string = "<rect width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                flux.WriteLine(ligne_as_string)
            End If
        Next id
        'voir https://www.w3.org/TR/SVG/shapes.html#CircleElement pour tracer des cercles
        '..............................
        '..............................
        For row_zone_depart = 1 To row_max_zone
            ' Desire lines join the connector nodes of every pair of existing zones whose
            ' scenario-1 demand is above seuil_min_tracage_ligne_desir. They are drawn after the
            ' node squares, so they paint over them.
            If zone_existe_row(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row(row_zone_arrivee) = True Then

                        ' Each ordered pair is tested on its own, so A→B and B→A each produce a
                        ' line when both pass the threshold. The perpendicular shift below puts
                        ' them on opposite sides.
                        If matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) > seuil_min_tracage_ligne_desir Then
                            ' The demand width uses three times the link coefficient. Abs keeps
                            ' the half width positive if the demand or the coefficient is
                            ' negative.
                            demi_largeur_trait_dbl = Abs(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) * coeff_largeur_trait_troncons_dbl * 3) ' c'est a dire x trafic / X_veh_eq_par_trone_eq . equivaut à * coeff_mult_largeur_trait car utilisation du pb_largeur_trait_picb_point
                            If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                            couleur_trait = "orange"


                            ' Zone rows map to their node id through noeud_id_de_la_zone_row_zone,
                            ' and then to display coordinates the same way as link ends.
                            x1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage
                            y1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage
                            x2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).x_pour_affichage
                            y2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).y_pour_affichage
                            '..............................
                            decalage_x = (-y2 + y1) ' /(2 Racine 2) * Racine 2 * demili largeur eme trait = décalage /2 * racine (y2-y1) ^2 + (x2-x1) ^2
                            decalage_y = (-x1 + x2) ' /(2 Racine 2) * Racine 2 * demili largeur eme trait = décalage /2 * racine (y2-y1) ^2 + (x2-x1) ^2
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
                            ligne_as_string = "<line"
                            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                            flux.WriteLine(ligne_as_string)
                        End If
                    End If
                Next row_zone_arrivee
            End If
        Next row_zone_depart
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        taille_texte = demi_largeur_4

        ' Writes each drawn desire line's demand as red text, using a font size set just above.
        ' The loop has the same zone, existence and threshold filters as the line loop, so each
        ' label matches a drawn line.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row(row_zone_arrivee) = True Then

                        If matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) > seuil_min_tracage_ligne_desir Then
                            '.............................
                            demi_largeur_trait_dbl = Abs(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) * coeff_largeur_trait_troncons_dbl * 3) ' c'est a dire x trafic / x_veh_eq_par_trone_eq equivaut à * coeff_mult_largeur_trait car utilisation du pb_largeur_trait_picb_point
                            If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                            x1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage
                            y1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage
                            x2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).x_pour_affichage
                            y2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).y_pour_affichage
                            ' The label anchor starts at the midpoint of the two zone nodes.
                            coord_x = x1 + x2
                            coord_x = coord_x / 2
                            coord_y = y1 + y2
                            coord_y = coord_y / 2
                            '.............................
                            decalage_x = (-y2 + y1) ' /(2 Racine 2) * Racine 2 * demili largeur eme trait = décalage /2 * racine (y2-y1) ^2 + (x2-x1) ^2
                            decalage_y = (-x1 + x2) ' /(2 Racine 2) * Racine 2 * demili largeur eme trait = décalage /2 * racine (y2-y1) ^2 + (x2-x1) ^2
                            longueur_du_troncon_dbl = (decalage_x * decalage_x) + (decalage_y * decalage_y)
                            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                            decalage_x = decalage_x / longueur_du_troncon_dbl
                            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                            decalage_y = decalage_y / longueur_du_troncon_dbl
                            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                            ' Moving the anchor by twice the line's offset places the text beyond
                            ' the line's outer edge. On a horizontal line with an offset of 5, the
                            ' text sits 10 units to the side of the midpoint and 5 beyond the
                            ' line's centre.
                            coord_x = Fix(coord_x + 2 * decalage_x)
                            coord_y = Fix(coord_y + 2 * decalage_y)

                            ligne_as_string = "<text x=" & Chr(34) & CStr(CInt(coord_x)) & Chr(34) & " y=" & Chr(34) & CStr(CInt(coord_y)) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                            ' The label shows the demand truncated to a whole number, so 12.9 is
                            ' written as 12.
                            ligne_as_string = ligne_as_string & CStr(CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee))))
                            ligne_as_string = ligne_as_string & "</text>"
                            flux.WriteLine(ligne_as_string)
                        End If
                    End If
                Next row_zone_arrivee
            End If
        Next row_zone_depart
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        For row_zone_depart = 1 To row_max_zone
            ' Each existing zone gets a circle whose radius grows with the square root of its
            ' total outgoing demand. The circles are written after the desire lines, so they cover
            ' the line ends at the zone.
            If zone_existe_row(row_zone_depart) = True Then


                '.............................

                demi_largeur_du_noeud = 0
                ' The sum runs over every destination row, whether or not that zone exists, and
                ' each cell is truncated before it is added. Cells of 2.7 and 3.9 add up to 5, not
                ' 6.
                For row_zone_arrivee = 1 To row_max_zone
                    demi_largeur_du_noeud = demi_largeur_du_noeud + CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)))
                Next row_zone_arrivee
                ' The radius is 10 times the square root of the total, truncated. A total of 25
                ' gives r = 50, and a total of 5 gives 10*2.236 = 22.36, so 22. A total of 0 gives
                ' a radius of 0.
                demi_largeur_du_noeud = CInt(Fix(10 * Sqrt(demi_largeur_du_noeud)))
                couleur_du_noeud = "fuchsia"
                ' cx and cy are the display coordinates of the zone's node, joined into the string
                ' without truncation. The grey 1px outline separates overlapping circles.
                ligne_as_string = "<circle cx=" & Chr(34) & noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage & Chr(34) & " cy=" & Chr(34) & noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage & Chr(34) & " r=" & Chr(34) & demi_largeur_du_noeud & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " stroke-width=" & Chr(34) & "1" & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                flux.WriteLine(ligne_as_string)
            End If
        Next row_zone_depart
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        taille_texte = 90
        ' Labels each existing zone with "Zone " and its row number, in 90px grey text. The text
        ' is moved right by demi_largeur_17 and down by demi_largeur_4 from the zone's node.
        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then
                ' Zones with no node id (0) are skipped, so no label is written for them.
                If noeud_id_de_la_zone_row_zone(j) > 0 Then

                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "Zone " & CStr(j)
                    ligne_as_string = ligne_as_string & "</text>"
                    flux.WriteLine(ligne_as_string)
                End If
            End If
        Next j
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        '-----------------------------------------------------------------
        ligne_as_string = "</svg>"
        ' Closes the svg root opened by the header. It is written last so that every shape above
        ' sits inside it.
        flux.WriteLine(ligne_as_string)

        ' Close flushes the buffered text to disk and releases the file. Without it, the end of
        ' the drawing could be lost.
        flux.Close()
    End Sub
    ''' <summary>
    ''' Writes the part of the SVG document that comes before any shapes. The caller passes an open
    ''' writer and the file name, which is used as the document name and title. It must be called
    ''' exactly once, before any element is written, and it leaves the svg element open for the
    ''' caller to close.
    ''' </summary>
    Sub En_tete_du_fichier_svg_inkscape(ByVal flux_texte_var_locale As StreamWriter, ByVal mon_fich_var_locale As String)
        ' The XML declaration must be the first line of the file, so this goes out before anything
        ' else.
        ligne_as_string = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & " standalone=" & Chr(34) & "no" & Chr(34) & "?>"

        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' The svg start tag is spread over several lines, one attribute per line. It stays open
        ' until the version attribute line below ends with ">".
        ligne_as_string = "<svg"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' Declares the Dublin Core, Creative Commons and RDF prefixes that the metadata block
        ' below uses.
        ligne_as_string = "xmlns:dc=" & Chr(34) & "http://purl.org/dc/elements/1.1/" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "xmlns:cc=" & Chr(34) & "http://creativecommons.org/ns#" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "xmlns:rdf=" & Chr(34) & "http://www.w3.org/1999/02/22-rdf-syntax-ns#" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' SVG is declared both under the svg prefix and as the default namespace, so the
        ' unprefixed line, rect, circle and text elements written later resolve as SVG.
        ligne_as_string = "xmlns:svg=" & Chr(34) & "http://www.w3.org/2000/svg" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "xmlns=" & Chr(34) & "http://www.w3.org/2000/svg" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' The sodipodi and inkscape prefixes must be declared because the namedview block and the
        ' attributes below use them.
        ligne_as_string = "xmlns:sodipodi=" & Chr(34) & "http://sodipodi.sourceforge.net/DTD/sodipodi-0.dtd" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "xmlns:inkscape=" & Chr(34) & "http://www.inkscape.org/namespaces/inkscape" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "version=" & Chr(34) & "1.1" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        '..................................................
        ligne_as_string = "width=" & Chr(34) & CStr(cadre_reseau_x2_positif - cadre_reseau_x1_egal_0) & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "height=" & Chr(34) & CStr(cadre_reseau_y2_positif - cadre_reseau_y1_egal_0) & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        '..........................................
        ligne_as_string = "id=" & Chr(34) & "svg17360" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The docname attribute and the title both take the file name exactly as passed in.
        ligne_as_string = "sodipodi:docname=" & Chr(34) & mon_fich_var_locale & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The closing ">" at the end of this line finishes the svg start tag, so every later
        ' element is a child of the root.
        ligne_as_string = "inkscape:version=" & Chr(34) & "0.92.4 (5da689c313, 2019-01-14)" & Chr(34) & ">"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        '............................................................
        ligne_as_string = "<metadata"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id = " & Chr(34) & "metadata17366" & Chr(34) & " >"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<rdf:RDF>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<cc:Work"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The rdf:about value is written as two quote characters back to back, which gives an
        ' empty attribute.
        ligne_as_string = "rdf:about=" & Chr(34) & Chr(34) & ">"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " <dc:format>image/svg+xml</dc:format>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<dc:type"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "rdf:resource=" & Chr(34) & "http://purl.org/dc/dcmitype/StillImage" & Chr(34) & "/>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</cc:Work>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</rdf:RDF>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</metadata>"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        '----------------------------------
        ligne_as_string = "<defs"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id = " & Chr(34) & "defs17364" & Chr(34) & " />"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        '----------------------------------
        ligne_as_string = "<sodipodi:namedview"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "pagecolor=" & Chr(34) & "#ffffff" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "bordercolor=" & Chr(34) & "#666666" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "borderopacity=" & Chr(34) & "1" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "objecttolerance=" & Chr(34) & "10" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " gridtolerance=" & Chr(34) & "10" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "guidetolerance=" & Chr(34) & "10" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:pageopacity=" & Chr(34) & "0" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:pageshadow=" & Chr(34) & "2" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-width=" & Chr(34) & "1729" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-height=" & Chr(34) & "1057" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id=" & Chr(34) & "namedview17362" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "showgrid=" & Chr(34) & "false" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:zoom=" & Chr(34) & "0.034823529" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:cx=" & Chr(34) & "14850" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:cy=" & Chr(34) & "12050" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-x=" & Chr(34) & "-8" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " inkscape:window-y=" & Chr(34) & "-8" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-maximized=" & Chr(34) & "1" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' current-layer names the id given to the root svg element above, so the editor treats the
        ' root as the active layer.
        ligne_as_string = "inkscape:current-layer=" & Chr(34) & "svg17360" & Chr(34) & "/>"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' The title wraps the file name in double quotes, with a leading space.
        ligne_as_string = "<title>" & " " & Chr(34) & mon_fich_var_locale & Chr(34) & "</title>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The desc element holds a fixed placeholder word, not generated content.
        ligne_as_string = "<desc>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "Commentaire"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</desc>"
        flux_texte_var_locale.WriteLine(ligne_as_string)

    End Sub
    ''' <summary>
    ''' Terminates every process with the given name that has no main window title, while windowed
    ''' instances stay open.
    ''' </summary>
    Public Sub Kill_kill_excel()
        'ATTENTION: TRES DANGEREUX SI ON A PAS GERE EXCEL CORRECTEMENT ET QU'IL RESTE UNE TACHE DE FOND:
        'CECI CLOTURE TOUTES LES FENETRES EXCEL
        Dim Pipo_Process_array As Process() = Process.GetProcessesByName("Excel")
        ' GetProcessesByName matches the process name without its extension and returns an empty
        ' array when none run, so the loop then does nothing.
        For Each excel_var As Process In Pipo_Process_array
            ' MainWindowTitle is empty for a process with no visible main window. Only those
            ' processes are killed.
            If VB.Len(excel_var.MainWindowTitle) = 0 Then
                excel_var.Kill()
            End If

            'si la fenetre est affectee, elle est ignoree mais les fenetres tournant en tache de fond sont refermees
        Next

    End Sub
    ''' <summary>
    ''' Counts branches per node for each scenario, then the net one-way links leaving and entering
    ''' each ordinary node in scenario 1.
    ''' </summary>
    Sub Identifie_les_noeuds_de_construction()
        For scenario_i = 1 To nbre_de_scenarios
            For row_i_noeud = 1 To row_max_noeud
                nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) = 0
            Next row_i_noeud
        Next scenario_i

        ' For each scenario, each open link adds one to the branch count of its arrival node. The
        ' inner loop over nodes only finds the row equal to that arrival row, so each link adds
        ' exactly 1.
        For scenario_i = 0 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                    For row_i_noeud = 1 To row_max_noeud
                        If row_i_noeud = noeud_row_arrivee_du_row_link(row_link_i) Then nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) = nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) + 1

                    Next
                End If

            Next row_link_i
        Next scenario_i


        ' Only existing nodes that are not zones are processed, and their in and out counters
        ' start from zero.
        For row_i_noeud = 1 To row_max_noeud

            If noeud(row_i_noeud).noeud_existe = True AndAlso noeud(row_i_noeud).est_une_zone = False Then

                noeud(row_i_noeud).Nbre_de_links_partant = 0
                noeud(row_i_noeud).Nbre_de_links_arrivant = 0

                For numero_de_row_ordre_du_link = 1 To row_max_link
                    If link_2_suite(1, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then

                        ' Each open link leaving this node adds 1. An open link in the opposite
                        ' direction then takes 1 away again.
                        If noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) = row_i_noeud Then
                            noeud(row_i_noeud).Nbre_de_links_partant = noeud(row_i_noeud).Nbre_de_links_partant + 1

                            ' This search finds reverse links, those whose end is this link's
                            ' start and whose start is this link's end. With A→B and B→A both
                            ' open, A gets +1 −1 = 0 outgoing, so only one-way links leave a net
                            ' count.
                            For i = 1 To row_max_link
                                If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                                    If noeud_row_arrivee_du_row_link(i) = noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) AndAlso noeud_row_depart_du_row_link(i) = noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) Then noeud(row_i_noeud).Nbre_de_links_partant = noeud(row_i_noeud).Nbre_de_links_partant - 1
                                End If
                            Next i
                        End If
                        ' The same rule applies to arriving links. A one-way link B→A with no A→B
                        ' gives A one incoming. A two-way pair gives zero, because the A→B link
                        ' cancels it.
                        If noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) = row_i_noeud Then
                            noeud(row_i_noeud).Nbre_de_links_arrivant = noeud(row_i_noeud).Nbre_de_links_arrivant + 1
                            For i = 1 To row_max_link
                                If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                                    If noeud_row_depart_du_row_link(i) = noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) AndAlso noeud_row_arrivee_du_row_link(i) = noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) Then noeud(row_i_noeud).Nbre_de_links_arrivant = noeud(row_i_noeud).Nbre_de_links_arrivant - 1
                                End If
                            Next i
                        End If

                    End If
                Next numero_de_row_ordre_du_link
                ' The net incoming and outgoing one-way counts are both added to nbre_de_troncons.
                noeud(row_i_noeud).nbre_de_troncons = noeud(row_i_noeud).nbre_de_troncons + noeud(row_i_noeud).Nbre_de_links_arrivant
                noeud(row_i_noeud).nbre_de_troncons = noeud(row_i_noeud).nbre_de_troncons + noeud(row_i_noeud).Nbre_de_links_partant
            End If

        Next row_i_noeud
    End Sub
End Class
