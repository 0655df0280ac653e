' Writes an SVG map of the network for the current scenario_i, built from the form's shared
' fields: node display positions, link capacities and flows, loaded travel times, and node arrival
' times. En_tete_du_fichier_svg_inkscape writes the header first, and the closing tag is written
' last. Between them, each layer is one pass over links, nodes or zones. Every link band is pushed
' to one side of its centreline, so the two directions of a road are drawn apart. The travel-time
' labels point at the path ids written by the flow layer, so that layer must come before them.
Imports System.IO
Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Writes the whole map to fichier, replacing any earlier file. The layers are written in this
    ''' order: legend, capacity bands, flow bands, travel-time labels, node markers, arrival times,
    ''' zone labels. Later layers paint over earlier ones. Shared fields serve as loop variables, so
    ''' i, id, the pipo_ fields and taille_texte hold leftover values after the call.
    ''' </summary>
    Public Sub Dessin_du_reseau_en_charge_isochrones_sens_depart(ByVal fichier As String)

        Dim myWriter As StreamWriter

        If File.Exists(fichier) = True Then
            File.Delete(fichier)
        End If

        myWriter = New StreamWriter(fichier)
        ' The header is written before anything else, and the closing "</svg>" written at the end
        ' is its counterpart, so both calls must stay around every element written here.
        En_tete_du_fichier_svg_inkscape(myWriter, (fichier))

        ' The legend uses the same thresholds as the flow layer. pipo_int_1 goes 10, 20, …, 120,
        ' so row k shows the colour for k×10 percent. For example, 10 stays gainsboro, 50 falls
        ' under ">40" and gives yellow, and 120 gives black.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + 10
            ' The tests are strict and run from the top down, so a value on a threshold takes the
            ' lower colour. For example, exactly 100 gives red, not darkred.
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
            ' Rows sit 100 units apart: the margin plus 100, 200, … 1200. Each row is a horizontal
            ' strip 400 units long.
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = marge_des_graphes_en_metre + 10 * pipo_int_1

            ' A half width of 40 gives an 80px stroke. Rows are 100 apart, so each legend strip is
            ' separated from the next by a 20-unit gap.
            demi_largeur_trait_dbl = 40
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & 2 * demi_largeur_trait_dbl & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            myWriter.WriteLine(ligne_as_string)

        Next i

        ' Capacity layer: one gainsboro band per link open to traffic. Its half width is capacity
        ' times the scenario's width coefficient, raised to at least 1 so small links still show.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                demi_largeur_trait_dbl = link_1_fixe(i).capacity * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "Gainsboro"

                ' Each end is found through its id and then back to a row. This gives the display
                ' position of the node stored for that id.
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                ' (StartY−EndY, EndX−StartX) is the link direction turned a quarter turn. For
                ' example, a link from (0,0) to (100,0) gives (0,100), and the reverse link gives
                ' (0,−100), so opposite directions land on opposite sides.
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y

                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                ' The normal is made unit length and then scaled by half width + 1. The band is
                ' centred that far from the centreline, so it covers the strip from 1 to 2×half+1
                ' units off it. For example, a half width of 5 shifts the link (0,0)→(100,0) to
                ' y=6, giving a 10px band from y=1 to y=11.
                decalage_x = decalage_x / (longueur_du_troncon_dbl)
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / (longueur_du_troncon_dbl)
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                StartX = StartX + decalage_x
                EndX = EndX + decalage_x
                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ' Fix truncates toward zero, so coordinates and widths are written as whole
                ' numbers.
                ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                myWriter.WriteLine(ligne_as_string)
            End If

        Next i


        ' Flow layer, drawn over the capacity bands. The half width uses flow instead of capacity
        ' but the same offset rule, so both bands start 1 unit from the centreline. The flow band
        ' covers as much of the capacity band as flow covers of capacity.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                ' The colour comes from the load as a whole percent of capacity. For example, a
                ' flow of 450 on a capacity of 500 gives 45000/500 = 90. That is not above 90 but
                ' is above 80, so the band is tomato.
                pipo_double_0 = 100.0 * debits_uvp_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))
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

                ' Endpoints are found by scanning every id instead of by direct lookup. If an
                ' endpoint id is not in 1..num_id_noeud_max, no match occurs, and StartX/StartY or
                ' EndX/EndY keep the values left from the previous link.
                For noeud_i = 1 To num_id_noeud_max
                    If noeud_i = Nodes(noeud_row_depart_du_row_link(i)).id_noeud Then
                        StartX = Nodes(row_noeud_du_id_noeud(noeud_i)).x_pour_affichage
                        StartY = Nodes(row_noeud_du_id_noeud(noeud_i)).y_pour_affichage
                    End If
                    If noeud_i = Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud Then
                        EndX = Nodes(row_noeud_du_id_noeud(noeud_i)).x_pour_affichage
                        EndY = Nodes(row_noeud_du_id_noeud(noeud_i)).y_pour_affichage
                    End If
                Next noeud_i

                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y

                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / (longueur_du_troncon_dbl)
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / (longueur_du_troncon_dbl)
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                StartX = StartX + decalage_x
                EndX = EndX + decalage_x
                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                ' Coordinates are truncated here because the path string writes the Double values
                ' directly.
                StartX = Math.Truncate(StartX)
                EndX = Math.Truncate(EndX)
                StartY = Math.Truncate(StartY)
                EndY = Math.Truncate(EndY)

                ' The path id is the link row i, which the label layer references as "#i". The
                ' path runs from the end node to the start node, so text placed along it reads in
                ' that direction.
                ligne_as_string = "<path id=" & Chr(34) & i & Chr(34) & " d="
                ligne_as_string = ligne_as_string & Chr(34) & "M " & EndX & "," & EndY
                ligne_as_string = ligne_as_string & " L " & StartX & "," & StartY & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                myWriter.WriteLine(ligne_as_string)
            End If

        Next i


        ' Label layer: only open links with positive flow get one. The half width here is flow/60,
        ' at least 1, independent of the flow layer's coefficient. It sets only how far the text
        ' is lifted.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso debits_uvp_link(scenario_i, 0, i) > 0.0 Then
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 60.0
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                coord_x = StartX + EndX
                coord_x = coord_x / 2.0
                coord_y = StartY + EndY
                coord_y = coord_y / 2.0
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y

                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / (longueur_du_troncon_dbl)
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / (longueur_du_troncon_dbl)
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                coord_x = coord_x + 2.0 * decalage_x
                coord_y = coord_y + 2.0 * decalage_y

                coord_x = Math.Truncate(coord_x)
                coord_y = Math.Truncate(coord_y)

                ' Font size grows with flow and link length, each capped at 500: (min(flow,500) +
                ' min(length,500)) / 1000 × 40, giving 0 to 40. For example, a flow of 300 on an
                ' 800 m link gives (300+500)/1000×40 = 32.
                pippox_double = 0
                If debits_uvp_link(scenario_i, 0, i) > 500 Then
                    pippox_double = 500
                Else
                    pippox_double = debits_uvp_link(scenario_i, 0, i)
                End If
                If link_1_fixe(i).longueur_en_m > 500 Then
                    pippox_double = pippox_double + 500
                Else
                    pippox_double = pippox_double + link_1_fixe(i).longueur_en_m
                End If
                pippox_double = pippox_double / 1000.0
                pippox_double = 40.0 * pippox_double

                taille_texte = CInt(Fix(pippox_double))

                ' Labels are written only when the size is above 10, that is, when the capped sum
                ' exceeds 250. For example, a flow of 100 on a 100 m link gives 8 and gets no
                ' label. The written font size is three times taille_texte, so 32 becomes 96px.
                If taille_texte > 10 Then
                    ' The time is split into whole minutes and whole leftover seconds, with
                    ' seconds padded to two digits. Str puts a leading space before a non-negative
                    ' number. For example, 125.7 s gives 2 and 5, written " 2m05".
                    pipo_double_1 = Math.Truncate(link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s / 60.0)
                    pipo_double_2 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - 60.0 * pipo_double_1

                    pipo_double_2 = Math.Truncate(pipo_double_2)

                    If pipo_double_2 < 10.0 Then
                        pipo_str_1 = Str(pipo_double_1) & "m0" & pipo_double_2
                    Else
                        pipo_str_1 = Str(pipo_double_1) & "m" & pipo_double_2
                    End If

                    ' A negative dy lifts the text off its path by the half width. The 50% start
                    ' offset combined with a middle anchor centres the label on the link.
                    ligne_as_string = "<text stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & 3 * taille_texte & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CInt(Fix(demi_largeur_trait_dbl)) & Chr(34)

                    ligne_as_string = ligne_as_string & "><textPath xlink:href=" & Chr(34) & "#" & i & Chr(34) & " startOffset=" & Chr(34) & "50%" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & pipo_str_1 & "</textPath></text>"

                    myWriter.WriteLine(ligne_as_string)

                End If

            End If

        Next i

        ' Node squares are centred on each node's display point. The tests run in order and later
        ' ones override earlier ones, so zone beats "gira", which beats "feux", which beats the
        ' grey default. For example, a zone whose type is "feux" is drawn as a fuchsia square 20
        ' wide.
        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "fuchsia"
                End If
                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34)
                ligne_as_string = ligne_as_string & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34)
                ligne_as_string = ligne_as_string & " x=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34)
                ligne_as_string = ligne_as_string & " y=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                myWriter.WriteLine(ligne_as_string)
            End If

        Next id

        ' Each existing node row gets its arrival time, in the same minute-second form as the link
        ' labels. It is placed 10 right of and 20 below the node point, at
        ' taille_texte_numero_noeud + 15 px.
        For row_i_noeud = 1 To row_max_noeud
            If Nodes(row_i_noeud).noeud_existe = True Then
                pipo_double_1 = Math.Truncate(cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) / 60.0)
                pipo_double_2 = cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) - 60.0 * pipo_double_1

                pipo_double_2 = Math.Truncate(pipo_double_2)

                If pipo_double_2 < 10.0 Then
                    pipo_str_1 = Str(pipo_double_1) & "m0" & pipo_double_2
                Else
                    pipo_str_1 = Str(pipo_double_1) & "m" & pipo_double_2
                End If

                ligne_as_string = "<text x=" & Chr(34) & Nodes(row_i_noeud).x_pour_affichage + 10 & Chr(34)
                ligne_as_string = ligne_as_string & " y=" & Chr(34) & Nodes(row_i_noeud).y_pour_affichage + 20 & Chr(34)
                ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "grey" & Chr(34)
                ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte_numero_noeud + 15 & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & pipo_str_1 & "</text>"
                myWriter.WriteLine(ligne_as_string)
            End If

        Next row_i_noeud

        ' Zone labels use a fixed 50px size, so the value left by the label layer does not carry
        ' over.
        taille_texte = 50

        ' Zone row j is used directly as node row j, so each zone's label is drawn next to the
        ' node stored in that same row, 50 right of and 20 below its point.
        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then
                If j > 0 Then
                    row_i_noeud = j

                    ligne_as_string = "<text x=" & Chr(34) & Nodes(row_i_noeud).x_pour_affichage + 50 & Chr(34)
                    ligne_as_string = ligne_as_string & " y=" & Chr(34) & Nodes(row_i_noeud).y_pour_affichage + 20 & Chr(34)
                    ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "grey" & Chr(34)
                    ligne_as_string = ligne_as_string & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "Zone " & j & "</text>"
                    myWriter.WriteLine(ligne_as_string)
                End If
            End If
        Next j

        ' This closes the root element opened by the header call. Close then flushes buffered text
        ' and releases the file.
        ligne_as_string = "</svg>"
        myWriter.WriteLine(ligne_as_string)

        myWriter.Close()

    End Sub

End Class
