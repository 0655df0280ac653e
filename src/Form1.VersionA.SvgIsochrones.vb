Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub Dessin_du_reseau_en_charge_isochrones_sens_depart(ByVal fichier As String)
        '-------------------------------
        If IO.File.Exists(fichier) Then
            IO.File.Delete(fichier)
        End If
        Dim objWriter As New System.IO.StreamWriter(fichier)
        ' The Finally block closes the writer even if building a line throws. The partly written
        ' file is then left without its closing svg tag.
        Try

        ' The header opens the svg element that the final WriteLine closes. Every element below
        ' must be written between these two calls.
        En_tete_du_fichier_svg_inkscape(objWriter, fichier)

        '-------------------------------
        '-------------------------------
        pipo_int_1 = 0
        ' The legend is a Do…Loop While, so its body runs before the test. It draws exactly twelve
        ' bars, for i = 1 through 12.
        i = 1
        Do
            couleur_trait = "gainsboro"
            ' pipo_int_1 grows by col_arbo on each pass, so bar k tests the value k*col_arbo
            ' against the same colour ladder used for link saturation. Each bar therefore previews
            ' the colour that saturation value would get.
            pipo_int_1 += col_arbo
            ' The ladder is tested from the highest threshold down, and the first match wins. For
            ' example, 95 fails the tests for 110 and 100, passes the test for 90, and becomes
            ' red. A value that passes no test keeps gainsboro.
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
            ' The y position is col_arbo times the accumulated value. Bar k therefore sits at the
            ' margin plus k times col_arbo squared, so the bars are evenly spaced and stacked
            ' downward.
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1

            ' A fixed half width of 40 gives each legend bar an 80px stroke that is 400 units
            ' long.
            demi_largeur_trait_dbl = 40
            ligne_as_string = "<line"
            ' Fix truncates toward zero before CInt, so the coordinates are written as whole
            ' numbers rather than rounded.
            ligne_as_string += " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
            ligne_as_string += " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
            ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
            ligne_as_string += " stroke-width=" & Chr(34) & CStr(2.0 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)

            i += 1
        Loop While i <= 12
        '-------------------------------
        '-------------------------------

        '-------------------------------
        '-------------------------------
        For i = 1 To row_max_link
            ' First pass: every link open to traffic gets a gainsboro band whose width comes from
            ' its capacity. The load pass that follows paints over these bands, because later SVG
            ' elements cover earlier ones.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' Capacity and load use the same per-scenario multiplier. When load is below
                ' capacity, the coloured stroke is narrower than this grey band, and the uncovered
                ' grey shows spare capacity.
                demi_largeur_trait_dbl = link_1_fixe(i).capacity * coeff_mult_largeur_trait_dbl(scenario_i)

                ' A floor of 1 keeps links with zero or tiny capacity visible as at least a 2px
                ' line.
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                couleur_trait = "Gainsboro"

                ' Node ids are mapped to row indices before indexing noeud, because the link
                ' tables store ids and not rows.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                ' (y1−y2, x2−x1) is the link direction turned by a quarter turn. Reversing a
                ' link's direction flips its sign, so the two directions of a two-way road are
                ' drawn on opposite sides of the centreline.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                ' The normalisation divides by this length, so it requires the two end nodes to
                ' have different display coordinates.
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x /= longueur_du_troncon_dbl
                ' The line is shifted by half width + 1, so the stroke covers 1 to 2*halfwidth+1
                ' units from the centreline. For example, a link from (0,0) to (100,0) with half
                ' width 4 is shifted by (0,5) and so spans y = 1 to 9. Capacity and load strokes
                ' therefore both start one unit out from the centreline.
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1
                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ligne_as_string = "<line"
                ligne_as_string += " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string += " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)

            End If
        Next i
        '-------------------------------
        '-------------------------------
        '-------------------------------
        '-------------------------------
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' Second pass: the stroke width follows the load from debits_uvp_link, taken at
                ' index 0 of its second dimension. The offset uses this load-based half width, so
                ' the coloured stroke lines up with the inner edge of the grey capacity band.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                ' Saturation is in whole percent, truncated: load 850 on capacity 1000 gives 85,
                ' coloured tomato. A zero capacity counts as fully saturated when loaded.
                pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
                If link_1_fixe(i).capacity <> 0 Then
                    pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))
                Else
                    pipo_int_1 = If(pipo_double_0 > 0, Integer.MaxValue, 0)
                End If

                ' This is the same colour ladder as the legend. Black therefore means more than
                ' 110 percent of capacity, and the Integer.MaxValue assigned to a loaded
                ' zero-capacity link always lands there.
                couleur_trait = "gainsboro"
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
                ' This scans every node id to find the two endpoints of link i. It gives the same
                ' coordinates as the direct id-to-row lookup used in the other passes.
                For noeud_i = 1 To num_id_noeud_max
                    If noeud_i = noeud_id_depart_du_row_link(i) Then
                        x1 = noeud(row_noeud_du_id_noeud(noeud_i)).x_pour_affichage
                        y1 = noeud(row_noeud_du_id_noeud(noeud_i)).y_pour_affichage
                    End If
                    If noeud_i = noeud_id_arrivee_du_row_link(i) Then
                        x2 = noeud(row_noeud_du_id_noeud(noeud_i)).x_pour_affichage
                        y2 = noeud(row_noeud_du_id_noeud(noeud_i)).y_pour_affichage
                    End If
                Next noeud_i

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1
                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y
                ' These coordinates are written with CStr straight into the path data, so they are
                ' truncated here rather than through Fix at output time.
                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                ' The path id is the link row i. The label pass points textPath at "#i" to place
                ' the travel time along this stroke.
                ligne_as_string = "<path id=" & Chr(34) & i & Chr(34) & " d="
                ' The path runs from the arrival node to the departure node, and text placed on it
                ' follows that direction.
                ligne_as_string += Chr(34) & "M " & CStr(x2) & "," & CStr(y2)
                ligne_as_string += " L " & CStr(x1) & "," & CStr(y1) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string += " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)

            End If
        Next i
        '-------------------------------
        '-------------------------------
        '-------------------------------
        '-------------------------------
        For i = 1 To row_max_link
            ' Third pass: only open links that carry some load get a travel-time label.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True _
               AndAlso debits_uvp_link(scenario_i, 0, i) > 0 Then

                ' This half width, load divided by 60, is used only to place the label. It does
                ' not come from the drawn stroke width.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 60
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
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1
                coord_x += 2 * decalage_x
                coord_y += 2 * decalage_y
                coord_x = Math.Truncate(coord_x)
                coord_y = Math.Truncate(coord_y)

                pippox_double = 0.0#

                ' The label size adds the load and the real length, each capped at 500, then
                ' scales the sum into the range 0 to 40. For example, load 300 and length 800 give
                ' (300+500)/1000*40 = 32. Loads and lengths of 500 or more reach the maximum of
                ' 40.
                If debits_uvp_link(scenario_i, 0, i) > 500 Then
                    pippox_double = 500.0#
                Else
                    pippox_double = debits_uvp_link(scenario_i, 0, i)
                End If

                If link_1_fixe(i).longueur_reelle_en_m > 500 Then
                    pippox_double += 500.0#
                Else
                    pippox_double += link_1_fixe(i).longueur_reelle_en_m
                End If

                pippox_double /= 1000.0#

                pippox_double *= 40

                taille_texte = CInt(Fix(pippox_double))

                ' Labels are written only when the computed size exceeds col_arbo, which hides
                ' labels on short or lightly loaded links. The font is three times the computed
                ' size.
                If taille_texte > col_arbo Then
                    ' The loaded travel time in seconds is split into whole minutes and truncated
                    ' leftover seconds, and seconds below 10 are zero-padded. For example, 125.7 s
                    ' becomes " 2m05", with the leading space that Str adds to non-negative
                    ' numbers.
                    pipo_double_1 = Math.Truncate(link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s / 60)
                    pipo_double_2 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - 60 * pipo_double_1
                    pipo_double_2 = Math.Truncate(pipo_double_2)
                    If pipo_double_2 < 10 Then
                        pipo_str_1 = Str(pipo_double_1) & "m0" & pipo_double_2
                    Else
                        pipo_str_1 = Str(pipo_double_1) & "m" & pipo_double_2
                    End If
                    ' The negative dy lifts the text off the path by the label half width.
                    ' startOffset 50% with text-anchor middle centres the text on the link.
                    ligne_as_string = "<text stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(3 * taille_texte) & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CStr(CInt(Fix(demi_largeur_trait_dbl))) & Chr(34)
                    ligne_as_string += "><textPath xlink:href=" & Chr(34) & "#" & i & Chr(34) & " startOffset=" & Chr(34) & "50%" & Chr(34) & ">"
                    ligne_as_string += pipo_str_1
                    ligne_as_string += "</textPath></text>"
                    objWriter.WriteLine(ligne_as_string)
                End If
            End If
        Next i
        '-------------------------------
        '-------------------------------

        '-------------------------------
        '-------------------------------
        For id = 1 To num_id_noeud_max
            ' Node squares are centred on the node by subtracting the half size from x and y.
            ' Plain nodes use half size 6 and grey. Signal nodes ("feux") use col_arbo and red.
            ' Roundabouts ("gira") use 6 and black.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = col_arbo
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                ' The zone test comes last, so a zone is drawn in fuchsia with half size col_arbo
                ' even when it also has an intersection type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = col_arbo
                    couleur_du_noeud = "fuchsia"
                End If
                ligne_as_string = "<rect width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next id
        '-------------------------------
        '-------------------------------

        '-------------------------------
        '-------------------------------
        For row_i_noeud = 1 To row_max_noeud
            ' This loop walks node rows, not ids, because the isochrone cost array is indexed by
            ' row. Each existing node gets its time to be reached, in the same
            ' minutes-and-padded-seconds format as the link labels.
            If noeud(row_i_noeud).noeud_existe = True Then

                pipo_double_1 = Math.Truncate(cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) / 60)
                pipo_double_2 = cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) - 60 * pipo_double_1
                pipo_double_2 = Math.Truncate(pipo_double_2)
                If pipo_double_2 < 10 Then
                    pipo_str_1 = Str(pipo_double_1) & "m0" & pipo_double_2
                Else
                    pipo_str_1 = Str(pipo_double_1) & "m" & pipo_double_2
                End If

                ' The time label is shifted right by col_arbo and down by demi_largeur_4 from the
                ' node centre, so it sits beside the node square.
                ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage + col_arbo) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud + 15) & "px" & Chr(34) & ">"
                ligne_as_string += pipo_str_1
                ligne_as_string += "</text>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next row_i_noeud
        '-------------------------------
        '-------------------------------

        '-------------------------------
        '-------------------------------
        taille_texte = demi_largeur_17
        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then
                ' A row of 0 means the zone has no node, and such zones get no label. The label
                ' text uses the zone row j, not a separate zone id.
                If noeud_row_de_la_zone_row_zone(j) > 0 Then
                    row_i_noeud = noeud_row_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage + demi_largeur_17) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                    ligne_as_string += "Zone " & CStr(j)
                    ligne_as_string += "</text>"
                    objWriter.WriteLine(ligne_as_string)
                End If
            End If
        Next j
        '-------------------------------
        '-------------------------------


        ligne_as_string = "</svg>"
        objWriter.WriteLine(ligne_as_string)

        '-------------------------------
        Finally
            ' Close flushes buffered lines to the file. Without it the end of the SVG, including
            ' this closing tag, could be lost.
            objWriter.Close()
        End Try
        '-------------------------------

    End Sub

End Class
