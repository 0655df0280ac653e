' Writes an SVG drawing that compares the scenario selected by scenario_i with scenario 1, link by
' link and node by node, and saves it to the given file. The file is built in painter's order: a
' colour legend, grey capacity bands, flow bands coloured by the change in loaded travel time,
' text labels that follow those bands, node squares, node time labels and zone names. Each later
' element is drawn over the earlier ones. The model arrays (links, nodes, flows, isochrone costs)
' must already be filled elsewhere. Many Form-level fields such as x1..y2, pipo_*, couleur_trait
' and ligne_as_string serve as shared scratch space and are overwritten here.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "  dessins de graphes"

    '// _______________________________________________________________________________
    '// Dessine les links et
    '// sauve le dessin dans un fichier SVG
    '// _______________________________________________________________________________

    Public Sub Dessin_diff_isochrones_sens_depart(fichier As String)

        ' Removes any previous drawing so the writer starts from an empty file rather than
        ' appending to old content.
        If (File.Exists(fichier)) Then
            File.Delete(fichier)
        End If
        ' Every element below is written through this one writer, which stays open until the
        ' closing tag at the end of the method.
        Dim to_file As New StreamWriter(fichier)

        ' The header has to be written before any element, because the drawing elements below must
        ' sit inside the root element it opens.
        Call En_tete_du_fichier_svg_inkscape(to_file, fichier)

        ' Accumulator for the legend: after iteration i it holds i times col_arbo, and that value
        ' picks both the bar colour and its vertical position.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + col_arbo
            ' The checks run from the highest threshold down, so the first one that matches sets
            ' the colour. For example, 95 gives red, 105 gives darkred and anything above 110
            ' gives black. A value at or below every threshold keeps gainsboro.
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
            ElseIf pipo_int_1 > demi_largeur_19 + 0 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > demi_largeur_17 + 0 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > demi_largeur_trait_legende_40 + 0 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > demi_largeur_4 + 0 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > col_arbo + 0 Then
                couleur_trait = "palegreen"
            End If

            ' Each legend bar is a horizontal segment 400 units long, placed lower on the page as
            ' pipo_int_1 grows.
            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 400
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1

            ' A fixed half width of 40 gives every legend bar an 80px stroke.
            demi_largeur_trait_dbl = 40.0

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(x1) & Chr(34) & " y1=" & Chr(34) & CInt(y1) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(x2) & Chr(34) & " y2=" & Chr(34) & CInt(y2) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CStr(2.0 * demi_largeur_trait_dbl) & "px" & Chr(34)
            ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            to_file.WriteLine(ligne_as_string)

        Next i

        '// ------------------------------------
        '// trace les capacites
        '// ------------------------------------
        For i = 1 To row_max_link
            ' Only links open to traffic in the current scenario are drawn, and the same test
            ' gates all three link passes.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' The band half width is proportional to capacity and never below 1. For example,
                ' a capacity of 1400 gives a half width of 20 and a 40px stroke.
                demi_largeur_trait_dbl = link_1_fixe(i).capacity / 70.0
                If demi_largeur_trait_dbl < 1.0 Then demi_largeur_trait_dbl = 1.0
                couleur_trait = "Gainsboro"

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                ' (y1 - y2, x2 - x1) is the link direction turned by a right angle, so the band
                ' can be shifted sideways. A link drawn in the opposite direction gets the
                ' opposite shift, which keeps the two directions of a road from overlapping.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                ' Dividing by the length turns the offset into a unit vector, which is then scaled
                ' to half width plus 1. This needs the two end nodes to have distinct display
                ' positions; otherwise the length is zero. Example: from (0,0) to (100,0) with
                ' half width 5, the offset is (0,6).
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)

                ' Both ends move by the same offset, so the band stays parallel to the link centre
                ' line.
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                ligne_as_string = "<line"
                ' Fix drops the fractional part toward zero, so the written coordinates are whole
                ' numbers.
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2.0 * demi_largeur_trait_dbl)) & "px" & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

                to_file.WriteLine(ligne_as_string)

            End If
        Next i

        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' The flow band uses the flow of the current scenario, with the same divisor of 70
                ' and the same minimum of 1 as the capacity band. A band as wide as the grey
                ' capacity band underneath therefore means flow equals capacity.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 70.0
                If demi_largeur_trait_dbl < 1.0 Then demi_largeur_trait_dbl = 1.0

                pipo_double_0 = debits_uvp_link(scenario_i, 0, i) * 100.0
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

                couleur_trait = "gainsboro"

                ' Difference in loaded travel time, in seconds, between the current scenario and
                ' scenario 1. Scenario 1 is the baseline, so when scenario_i is 1 every link comes
                ' out grey.
                pipo_double_1 = (link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s _
                                 - link_2_suite(1, i).tps_parcours_en_charge_en_s)

                ' A dead band of plus or minus 15 seconds: slower links are red, faster links are
                ' green and changes inside the band are grey.
                If pipo_double_1 > 15.0 Then
                    couleur_trait = "red"
                ElseIf pipo_double_1 < -15.0 Then
                    couleur_trait = "green"
                Else
                    couleur_trait = "grey"
                End If

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)

                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                ' The coordinates are truncated here, before CStr, so the path data holds integers
                ' like the line elements do.
                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                ' The path id is the link row i. The textPath in the label pass refers to it as
                ' "#i", so the two must keep the same format.
                ligne_as_string = "<path id=" & Chr(34) & CStr(i) & Chr(34) & " d="
                ' The path runs from the arrival node to the departure node, and the label text
                ' placed on it reads in that direction.
                ligne_as_string = ligne_as_string & Chr(34) & "M " & CStr(x2) & "," & CStr(y2)
                ligne_as_string = ligne_as_string & " L " & CStr(x1) & "," & CStr(y1) & Chr(34)

                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2.0 * demi_largeur_trait_dbl)) & "px" & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

                to_file.WriteLine(ligne_as_string)

            End If
        Next i

        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Labels are written only for links with positive flow in the current scenario.
                If debits_uvp_link(scenario_i, 0, i) > 0.0 Then
                    ' With a divisor of 60 instead of 70, this half width is a little larger than
                    ' the drawn flow band, so the text sits beside the band rather than on it.
                    demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 60.0
                    If demi_largeur_trait_dbl < 1.0 Then demi_largeur_trait_dbl = 1.0

                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                    coord_x = x1 + x2
                    coord_x = coord_x / 2.0
                    coord_y = y1 + y2
                    coord_y = coord_y / 2.0

                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2

                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)

                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)

                    coord_x = Math.Truncate(coord_x + 2.0 * decalage_x)
                    coord_y = Math.Truncate(coord_y + 2.0 * decalage_y)

                    pippox_double = 0.0
                    ' Text size grows with flow and with real length, each capped at 500, and
                    ' gives at most 40. Example: flow 300 and length 800 give (300 + 500) / 1000 *
                    ' 40 = 32.
                    If debits_uvp_link(scenario_i, 0, i) > 500.0 Then pippox_double = 500.0 Else pippox_double = debits_uvp_link(scenario_i, 0, i)
                    If link_1_fixe(i).longueur_reelle_en_m > 500 Then pippox_double = pippox_double + 500.0 Else pippox_double = pippox_double + link_1_fixe(i).longueur_reelle_en_m
                    pippox_double = pippox_double / 1000.0
                    pippox_double = 40.0 * pippox_double
                    taille_texte = CInt(Fix(pippox_double))

                    ' Links whose computed size does not exceed col_arbo get no label, which keeps
                    ' short or lightly loaded links uncluttered.
                    If taille_texte > col_arbo Then

                        pipo_double_1 = (link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s _
                                        - link_2_suite(1, i).tps_parcours_en_charge_en_s)

                        ' Splits the signed seconds into whole minutes and leftover seconds, both
                        ' truncated toward zero. Example: 135 s gives 2 and 15; -75 s gives -1 and
                        ' -15.
                        pipo_double_2 = Math.Truncate(pipo_double_1 / 60.0)
                        pipo_double_3 = pipo_double_1 - pipo_double_2 * 60.0
                        pipo_double_3 = Math.Truncate(pipo_double_3)

                        ' Under one minute, only the seconds are written, with their sign; Str
                        ' puts a leading space before a non-negative number.
                        If pipo_double_2 = 0 Then
                            pipo_str_1 = Str(pipo_double_3)
                        Else
                            If pipo_double_1 >= 0 Then
                                If pipo_double_3 < 10 Then
                                    pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(pipo_double_3)
                                Else
                                    pipo_str_1 = Str(pipo_double_2) & "m" & Str(pipo_double_3)
                                End If
                            End If
                            ' For a negative difference the seconds are negated, so the minus sign
                            ' appears only once, on the minutes. Example: -75 s becomes "-1m 15".
                            If pipo_double_1 < 0 Then
                                If pipo_double_3 > -10 Then
                                    pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(-pipo_double_3)
                                Else
                                    pipo_str_1 = Str(pipo_double_2) & "m" & Str(-pipo_double_3)
                                End If
                            End If
                        End If


                        '// "text-anchor: center" marche pas donc dy=-demi_largeur_trait_dbl remplace dy="0.25em"
                        If pipo_double_1 < -15.0 Then
                            ' The font size is three times taille_texte. The stroke colour uses
                            ' the same plus or minus 15 second rule as the band beneath it.
                            ligne_as_string = "<text stroke=" & Chr(34) & "green" & Chr(34) & " font-size=" & Chr(34) & CStr(3 * taille_texte) & "px" & Chr(34) _
                            & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CStr(CInt(Fix(demi_largeur_trait_dbl))) & Chr(34) & ">"
                        ElseIf pipo_double_1 > 15.0 Then
                            ligne_as_string = "<text stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(3 * taille_texte) & "px" & Chr(34) _
                            & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CStr(CInt(Fix(demi_largeur_trait_dbl))) & Chr(34) & ">"
                        Else
                            ligne_as_string = "<text stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(3 * taille_texte) & "px" & Chr(34) _
                            & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CStr(CInt(Fix(demi_largeur_trait_dbl))) & Chr(34) & ">"
                        End If
                        ' startOffset 50% together with text-anchor middle centres the label along
                        ' the link's path.
                        ligne_as_string = ligne_as_string & "<textPath xlink:href=" & Chr(34) & "#" & CStr(i) & Chr(34) & " startOffset=" & Chr(34) & "50" & "%" & Chr(34) & ">"

                        ligne_as_string = ligne_as_string & pipo_str_1 & ""

                        ligne_as_string = ligne_as_string & "</textPath>"
                        ligne_as_string = ligne_as_string & "</text>"

                        to_file.WriteLine(ligne_as_string)

                    End If

                End If
            End If
        Next i
        '// ------------------------------------
        '// fin  trace les capacites
        '// ------------------------------------

        '// ------------------------------------
        '// trace les noeuds ----------------------- boucle 2
        '// ------------------------------------
        For id = 1 To num_id_noeud_max
            ' Nodes are looked up by id through row_noeud_du_id_noeud, so only ids whose row is
            ' marked as existing are drawn.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = col_arbo
                    couleur_du_noeud = "red"
                End If
                ' The tests run in order and later matches win, so a node that is a zone is drawn
                ' fuchsia whatever its intersection type.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = col_arbo
                    couleur_du_noeud = "fuchsia"
                End If

                ' The square is 2 times the half width on each side, with its corner offset by the
                ' half width so that it is centred on the node's display position.
                ligne_as_string = "<rect width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34)

                ligne_as_string = ligne_as_string & " x=" & Chr(34) & _
                    CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " y=" & Chr(34) & _
                    CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                to_file.WriteLine(ligne_as_string)
            End If
        Next id
        '// ------------------------------------------------------------------
        '// trace l'isochrone atteinte par le veh suivant ses caracteristiques
        '// ------------------------------------------------------------------
        For row_i_noeud = 1 To row_max_noeud

            ' This pass walks node rows directly rather than ids, and writes one time label for
            ' each existing node.
            If noeud(row_i_noeud).noeud_existe Then

                pipo_double_1 = cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) _
                               - cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud)

                ' Same minutes-and-seconds formatting as the link labels, applied to the node's
                ' time value.
                pipo_double_2 = Math.Truncate(pipo_double_1 / 60.0)
                pipo_double_3 = pipo_double_1 - 60.0 * pipo_double_2
                pipo_double_3 = Math.Truncate(pipo_double_3)

                If pipo_double_2 = 0 Then
                    pipo_str_1 = Str(pipo_double_3)
                Else

                    If pipo_double_1 >= 0 Then
                        If pipo_double_3 < 10 Then
                            pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(pipo_double_3)
                        Else
                            pipo_str_1 = Str(pipo_double_2) & "m" & Str(pipo_double_3)
                        End If
                    End If
                    If pipo_double_1 < 0 Then
                        If pipo_double_3 > -10 Then
                            pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(-pipo_double_3)
                        Else
                            pipo_str_1 = Str(pipo_double_2) & "m" & Str(-pipo_double_3)
                        End If
                    End If
                End If

                ' Node labels use a wider dead band than links: more than 30 s is red, less than
                ' -30 s is green, and anything else is grey.
                If pipo_double_1 > 30.0 Then
                    ligne_as_string = "<text x=" & Chr(34) & _
                        CStr(noeud(row_i_noeud).x_pour_affichage + col_arbo) & Chr(34) & _
                        " y=" & Chr(34) & _
                        CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34) & _
                        " stroke=" & Chr(34) & "red" & Chr(34) & _
                        " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud + 15) & "px" & Chr(34) & ">"
                ElseIf pipo_double_1 < -30.0 Then
                    ligne_as_string = "<text x=" & Chr(34) & _
                        CStr(noeud(row_i_noeud).x_pour_affichage + col_arbo) & Chr(34) & _
                        " y=" & Chr(34) & _
                        CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34) & _
                        " stroke=" & Chr(34) & "green" & Chr(34) & _
                        " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud + 15) & "px" & Chr(34) & ">"

                Else
                    ligne_as_string = "<text x=" & Chr(34) & _
                        CStr(noeud(row_i_noeud).x_pour_affichage + col_arbo) & Chr(34) & _
                        " y=" & Chr(34) & _
                        CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34) & _
                        " stroke=" & Chr(34) & "grey" & Chr(34) & _
                        " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud + 15) & "px" & Chr(34) & ">"
                End If
                ' The label is placed to the right of and below the node, clear of the node
                ' square.
                ligne_as_string = ligne_as_string & pipo_str_1 & ""

                ligne_as_string = ligne_as_string & "</text>"

                to_file.WriteLine(ligne_as_string)

            End If
        Next row_i_noeud
        '// ------------------------------------
        '// fin  trace les noeuds
        '// ------------------------------------

        '// -----------------------------------
        '// Trace les numeros de zones
        '// -----------------------------------

        taille_texte = demi_largeur_17

        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                ' A zone is labelled only when it exists and has a node row above zero, because
                ' that node supplies the label's position.
                If noeud_row_de_la_zone_row_zone(j) > 0 Then
                    row_i_noeud = noeud_row_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage + demi_largeur_17) & Chr(34) & " y=" & Chr(34) & _
                                        CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34) & " stroke=" & Chr(34) & "lightgrey" & Chr(34) & _
                                        " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "Zone " & CStr(j) & ""
                    ligne_as_string = ligne_as_string & "</text>"
                    to_file.WriteLine(ligne_as_string)
                End If
            End If
        Next j

        '// -----------------------------------
        '// Fin Trace des numeros de zones
        '// -----------------------------------

        ligne_as_string = "</svg>"
        ' Closes the root element opened by the header; without it the file is not a complete SVG
        ' document.
        to_file.WriteLine(ligne_as_string)

        ' Closing flushes the buffered lines to disk; until this runs, the file may be incomplete.
        to_file.Close()

    End Sub

#End Region

End Class
