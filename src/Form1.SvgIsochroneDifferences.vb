' Writes an SVG drawing that compares the loaded link travel times of the current scenario
' scenario_i with those of scenario 1. Links and their labels turn red when a link is more than 15
' s slower and green when it is more than 15 s faster. The routine opens the file and lets
' En_tete_du_fichier_svg_inkscape write the header. It then writes layers in a fixed order, so
' later ones paint over earlier ones: a colour legend, grey capacity bands, coloured flow paths,
' time labels that follow those paths, node squares, node time labels and zone names. Every input
' and scratch value (pipo_*, StartX to EndY, ligne_as_string) is a Form1 field, so the network
' arrays must be filled before the call.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Initialisation des variables"


#End Region ' Initialisation des variables

#Region "Déclaration des variables"

#End Region 'dim

#Region "Déclaration des variables de chaque table de la bdd"

#End Region ' Déclaration des variables de chaque table de la bdd

#Region "Méthodes"

#Region "Sub writer == dessins qui visualisent les données de la simulation"

#Region "Enthêtes des fichiers dessins"

#Region "Dessin du débit de VL Pl hors connecteur et confection fichier svg"

#Region "Isochrones vers l'avant"

    Public Sub Dessin_diff_isochrones_sens_depart(ByVal fichier As String)

        Dim myStreamWriter As StreamWriter

        ' Any previous drawing at this path is deleted so the new SVG starts from an empty file.
        If File.Exists(fichier) = True Then

            File.Delete(fichier)

        End If

        myStreamWriter = New StreamWriter(fichier)

        ' l'enthêtes du fichier svg
        En_tete_du_fichier_svg_inkscape(myStreamWriter, fichier)

        ' Legend: pipo_int_1 steps through 10, 20 up to 120, giving twelve 400-unit horizontal
        ' bars 100 units apart. The ElseIf chain takes the first threshold the value strictly
        ' exceeds, so 10 stays gainsboro, 20 is palegreen, 100 is red, 110 darkred and 120 black.
        pipo_int_1 = 0
        For i = 1 To 12

            couleur_trait = "gainsboro"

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

            StartX = marge_des_graphes_en_metre
            EndX = marge_des_graphes_en_metre + 400
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = marge_des_graphes_en_metre + 10 * pipo_int_1

            demi_largeur_trait_dbl = demi_largeur_trait_legende_40

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
            ' Unlike the network lines below, the legend stroke width is written as the full
            ' double and is not passed through CInt(Fix()).
            ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & 2.0 * demi_largeur_trait_dbl & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

            myStreamWriter.WriteLine(ligne_as_string)

        Next i

        ' Background layer: each link open to VL/PL traffic gets a gainsboro band whose half width
        ' is capacity/70, never below 1. For example, a capacity of 1400 gives a half width of 20
        ' and a 40px stroke.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                demi_largeur_trait_dbl = link_1_fixe(i).capacity / 70.0
                If demi_largeur_trait_dbl < 1.0 Then

                    demi_largeur_trait_dbl = 1.0

                End If
                couleur_trait = "Gainsboro"
                ' Both end nodes are resolved through their id back to a row of Nodes, and their
                ' display coordinates are used.
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage

                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' (StartY-EndY, EndX-StartX) is the link direction turned a quarter turn.
                ' Normalised and scaled by half width + 1, it shifts the line sideways, so the two
                ' directions between the same nodes sit side by side. A link from (0,0) to (100,0)
                ' with half width 20 is shifted by (0,21).
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)

                StartX = StartX + decalage_x
                EndX = EndX + decalage_x

                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Fix(StartX)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(StartY)) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Fix(EndX)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(EndY)) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

                myStreamWriter.WriteLine(ligne_as_string)

            End If

        Next i

        ' Flow layer: the same open links are redrawn with a half width of the link flow
        ' debits_uvp_link(scenario_i, 0, i)/70, never below 1. The colour comes from the change in
        ' loaded travel time against scenario 1.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 70.0
                If demi_largeur_trait_dbl < 1.0 Then

                    demi_largeur_trait_dbl = 1.0

                End If

                pipo_double_0 = 100.0 * debits_uvp_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

                couleur_trait = "gainsboro"
                ' Positive means slower in scenario_i than in scenario 1, and anything within 15 s
                ' either way is grey. For example, 140 s against 120 s gives +20, which is drawn
                ' red.
                pipo_double_1 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - link_2_suite(1, i).tps_parcours_en_charge_en_s

                If pipo_double_1 > 15.0 Then

                    couleur_trait = "red"

                ElseIf pipo_double_1 < -15.0 Then

                    couleur_trait = "green"

                Else

                    couleur_trait = "grey"

                End If

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage

                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' The offset is recomputed with the flow half width, so the flow line falls on the
                ' same side as the capacity band but at its own distance from the axis.
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)

                StartX = StartX + decalage_x
                EndX = EndX + decalage_x

                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                ' Coordinates are truncated here because the path data is written straight from
                ' the doubles, while the line elements go through CInt(Fix()).
                StartX = Math.Truncate(StartX)
                EndX = Math.Truncate(EndX)
                StartY = Math.Truncate(StartY)
                EndY = Math.Truncate(EndY)

                ' The path id is the link row i, which the labels in the next loop reference as
                ' #i. The path runs from the end node to the start node, and this sets the
                ' direction the label text reads along.
                ligne_as_string = "<path id=" & Chr(34) & i & Chr(34) & " d="
                ligne_as_string = ligne_as_string & Chr(34) & "M " & EndX & "," & EndY
                ligne_as_string = ligne_as_string & " L " & StartX & "," & StartY & Chr(34)

                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34)
                ligne_as_string = ligne_as_string & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

                myStreamWriter.WriteLine(ligne_as_string)

            End If

        Next i

        ' Label layer: only open links with positive flow get a label. Here the half width uses
        ' flow/60 and sets how far the text is shifted off its path.
        For i = 1 To row_max_link_dont_connecteurs

            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso debits_uvp_link(scenario_i, 0, i) > 0.0 Then

                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 60.0
                If demi_largeur_trait_dbl < 1.0 Then

                    demi_largeur_trait_dbl = 1.0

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

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)

                coord_x = coord_x + 2.0 * decalage_x

                coord_x = Math.Truncate(coord_x)
                coord_y = coord_y + 2.0 * decalage_y
                coord_y = Math.Truncate(coord_y)

                pippox_double = 0.0

                ' The font size is built from flow and link length, each capped at 500:
                ' (min(flow,500) + min(length,500)) / 1000 * 40, so it runs from 0 to 40. A flow
                ' of 300 on an 800 m link gives (300+500)/1000*40 = 32.
                If debits_uvp_link(scenario_i, 0, i) > 500.0 Then

                    pippox_double = 500.0

                Else

                    pippox_double = debits_uvp_link(scenario_i, 0, i)


                End If

                If link_1_fixe(i).longueur_en_m > 500 Then

                    pippox_double = pippox_double + 500.0

                Else

                    pippox_double = pippox_double + link_1_fixe(i).longueur_en_m

                End If

                pippox_double = pippox_double / 1000.0
                pippox_double = 40.0 * pippox_double

                taille_texte = CInt(Fix(pippox_double))

                ' Labels whose size is 10 or less are not written, so short, lightly loaded links
                ' stay unlabelled.
                If taille_texte > 10 Then

                    ' The difference in seconds is split into whole minutes and leftover seconds.
                    ' Both are truncated toward zero, so they share the sign of the difference:
                    ' -75 s gives -1 and -15, and 125 s gives 2 and 5.
                    pipo_double_1 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - link_2_suite(1, i).tps_parcours_en_charge_en_s

                    pipo_double_2 = pipo_double_1 / 60.0
                    pipo_double_2 = Math.Truncate(pipo_double_2)

                    pipo_double_3 = pipo_double_1 - (pipo_double_2 * 60.0)
                    pipo_double_3 = Math.Truncate(pipo_double_3)

                    ' Under a minute, only the seconds are shown. Otherwise the label is minutes,
                    ' "m", then seconds, with a 0 inserted when the seconds have one digit. Str
                    ' puts a space before non-negative numbers, so 125 s is written as " 2m0 5".
                    If pipo_double_2 = 0 Then

                        pipo_str_1 = Str(pipo_double_3)

                    Else

                        If pipo_double_1 >= 0 Then

                            If pipo_double_3 < 10.0 Then

                                pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(pipo_double_3)

                            Else

                                pipo_str_1 = Str(pipo_double_2) & "m" & Str(pipo_double_3)

                            End If

                        End If

                        ' For a negative difference the seconds are negated, so only the minutes
                        ' carry the minus sign: -75 s becomes "-1m 15".
                        If pipo_double_1 < 0 Then

                            If pipo_double_3 > -10.0 Then

                                pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(-pipo_double_3)

                            Else

                                pipo_str_1 = Str(pipo_double_2) & "m" & Str(-pipo_double_3)

                            End If


                        End If

                    End If

                    ' The label colour uses the same ±15 s thresholds as the flow path. A dy of
                    ' minus the truncated half width moves the text off the path's centre line.
                    If pipo_double_1 < -15 Then

                        ligne_as_string = "<text stroke=" & Chr(34) & "green" & Chr(34) & " font-size=" & Chr(34) & 3 * taille_texte & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CInt(Fix(demi_largeur_trait_dbl)) & Chr(34)
                    ElseIf pipo_double_1 > 15 Then

                        ligne_as_string = "<text stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & 3 * taille_texte & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CInt(Fix(demi_largeur_trait_dbl)) & Chr(34)

                    Else

                        ligne_as_string = "<text stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & 3 * taille_texte & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CInt(Fix(demi_largeur_trait_dbl)) & Chr(34)

                    End If

                    ' textPath attaches the label to path #i written in the flow layer.
                    ' startOffset 50% together with text-anchor middle centres the label along
                    ' that path.
                    ligne_as_string = ligne_as_string & "><textPath xlink:href=" & Chr(34) & "#" & i & Chr(34) & " startOffset=" & Chr(34) & "50%" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & pipo_str_1 & ""
                    ligne_as_string = ligne_as_string & "</textPath></text>"

                    myStreamWriter.WriteLine(ligne_as_string)

                End If

            End If

        Next

        ' dessin des noeuds avt les numeros 20190112
        For id = 1 To num_id_noeud_max

            ' Each existing node is drawn as a square centred on its display point: 12 units and
            ' grey by default, 20 and red for "feux", 12 and black for "gira". The zone test comes
            ' last, so a zone is 20 units and fuchsia whatever its intersection type.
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

                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then

                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "fuchsia"

                End If

                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34) & " y=" & Chr(34) & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                myStreamWriter.WriteLine(ligne_as_string)

            End If

        Next id

        ' Node labels use the same minutes and seconds formatting as the link labels but with
        ' wider ±30 s colour thresholds. Each label sits 10 units right of and 20 units below the
        ' node, at font size taille_texte_numero_noeud + 15.
        For row_i_noeud = 1 To row_max_noeud

            If Nodes(row_i_noeud).noeud_existe Then

                pipo_double_1 = cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) - cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud)

                pipo_double_2 = pipo_double_1 / 60.0
                pipo_double_2 = Math.Truncate(pipo_double_2)

                pipo_double_3 = pipo_double_1 - (60.0 * pipo_double_2)
                pipo_double_3 = Math.Truncate(pipo_double_3)

                If pipo_double_2 = 0 Then

                    pipo_str_1 = Str(pipo_double_3)

                Else

                    If pipo_double_1 >= 0 Then

                        If pipo_double_3 < 10.0 Then

                            pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(pipo_double_3)

                        Else

                            pipo_str_1 = Str(pipo_double_2) & "m" & Str(pipo_double_3)

                        End If

                    End If

                    If pipo_double_1 < 0 Then

                        If pipo_double_3 > -10.0 Then

                            pipo_str_1 = Str(pipo_double_2) & "m" & "0" & Str(-pipo_double_3)

                        Else

                            pipo_str_1 = Str(pipo_double_2) & "m" & Str(-pipo_double_3)

                        End If

                    End If

                End If

                If pipo_double_1 > 30 Then

                    ligne_as_string = "<text x=" & Chr(34) & Nodes(row_i_noeud).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & Nodes(row_i_noeud).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte_numero_noeud + 15 & "px" & Chr(34) & ">"

                ElseIf pipo_double_1 < -30.0 Then

                    ligne_as_string = "<text x=" & Chr(34) & Nodes(row_i_noeud).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & Nodes(row_i_noeud).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "green" & Chr(34) & " font-size=" & Chr(34) & taille_texte_numero_noeud + 15 & "px" & Chr(34) & ">"

                Else

                    ligne_as_string = "<text x=" & Chr(34) & Nodes(row_i_noeud).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & Nodes(row_i_noeud).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & taille_texte_numero_noeud + 15 & "px" & Chr(34) & ">"

                End If

                ligne_as_string = ligne_as_string & pipo_str_1 & ""
                ligne_as_string = ligne_as_string & "</text>"

                myStreamWriter.WriteLine(ligne_as_string)

            End If

        Next

        ' taille_texte is overwritten here, so after this point it no longer holds the size of the
        ' last link label.
        taille_texte = 50

        ' Zone labels: the zone row j is used directly as a row of Nodes to place "Zone j" 50
        ' units right of and 20 units below that node, in light grey.
        For j = 1 To row_max_zone

            If zone_existe_row(j) Then
                If j > 0 Then

                    row_i_noeud = j
                    ligne_as_string = "<text x=" & Chr(34) & Nodes(row_i_noeud).x_pour_affichage + 50 & Chr(34) & " y=" & Chr(34) & Nodes(row_i_noeud).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "lightgrey" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "Zone " & j & ""
                    ligne_as_string = ligne_as_string & "</text>"

                    myStreamWriter.WriteLine(ligne_as_string)

                End If
            End If

        Next j

        ' Closing the svg element and then the writer completes the file; nothing is written after
        ' this.
        ligne_as_string = "</svg>"

        myStreamWriter.WriteLine(ligne_as_string)

        myStreamWriter.Close()

    End Sub

#End Region ' Isochrones vers l'avant

#End Region ' Dessin du débit de VL Pl hors connecteurs et confection fichier svg

#End Region ' Enthêtes des fichiers dessins

#End Region ' Sub writer == dessins qui visualisent les données de la simulation

#End Region 'Méthodes

End Class ' Form1
