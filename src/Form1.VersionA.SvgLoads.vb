' Writes two SVG maps of the road network for the current scenario. One sizes and colours each
' open link by its uvp flow; the other uses its tv flow, both read at index 0 of the per-scenario
' flow arrays. Each routine writes the header from En_tete_du_fichier_svg_inkscape, a 12-bar
' colour legend, an offset stroke per open link tagged with a path id, a flow label bound to that
' id through textPath, node circles, node numbers and zone labels, then closes the file. Both
' routines read and overwrite the same class-level scratch fields (coordinates, colour,
' half-width, text size, output line). So scenario_i and coeff_mult_largeur_trait_dbl must be set
' before the call, and afterwards those fields hold the values of the last element drawn.
Option Strict Off
Option Explicit On
Partial Public Class Form1
	Inherits System.Windows.Forms.Form




    ''' <summary>
    ''' Writes an SVG map of the current scenario, scenario_i, using flows in uvp (index 0 of
    ''' debits_uvp_link). Any existing file at the path is replaced. The order is: header, legend,
    ''' link strokes, flow labels, node circles, node numbers, zone labels. The tv routine below has the same layout, so a
    ''' change here must be mirrored there.
    ''' </summary>
    Public Sub Dessin_du_reseau_des_charges_et_cond_circ_uvp(ByVal fichier As String)

        ' Stroke half-width per unit of flow for this scenario; every link stroke, its
        ' perpendicular offset and its label dy scale with this one value.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)


        ' Removes any earlier output so the writer starts from an empty file; a locked or
        ' read-only file makes Delete throw before anything is written.
        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        ' Created outside the Try, so a failing constructor leaves nothing to close; from here on
        ' the Finally block closes the writer even when a loop below throws, leaving a partial
        ' file.
        Dim stream_writer_sortie As New System.IO.StreamWriter(fichier)
        Try

        ' The header goes first and every element is appended after it in painting order, so later
        ' elements are drawn over earlier ones.
        Call En_tete_du_fichier_svg_inkscape(stream_writer_sortie, fichier)

        'lignes horizontales et textes


        pipo_int_1 = 0

        ' Legend: 12 bars. pipo_int_1 grows by col_arbo each pass and goes through the same
        ' threshold chain as link loads, so bar k shows the colour a link whose load value is k ×
        ' col_arbo would get.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + col_arbo
            ' Tests run in order and the first true one wins: 95 fails >110 and >100, then passes
            ' >90, so red; a value that fails every test keeps gainsboro.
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

            ' Each bar spans 400 units from the graph margin; since pipo_int_1 grows by col_arbo
            ' per pass, consecutive bars differ in y by col_arbo × col_arbo.
            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 400

            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1

            ' Legend bars all use the fixed legend half-width, so they do not depend on flows or
            ' the scenario coefficient; their width is written without the CInt(Fix()) rounding
            ' used for link strokes.
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40
            ligne_as_string = "<line"
            ' Fix truncates toward zero before CInt, so 12.9 gives 12 and -12.9 gives -12.
            ligne_as_string = ligne_as_string & " x1=" & ControlChars.Quote & CInt(Fix(x1)) & ControlChars.Quote & " y1=" & ControlChars.Quote & CInt(Fix(y1)) & ControlChars.Quote
            ligne_as_string = ligne_as_string & " x2=" & ControlChars.Quote & CInt(Fix(x2)) & ControlChars.Quote & " y2=" & ControlChars.Quote & CInt(Fix(y2)) & ControlChars.Quote
            ligne_as_string = ligne_as_string & " fill=" & ControlChars.Quote & "none" & ControlChars.Quote
            ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & couleur_trait & ControlChars.Quote
            ligne_as_string = ligne_as_string & " stroke-width=" & ControlChars.Quote & 2 * demi_largeur_trait_dbl & "px" & ControlChars.Quote
            ligne_as_string = ligne_as_string & " stroke-linecap=" & ControlChars.Quote & "butt" & ControlChars.Quote & "/>"
            stream_writer_sortie.WriteLine(ligne_as_string)

        Next


        ' One stroke per link row open to traffic in this scenario; closed links get neither
        ' stroke nor label, and later rows paint over earlier ones where strokes overlap.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Half-width is flow × coefficient, floored at 1 so zero or tiny flows still show
                ' a 2px stroke. Example: coefficient 0.01 and 250 uvp give 2.5, later written as
                ' 5px.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "gainsboro"
                ' Load is percent of capacity, truncated: 900 uvp on capacity 1000 gives 100 × 900
                ' / 1000 = 90, which fails >90 and passes >80, so tomato.
                pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))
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
                ' Virtual connectors are drawn light grey whatever their load, overriding the
                ' colour picked just above.
                If link_1_fixe(i).est_connecteur_virtuel Then
                    couleur_trait = "Gainsboro"
                End If
                ' Endpoints go link row to node id to node row to display coordinates; departure
                ' is (x1, y1), arrival is (x2, y2).
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage


                ' (y1 - y2, x2 - x1) is the link direction turned by a right angle; dividing by
                ' the length makes it unit length, and multiplying by half-width + 1 moves the
                ' whole stroke off the node-to-node line with 1 unit to spare. Example: departure
                ' (0,0), arrival (100,0), half-width 4 give offset (0,5). The reverse link between
                ' the same nodes gets the opposite offset, so two directions draw side by side.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = CDbl(Math.Sqrt(longueur_du_troncon_dbl))
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ' Truncated to whole values so CStr writes them with no decimal part into the path
                ' data.
                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                ' The path runs from arrival to departure and carries the link row as id; the
                ' label loop refers to it as "#" & i, so the two must stay in step.
                ligne_as_string = "<path id=" & ControlChars.Quote & CStr(i) & ControlChars.Quote & " d="
                ligne_as_string = ligne_as_string & ControlChars.Quote & "M " & CStr(x2) & "," & CStr(y2)
                ligne_as_string = ligne_as_string & " L " & CStr(x1) & "," & CStr(y1) & ControlChars.Quote

                ligne_as_string = ligne_as_string & " fill=" & ControlChars.Quote & "none" & ControlChars.Quote
                ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & couleur_trait & ControlChars.Quote
                ' Width is truncated after doubling: half-width 2.5 gives 5px, 2.4 gives 4px, and
                ' the floor of 1 gives at least 2px.
                ligne_as_string = ligne_as_string & " stroke-width=" & ControlChars.Quote & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & ControlChars.Quote
                ligne_as_string = ligne_as_string & " stroke-linecap=" & ControlChars.Quote & "butt" & ControlChars.Quote & "/>"
                stream_writer_sortie.WriteLine(ligne_as_string)

            End If
        Next

        ' Second link pass, run after all strokes, so every label is painted above every stroke.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                'ouvert 03/01/2013
                If debits_uvp_link(scenario_i, 0, i) > 0 Then 'ne pas ecrire 0 sur les links exclusivement pl sans tv
                    ' Half-width is recomputed the same way as in the stroke loop, so the label's
                    ' dy below matches the stroke it sits beside.
                    demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                    coord_x = x1 + x2
                    coord_x /= 2
                    coord_y = y1 + y2
                    coord_y /= 2

                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2
                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = CDbl(Math.Sqrt(longueur_du_troncon_dbl))
                    decalage_x /= longueur_du_troncon_dbl
                    decalage_x *= demi_largeur_trait_dbl + 1
                    decalage_y /= longueur_du_troncon_dbl
                    decalage_y *= demi_largeur_trait_dbl + 1

                    coord_x = Math.Truncate(coord_x + 2 * decalage_x)
                    coord_y = Math.Truncate(coord_y + 2 * decalage_y)

                    'déplacer solon la perpendiculaire en bas à gauche
                    'depuis le milieu de la ligne du troncon

                    pippox_double = debits_uvp_link(scenario_i, 0, i)

                    ' Size = 40 × (min(flow, 500) + min(length in m, 500)) / 1000, so at most 40.
                    ' Example: 300 uvp on a 400 m link gives 40 × 700 / 1000 = 28; 800 uvp on 900
                    ' m reaches the cap of 40.
                    If pippox_double > 500 Then
                        pippox_double = 500
                    End If

                    If link_1_fixe(i).longueur_reelle_en_m > 500 Then
                        pippox_double += 500
                    Else
                        pippox_double += link_1_fixe(i).longueur_reelle_en_m
                    End If
                    pippox_double /= 1000
                    pippox_double = 40 * pippox_double

                    ' Truncated, so 28.8 becomes 28.
                    taille_texte = CInt(Fix(pippox_double))

                    ' Links longer than 200 m are raised to at least col_arbo.
                    If taille_texte < col_arbo AndAlso link_1_fixe(i).longueur_reelle_en_m > 200 Then
                        taille_texte = col_arbo
                    End If


                    ' A label is written only when the size is strictly above col_arbo; font-size
                    ' is three times the size, so 28 gives 84px.
                    If taille_texte > col_arbo Then
                        ligne_as_string = "<text"
                        ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & "red" & ControlChars.Quote
                        ligne_as_string = ligne_as_string & " font-size=" & ControlChars.Quote & CStr(3 * taille_texte) & "px" & ControlChars.Quote
                        ligne_as_string = ligne_as_string & " style=" & ControlChars.Quote & "text-anchor: middle" & ControlChars.Quote
                        ' dy moves the glyphs off the path line by the truncated half-width, so
                        ' the number sits beside the stroke rather than on it.
                        ligne_as_string = ligne_as_string & " dy=" & ControlChars.Quote & "-" & CInt(Fix(demi_largeur_trait_dbl)) & ControlChars.Quote
                        ' textPath binds the text to the stroke with id i; startOffset 50% with
                        ' text-anchor middle centres the number along it, and the text reads in
                        ' the path's direction, arrival to departure.
                        ligne_as_string = ligne_as_string & "><textPath xlink:href=" & ControlChars.Quote & "#" & CStr(i) & ControlChars.Quote & " startOffset=" & ControlChars.Quote & "50%" & ControlChars.Quote & ">"
                        ' The shown flow is truncated toward zero, so 249.7 shows as 249.
                        ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, 0, i))) & "</textPath></text>"
                        stream_writer_sortie.WriteLine(ligne_as_string)
                    End If

                End If
            End If
        Next

        ' Circles come after all links so they cover stroke ends; ids 1 to num_id_noeud_max are
        ' mapped to rows, skipping nodes whose noeud_existe is false or de_construction is true.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
                    ' Style tests run in sequence, each overwriting the last: grey radius 6 by
                    ' default, "feux" red with radius col_arbo, "gira" black radius 6, and
                    ' est_une_zone last, so a zone node is fuchsia with radius col_arbo whatever
                    ' its type_intersection.
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "grey"
                    If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                        demi_largeur_du_noeud = col_arbo
                        couleur_du_noeud = "red"
                    End If
                    If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                        demi_largeur_du_noeud = 6
                        couleur_du_noeud = "black"
                    End If 'zone
                    If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                        demi_largeur_du_noeud = col_arbo
                        couleur_du_noeud = "fuchsia"
                    End If
                    ' Centre coordinates are concatenated as stored, unlike the link paths, which
                    ' are truncated first.
                    ligne_as_string = "<circle r=" & ControlChars.Quote & demi_largeur_du_noeud & ControlChars.Quote & " cx=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " cy=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " fill=" & ControlChars.Quote & couleur_du_noeud & ControlChars.Quote & "/>"
                    stream_writer_sortie.WriteLine(ligne_as_string)
                End If
            End If
        Next id
        ' Numbers get their own pass so each is painted above every circle; the filters match the
        ' circle loop, so each drawn circle gets its id.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then ' le 19/10/ 2020
                    ' Text starts col_arbo to the right and demi_largeur_4 lower in y than the
                    ' node centre; its size is the class field taille_texte_numero_noeud, which
                    ' this routine does not change.
                    ligne_as_string = "<text x=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + col_arbo & ControlChars.Quote & " y=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4 & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & "grey" & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " font-size=" & ControlChars.Quote & taille_texte_numero_noeud & "px"
                    ligne_as_string = ligne_as_string & ControlChars.Quote & ">"
                    ligne_as_string = ligne_as_string & CInt(id) & "</text>"
                    stream_writer_sortie.WriteLine(ligne_as_string)
                End If
            End If
        Next id
        ' taille_texte still holds the last link label size, so it is reset before the zone
        ' labels.
        taille_texte = demi_largeur_17
        ' Zone labels only for existing zone rows that point to a node id above 0; the text reads
        ' "Zone " plus the zone row number, not the node id.
        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17 & ControlChars.Quote & " y=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4 & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & "grey" & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " font-size=" & ControlChars.Quote & taille_texte & "px" & ControlChars.Quote & ">"
                    ligne_as_string = ligne_as_string & "Zone " & CStr(j) & "</text>"
                    stream_writer_sortie.WriteLine(ligne_as_string)

                End If
            End If
        Next j

        ' Closes the document inside Try; if a loop throws, Finally still closes the file but this
        ' tag is never written.
        ligne_as_string = "</svg>"
        stream_writer_sortie.WriteLine(ligne_as_string)
        Finally
            ' Close flushes the buffered lines to disk; without it the end of the file could be
            ' lost.
            stream_writer_sortie.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Uses debits_tv_link where the routine above uses debits_uvp_link; every threshold, offset,
    ''' size rule and element order is otherwise the same.
    ''' </summary>
    Public Sub Dessin_du_reseau_des_charges_et_cond_circ_tv(ByVal fichier As String)


        ' Same scenario coefficient as the uvp map, so at equal flows a link gets the same stroke
        ' width in both maps.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)


        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        ' Built before the Try, so a failing constructor needs no Close; after it, the Finally
        ' block releases the file on every exit.
        Dim stream_writer_sortie As New System.IO.StreamWriter(fichier)
        Try

        ' Header first; all later elements paint over earlier ones in the order written.
        Call En_tete_du_fichier_svg_inkscape(stream_writer_sortie, fichier)

        'lignes horizontales et textes


        pipo_int_1 = 0

        ' Legend bars are independent of the tv flows: pipo_int_1 rises by col_arbo per pass and
        ' picks each bar's colour through the link threshold chain.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + col_arbo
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

            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 400

            ' Same y rule as the other map, margin plus col_arbo × pipo_int_1, so both legends
            ' line up.
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1

            demi_largeur_trait_dbl = demi_largeur_trait_legende_40
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & ControlChars.Quote & CInt(Fix(x1)) & ControlChars.Quote & " y1=" & ControlChars.Quote & CInt(Fix(y1)) & ControlChars.Quote
            ligne_as_string = ligne_as_string & " x2=" & ControlChars.Quote & CInt(Fix(x2)) & ControlChars.Quote & " y2=" & ControlChars.Quote & CInt(Fix(y2)) & ControlChars.Quote
            ligne_as_string = ligne_as_string & " fill=" & ControlChars.Quote & "none" & ControlChars.Quote
            ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & couleur_trait & ControlChars.Quote
            ligne_as_string = ligne_as_string & " stroke-width=" & ControlChars.Quote & 2 * demi_largeur_trait_dbl & "px" & ControlChars.Quote
            ligne_as_string = ligne_as_string & " stroke-linecap=" & ControlChars.Quote & "butt" & ControlChars.Quote & "/>"
            stream_writer_sortie.WriteLine(ligne_as_string)

        Next


        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' tv flow × coefficient, floored at 1; 0 tv still yields a 2px stroke for any open
                ' link.
                demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "gainsboro"
                ' Percent of capacity from tv flow: 1150 on capacity 1000 gives 115, above 110, so
                ' black.
                pipo_double_0 = 100 * debits_tv_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))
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
                ' Virtual connectors override the load colour with light grey.
                If link_1_fixe(i).est_connecteur_virtuel Then
                    couleur_trait = "Gainsboro"
                End If
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage


                ' Unit normal to the link scaled by half-width + 1; departure (0,0) to arrival
                ' (0,100) with half-width 4 gives offset (-5,0).
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = CDbl(Math.Sqrt(longueur_du_troncon_dbl))
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ' Whole values keep the path data free of decimal parts.
                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                ' Path id is the link row number; the label loop's "#" & i reference depends on
                ' it.
                ligne_as_string = "<path id=" & ControlChars.Quote & CStr(i) & ControlChars.Quote & " d="
                ligne_as_string = ligne_as_string & ControlChars.Quote & "M " & CStr(x2) & "," & CStr(y2)
                ligne_as_string = ligne_as_string & " L " & CStr(x1) & "," & CStr(y1) & ControlChars.Quote

                ligne_as_string = ligne_as_string & " fill=" & ControlChars.Quote & "none" & ControlChars.Quote
                ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & couleur_trait & ControlChars.Quote
                ligne_as_string = ligne_as_string & " stroke-width=" & ControlChars.Quote & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & ControlChars.Quote
                ligne_as_string = ligne_as_string & " stroke-linecap=" & ControlChars.Quote & "butt" & ControlChars.Quote & "/>"
                stream_writer_sortie.WriteLine(ligne_as_string)

            End If
        Next

        ' Label pass after all strokes, limited to open links with tv flow above 0.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                'ouvert 03/01/2013
                If debits_tv_link(scenario_i, 0, i) > 0 Then 'ne pas ecrire 0 sur les links exclusivement pl sans tv
                    demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                    coord_x = x1 + x2
                    coord_x /= 2
                    coord_y = y1 + y2
                    coord_y /= 2

                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2
                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = CDbl(Math.Sqrt(longueur_du_troncon_dbl))
                    decalage_x /= longueur_du_troncon_dbl
                    decalage_x *= demi_largeur_trait_dbl + 1
                    decalage_y /= longueur_du_troncon_dbl
                    decalage_y *= demi_largeur_trait_dbl + 1

                    coord_x = Math.Truncate(coord_x + 2 * decalage_x)
                    coord_y = Math.Truncate(coord_y + 2 * decalage_y)

                    'déplacer solon la perpendiculaire en bas à gauche
                    'depuis le milieu de la ligne du troncon

                    pippox_double = debits_tv_link(scenario_i, 0, i)

                    ' tv flow and length are each capped at 500 before the size 40 × sum / 1000 is
                    ' taken, so the size never exceeds 40.
                    If pippox_double > 500 Then
                        pippox_double = 500
                    End If

                    If link_1_fixe(i).longueur_reelle_en_m > 500 Then
                        pippox_double += 500
                    Else
                        pippox_double += link_1_fixe(i).longueur_reelle_en_m
                    End If
                    pippox_double /= 1000
                    pippox_double = 40 * pippox_double

                    ' Truncation can drop a value just above col_arbo to col_arbo itself, which
                    ' then fails the strict test below.
                    taille_texte = CInt(Fix(pippox_double))

                    If taille_texte < col_arbo AndAlso link_1_fixe(i).longueur_reelle_en_m > 200 Then
                        taille_texte = col_arbo
                    End If


                    ' Labels need a size strictly above col_arbo; font-size is 3 × size, at most
                    ' 120px.
                    If taille_texte > col_arbo Then
                        ligne_as_string = "<text"
                        ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & "red" & ControlChars.Quote
                        ligne_as_string = ligne_as_string & " font-size=" & ControlChars.Quote & CStr(3 * taille_texte) & "px" & ControlChars.Quote
                        ligne_as_string = ligne_as_string & " style=" & ControlChars.Quote & "text-anchor: middle" & ControlChars.Quote
                        ' Shift off the path line equals the truncated half-width of this link's
                        ' stroke.
                        ligne_as_string = ligne_as_string & " dy=" & ControlChars.Quote & "-" & CInt(Fix(demi_largeur_trait_dbl)) & ControlChars.Quote
                        ligne_as_string = ligne_as_string & "><textPath xlink:href=" & ControlChars.Quote & "#" & CStr(i) & ControlChars.Quote & " startOffset=" & ControlChars.Quote & "50%" & ControlChars.Quote & ">"
                        ' Shows tv flow truncated toward zero.
                        ligne_as_string = ligne_as_string & CInt(Fix(debits_tv_link(scenario_i, 0, i))) & "</textPath></text>"
                        stream_writer_sortie.WriteLine(ligne_as_string)
                    End If

                End If
            End If
        Next

        ' Circles after links; nodes whose noeud_existe is false or de_construction is true are
        ' skipped.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "grey"
                    If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                        demi_largeur_du_noeud = col_arbo
                        couleur_du_noeud = "red"
                    End If
                    If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                        demi_largeur_du_noeud = 6
                        couleur_du_noeud = "black"
                    End If 'zone
                    ' Checked last, so a zone node is fuchsia even if its type_intersection is
                    ' "feux" or "gira".
                    If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                        demi_largeur_du_noeud = col_arbo
                        couleur_du_noeud = "fuchsia"
                    End If
                    ligne_as_string = "<circle r=" & ControlChars.Quote & demi_largeur_du_noeud & ControlChars.Quote & " cx=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " cy=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " fill=" & ControlChars.Quote & couleur_du_noeud & ControlChars.Quote & "/>"
                    stream_writer_sortie.WriteLine(ligne_as_string)
                End If
            End If
        Next id
        ' Separate pass so node numbers sit above all circles.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then ' le 19/10/ 2020
                    ligne_as_string = "<text x=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + col_arbo & ControlChars.Quote & " y=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4 & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & "grey" & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " font-size=" & ControlChars.Quote & taille_texte_numero_noeud & "px"
                    ligne_as_string = ligne_as_string & ControlChars.Quote & ">"
                    ligne_as_string = ligne_as_string & CInt(id) & "</text>"
                    stream_writer_sortie.WriteLine(ligne_as_string)
                End If
            End If
        Next id
        ' Resets the size left over from the tv label loop before writing zone labels.
        taille_texte = demi_largeur_17
        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17 & ControlChars.Quote & " y=" & ControlChars.Quote & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4 & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " stroke=" & ControlChars.Quote & "grey" & ControlChars.Quote
                    ligne_as_string = ligne_as_string & " font-size=" & ControlChars.Quote & taille_texte & "px" & ControlChars.Quote & ">"
                    ligne_as_string = ligne_as_string & "Zone " & CStr(j) & "</text>"
                    stream_writer_sortie.WriteLine(ligne_as_string)

                End If
            End If
        Next j

        ' Written inside Try; an exception in any loop leaves the file without this closing tag.
        ligne_as_string = "</svg>"
        stream_writer_sortie.WriteLine(ligne_as_string)
        Finally
            ' Releases the file handle and flushes output on every exit from the Try.
            stream_writer_sortie.Close()
        End Try

    End Sub


End Class
