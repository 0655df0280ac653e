' Writes an SVG picture of the road network for the scenario in scenario_i, coloured by load and
' widened by flow. The two methods differ only in the flow array they read: one reads
' debits_uvp_link and the other debits_tv_link. Each one deletes and recreates the target file,
' writes the header through En_tete_du_fichier_svg_inkscape, then a 12-row colour legend, then
' open links as sideways-shifted paths, then flow labels bound to those paths by id, then node
' circles, node numbers and zone labels, and finally closes the svg element. SVG paints later
' elements over earlier ones, so this order puts labels and circles on top of the link strokes.
' All working values (StartX, pipo_int_1, couleur_trait, ligne_as_string…) are shared form fields
' that each step overwrites.
Imports System.IO
Imports System.Math


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Déclaration_des_variables"



#End Region 'Déclaration_des_variables

#Region "Dessin_des_reseaux"

    ''' <summary>
    ''' Draws the scenario's network using the flows in debits_uvp_link(scenario_i, 0, i) to set
    ''' both the colour and the width of each link, and writes it to the file at fichier.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_des_charges_et_cond_circ_uvp(ByVal fichier As String)

        ' Scale from flow to half stroke width in px. For example, a coefficient of 0.01 and a
        ' flow of 800 give a half-width of 8, so the stroke is 16px.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        ' The file is rebuilt from scratch on every call. Nothing from an earlier drawing
        ' survives.
        If File.Exists(fichier) Then File.Delete(fichier)
        Dim essai_wsr As New StreamWriter(fichier)

        ' Must come before any other element, because every later WriteLine appends to this same
        ' writer. The file is ended by the "</svg>" written at the end of this method.
        En_tete_du_fichier_svg_inkscape(essai_wsr, fichier)

        ' Legend: pipo_int_1 steps through 10, 20, … 120, and each step picks the colour that the
        ' link loop below would give that percentage of capacity. 10 stays gainsboro, 20
        ' palegreen, 30 lawngreen, 40 limegreen, 50 yellow, 60 khaki, 70 gold, 80 orange, 90
        ' tomato, 100 red, 110 darkred and 120 black.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
            ' The thresholds are strict, so a value on a boundary takes the lower band. For
            ' example, 100 gives red, while 101 gives darkred.
            If pipo_int_1 > 110 Then
                couleur_trait = "black"
            Else
                If pipo_int_1 > 100 Then
                    couleur_trait = "darkred"
                Else
                    If pipo_int_1 > 90 Then
                        couleur_trait = "red"
                    Else
                        If pipo_int_1 > 80 Then
                            couleur_trait = "tomato"
                        Else
                            If pipo_int_1 > 70 Then
                                couleur_trait = "orange"
                            Else
                                If pipo_int_1 > 60 Then
                                    couleur_trait = "gold"
                                Else
                                    If pipo_int_1 > 50 Then
                                        couleur_trait = "khaki"
                                    Else
                                        If pipo_int_1 > 40 Then
                                            couleur_trait = "yellow"
                                        Else
                                            If pipo_int_1 > 30 Then
                                                couleur_trait = "limegreen"
                                            Else
                                                If pipo_int_1 > 20 Then
                                                    couleur_trait = "lawngreen"
                                                Else
                                                    If pipo_int_1 > 10 Then
                                                        couleur_trait = "palegreen"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Legend rows are horizontal segments 400 units long starting at the margin. Each
            ' row's y is margin + 10 × percentage, so rows sit 100 units apart; for example, 50%
            ' is drawn at margin + 500.
            StartX = marge_des_graphes_en_metre + 0
            EndX = marge_des_graphes_en_metre + 400
            StartY = marge_des_graphes_en_metre + (10 * pipo_int_1)
            EndY = marge_des_graphes_en_metre + (10 * pipo_int_1)
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40

            ' Fix cuts the coordinates toward zero before they are written as integers.
            ligne_as_string = "<line" & " x1=""" & CInt(Fix(StartX)) & """" & " y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string += " x2=""" & CInt(Fix(EndX)) & """" & " y2=""" & CInt(Fix(EndY)) & """"
            ligne_as_string += " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px" & """ stroke-linecap=""" & "butt" & """/>"
            essai_wsr.WriteLine(ligne_as_string)
        Next
        'end of lignes 1 à 12 du tableau

        For i = 1 To row_max_link_dont_connecteurs
            ' Only links flagged open to traffic are drawn. Closed links leave no stroke and no
            ' path id, so the label pass below skips them as well.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' Width grows linearly with flow. The floor of 1 keeps unloaded links visible at
                ' 2px; for example, a flow of 50 with a coefficient of 0.01 gives 0.5, which is
                ' raised to 1.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                couleur_trait = "gainsboro"
                ' Load as an integer percentage of capacity, truncated by Fix. For example, flow
                ' 900 on capacity 1200 gives 75, which is orange, and 90.9 becomes 90, which is
                ' tomato. A capacity of 0 makes the quotient infinite (or NaN when the flow is
                ' also 0), and CInt then throws OverflowException.
                pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))
                If pipo_int_1 > 110 Then
                    couleur_trait = "black"
                Else
                    If pipo_int_1 > 100 Then
                        couleur_trait = "darkred"
                    Else
                        If pipo_int_1 > 90 Then
                            couleur_trait = "red"
                        Else
                            If pipo_int_1 > 80 Then
                                couleur_trait = "tomato"
                            Else
                                If pipo_int_1 > 70 Then
                                    couleur_trait = "orange"
                                Else
                                    If pipo_int_1 > 60 Then
                                        couleur_trait = "gold"
                                    Else
                                        If pipo_int_1 > 50 Then
                                            couleur_trait = "khaki"
                                        Else
                                            If pipo_int_1 > 40 Then
                                                couleur_trait = "yellow"
                                            Else
                                                If pipo_int_1 > 30 Then
                                                    couleur_trait = "limegreen"
                                                Else
                                                    If pipo_int_1 > 20 Then
                                                        couleur_trait = "lawngreen"
                                                    Else
                                                        If pipo_int_1 > 10 Then
                                                            couleur_trait = "palegreen"
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Virtual connectors are always shown in Gainsboro whatever their load, but their
                ' width still follows their flow.
                If link_1_fixe(i).est_connecteur_virtuel Then
                    couleur_trait = "Gainsboro"
                End If
                ' Endpoints are found by going from the link's node row to the node's id and then
                ' back to a row through row_noeud_du_id_noeud. The coordinates are the node's
                ' display position.
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' (StartY − EndY, EndX − StartX) is the link direction turned by 90°, so the path
                ' is moved sideways rather than along itself. A link in the opposite direction
                ' between the same nodes gets the opposite normal, so the two directions lie side
                ' by side.
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                ' A link whose two nodes share the same display position has length 0 here, and
                ' is drawn without an offset.
                If longueur_du_troncon_dbl > 0 Then
                    ' The shift is the half-width plus 1, which leaves a 1-unit gap from the
                    ' centre line. For example, for start (0,0), end (100,0) and half-width 4, the
                    ' normal is (0,100), its length is 100 and the shift is (0,5), so the stroke
                    ' covers y 1 to 9 while the reverse link covers −1 to −9.
                    decalage_x = decalage_x / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)
                End If
                StartX = StartX + decalage_x
                EndX = EndX + decalage_x
                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                ' Math.Truncate keeps a Double but drops the fraction, so the coordinates print
                ' without decimals.
                StartX = Truncate(StartX)
                EndX = Truncate(EndX)
                StartY = Truncate(StartY)
                EndY = Truncate(EndY)

                ' The path id is the link row i; the label pass refers to it as "#i". The path
                ' runs from the end node to the start node, so text set along it runs in that
                ' direction.
                ligne_as_string = "<path id=""" & i & """ d="
                ligne_as_string = ligne_as_string & """M " & EndX & "," & EndY
                ligne_as_string = ligne_as_string & " L " & StartX & "," & StartY & """"
                ' The stroke width is truncated here, so a half-width of 3.7 gives 7px.
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & """ stroke-linecap=""" & "butt" & """/>"
                essai_wsr.WriteLine(ligne_as_string)
            End If
        Next

        ' Second pass: a flow label for each open link with positive flow, written after all
        ' strokes so that it is painted over them.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                If debits_uvp_link(scenario_i, 0, i) > 0 Then
                    ' Same half-width as in the stroke pass. It is used below as the label's
                    ' vertical shift.
                    demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                    If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                    StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                    StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                    EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                    EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                    coord_x = StartX + EndX
                    coord_x = coord_x / 2
                    coord_y = StartY + EndY
                    coord_y = coord_y / 2

                    decalage_x = -EndY + StartY
                    decalage_y = -StartX + EndX
                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                    decalage_x = decalage_x / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)

                    coord_x = Truncate(coord_x + 2 * decalage_x)
                    coord_y = Truncate(coord_y + 2 * decalage_y)

                    ' Label size = 40 × (min(flow, 500) + min(length, 500)) / 1000, which ranges
                    ' from 0 to 40. For example, flow 300 and length 150 give 450, so 18 and a
                    ' 54px font; flow 800 and length 900 give 1000, so 40 and a 120px font.
                    pippox_double = debits_uvp_link(scenario_i, 0, i)
                    If pippox_double > 500 Then pippox_double = 500
                    If link_1_fixe(i).longueur_en_m > 500 Then
                        pippox_double += 500
                    Else
                        pippox_double += link_1_fixe(i).longueur_en_m
                    End If
                    pippox_double = pippox_double / 1000
                    pippox_double = 40 * pippox_double

                    taille_texte = CInt(Fix(pippox_double))
                    If taille_texte < 10 Then
                        If link_1_fixe(i).longueur_en_m > 200 Then taille_texte = 10
                    End If
                    ' A label is written only when the size is above 10, which means the capped
                    ' sum must be at least 275. For example, flow 100 and length 150 give 250,
                    ' then 10, and no label; flow 130 and length 150 give 280, then 11, and a 33px
                    ' label.
                    If taille_texte > 10 Then
                        ' The font is three times the computed size. A dy of minus the half-width
                        ' lifts the text clear of the stroke, and text-anchor middle with
                        ' startOffset 50% centres it on the path. The text itself is the flow
                        ' truncated to an integer.
                        ligne_as_string = "<text stroke=""red"" font-size=""" & 3 * taille_texte & "px"" style=""text-anchor: middle"" dy=""" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
                        ligne_as_string = ligne_as_string & "><textPath xlink:href=""" & "#" & i & """ startOffset=""50%"">"
                        ligne_as_string = ligne_as_string & CStr(CInt(Fix(debits_uvp_link(scenario_i, 0, i))))
                        ligne_as_string = ligne_as_string & "</textPath></text>"
                        essai_wsr.WriteLine(ligne_as_string)
                    End If
                End If
            End If
        Next

        ' Node circles, by id from 1 to num_id_noeud_max, skipping nodes that do not exist or are
        ' flagged de_construction. The default is grey with r 6, "feux" gives red with r 10 and
        ' "gira" gives black with r 6. The zone test comes last, so a zone node is fuchsia with r
        ' 10 whatever its intersection type.
        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe _
             AndAlso Not Nodes(row_noeud_du_id_noeud(id)).de_construction Then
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
                ' Circles use the unshifted display position, so they sit between the two offset
                ' directions of a link pair.
                ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage & """ cy=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
                essai_wsr.WriteLine(ligne_as_string)
            End If
        Next

        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe _
                    AndAlso Not Nodes(row_noeud_du_id_noeud(id)).de_construction Then
                ' + binds tighter than &, so 10 and 20 are added to the coordinates before they
                ' become text. This places the number to the right of and below the node centre,
                ' at the fixed size taille_texte_numero_noeud.
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 _
                                & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 _
                                & """ stroke=""grey"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & CStr(id)
                ligne_as_string = ligne_as_string & "</text>"
                essai_wsr.WriteLine(ligne_as_string)
            End If
        Next

        ' Zone labels use a fixed 50px font and read "Zone j" with the zone row j. Rows that do
        ' not exist or have no node id (value 0 or less) are skipped, and each label is placed 50
        ' right and 20 below its node.
        taille_texte = 50
        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 _
                                    & """ y=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 _
                                & """ stroke=""grey"" font-size=""" & taille_texte & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j
                    ligne_as_string = ligne_as_string & "</text>"
                    essai_wsr.WriteLine(ligne_as_string)
                End If
            End If
        Next

        ' Closes the element opened by the header. Without it the file is not a complete SVG
        ' document.
        ligne_as_string = "</svg>"
        essai_wsr.WriteLine(ligne_as_string)

        ' Close flushes the buffered text and releases the file. This runs only when every step
        ' above completed without an exception.
        essai_wsr.Close()

    End Sub

    ''' <summary>
    ''' Same drawing as Dessin_svg_du_reseau_des_charges_et_cond_circ_uvp, but width, colour and
    ''' labels come from debits_tv_link(scenario_i, 0, i), so the two outputs differ only in the
    ''' flow measure shown.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_des_charges_et_cond_circ_tv(ByVal fichier As String)
        'Cette sub dessine le réseau correspondant aux charges et aux conditions de circulation

        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        If File.Exists(fichier) Then File.Delete(fichier)
        Dim essai_wsr As New StreamWriter(fichier)

        En_tete_du_fichier_svg_inkscape(essai_wsr, fichier)

        ' The legend is identical to the uvp drawing: 12 rows from 10% to 120%, 100 units apart,
        ' using the same strict thresholds as the link colours below.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
            If pipo_int_1 > 110 Then
                couleur_trait = "black"
            Else
                If pipo_int_1 > 100 Then
                    couleur_trait = "darkred"
                Else
                    If pipo_int_1 > 90 Then
                        couleur_trait = "red"
                    Else
                        If pipo_int_1 > 80 Then
                            couleur_trait = "tomato"
                        Else
                            If pipo_int_1 > 70 Then
                                couleur_trait = "orange"
                            Else
                                If pipo_int_1 > 60 Then
                                    couleur_trait = "gold"
                                Else
                                    If pipo_int_1 > 50 Then
                                        couleur_trait = "khaki"
                                    Else
                                        If pipo_int_1 > 40 Then
                                            couleur_trait = "yellow"
                                        Else
                                            If pipo_int_1 > 30 Then
                                                couleur_trait = "limegreen"
                                            Else
                                                If pipo_int_1 > 20 Then
                                                    couleur_trait = "lawngreen"
                                                Else
                                                    If pipo_int_1 > 10 Then
                                                        couleur_trait = "palegreen"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            StartX = marge_des_graphes_en_metre + 0
            EndX = marge_des_graphes_en_metre + 400
            StartY = marge_des_graphes_en_metre + (10 * pipo_int_1)
            EndY = marge_des_graphes_en_metre + (10 * pipo_int_1)
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40

            ligne_as_string = "<line" & " x1=""" & CInt(Fix(StartX)) & """" & " y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string += " x2=""" & CInt(Fix(EndX)) & """" & " y2=""" & CInt(Fix(EndY)) & """"
            ligne_as_string += " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px" & """ stroke-linecap=""" & "butt" & """/>"
            essai_wsr.WriteLine(ligne_as_string)
        Next
        'end of lignes 1 à 12 du tableau

        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' Width is tv flow × coefficient, with a floor of 1. The coefficient is the same
                ' one read from coeff_mult_largeur_trait_dbl for this scenario, so tv and uvp
                ' drawings share one scale.
                demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                couleur_trait = "gainsboro"
                pipo_double_0 = 100 * debits_tv_link(scenario_i, 0, i)
                ' Load is tv flow as a truncated percentage of capacity. For example, 550 on 1000
                ' gives 55, which is khaki, and a zero capacity ends in OverflowException from
                ' CInt.
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))
                If pipo_int_1 > 110 Then
                    couleur_trait = "black"
                Else
                    If pipo_int_1 > 100 Then
                        couleur_trait = "darkred"
                    Else
                        If pipo_int_1 > 90 Then
                            couleur_trait = "red"
                        Else
                            If pipo_int_1 > 80 Then
                                couleur_trait = "tomato"
                            Else
                                If pipo_int_1 > 70 Then
                                    couleur_trait = "orange"
                                Else
                                    If pipo_int_1 > 60 Then
                                        couleur_trait = "gold"
                                    Else
                                        If pipo_int_1 > 50 Then
                                            couleur_trait = "khaki"
                                        Else
                                            If pipo_int_1 > 40 Then
                                                couleur_trait = "yellow"
                                            Else
                                                If pipo_int_1 > 30 Then
                                                    couleur_trait = "limegreen"
                                                Else
                                                    If pipo_int_1 > 20 Then
                                                        couleur_trait = "lawngreen"
                                                    Else
                                                        If pipo_int_1 > 10 Then
                                                            couleur_trait = "palegreen"
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Connectors stay Gainsboro regardless of load, as in the uvp drawing.
                If link_1_fixe(i).est_connecteur_virtuel Then
                    couleur_trait = "Gainsboro"
                End If
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' The sideways normal is the same as in the uvp drawing: swapping the delta and
                ' negating one part turns the direction by 90°.
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                ' When both nodes share a display position the length is 0, and the unscaled
                ' normal (0,0) is kept, so the path is drawn in place with no shift.
                If longueur_du_troncon_dbl > 0 Then
                    decalage_x = decalage_x / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)
                End If
                StartX = StartX + decalage_x
                EndX = EndX + decalage_x
                StartY = StartY + decalage_y
                EndY = EndY + decalage_y

                StartX = Truncate(StartX)
                EndX = Truncate(EndX)
                StartY = Truncate(StartY)
                EndY = Truncate(EndY)

                ' The id must stay equal to the link row i, because the textPath elements below
                ' refer to "#i".
                ligne_as_string = "<path id=""" & i & """ d="
                ligne_as_string = ligne_as_string & """M " & EndX & "," & EndY
                ligne_as_string = ligne_as_string & " L " & StartX & "," & StartY & """"
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & """ stroke-linecap=""" & "butt" & """/>"
                essai_wsr.WriteLine(ligne_as_string)
            End If
        Next

        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Links with zero tv flow get a stroke but no label.
                If debits_tv_link(scenario_i, 0, i) > 0 Then
                    demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                    If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                    StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                    StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                    EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                    EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                    coord_x = StartX + EndX
                    coord_x = coord_x / 2
                    coord_y = StartY + EndY
                    coord_y = coord_y / 2

                    decalage_x = -EndY + StartY
                    decalage_y = -StartX + EndX
                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                    decalage_x = decalage_x / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl * (demi_largeur_trait_dbl + 1)

                    coord_x = Truncate(coord_x + 2 * decalage_x)
                    coord_y = Truncate(coord_y + 2 * decalage_y)

                    ' Same size rule as the uvp drawing, with tv flow capped at 500 plus length
                    ' capped at 500. For example, flow 200 and length 500 give 700, so 28 and an
                    ' 84px font.
                    pippox_double = debits_tv_link(scenario_i, 0, i)
                    If pippox_double > 500 Then pippox_double = 500
                    If link_1_fixe(i).longueur_en_m > 500 Then
                        pippox_double += 500
                    Else
                        pippox_double += link_1_fixe(i).longueur_en_m
                    End If
                    pippox_double = pippox_double / 1000
                    pippox_double = 40 * pippox_double

                    taille_texte = CInt(Fix(pippox_double))
                    If taille_texte < 10 Then
                        If link_1_fixe(i).longueur_en_m > 200 Then taille_texte = 10
                    End If
                    ' As before, the label is written only for sizes above 10, and its text is the
                    ' tv flow truncated to an integer.
                    If taille_texte > 10 Then
                        ligne_as_string = "<text stroke=""red"" font-size=""" & 3 * taille_texte & "px"" style=""text-anchor: middle"" dy=""" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
                        ligne_as_string = ligne_as_string & "><textPath xlink:href=""" & "#" & i & """ startOffset=""50%"">"
                        ligne_as_string = ligne_as_string & CStr(CInt(Fix(debits_tv_link(scenario_i, 0, i))))
                        ligne_as_string = ligne_as_string & "</textPath></text>"
                        essai_wsr.WriteLine(ligne_as_string)
                    End If
                End If
            End If
        Next

        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe _
             AndAlso Not Nodes(row_noeud_du_id_noeud(id)).de_construction Then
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
                ' Checked last, so a zone node is drawn fuchsia with r 10 even if it is also
                ' "feux" or "gira".
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "fuchsia"
                End If
                ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage & """ cy=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
                essai_wsr.WriteLine(ligne_as_string)
            End If
        Next

        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe _
                    AndAlso Not Nodes(row_noeud_du_id_noeud(id)).de_construction Then
                ' Node numbers: + is evaluated before &, so the text sits 10 right and 20 below
                ' the unshifted node position.
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 _
                                & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 _
                                & """ stroke=""grey"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & CStr(id)
                ligne_as_string = ligne_as_string & "</text>"
                essai_wsr.WriteLine(ligne_as_string)
            End If
        Next

        taille_texte = 50
        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                ' Zone rows without a node id are skipped, because row_noeud_du_id_noeud needs a
                ' positive id here.
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 _
                                    & """ y=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 _
                                & """ stroke=""grey"" font-size=""" & taille_texte & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j
                    ligne_as_string = ligne_as_string & "</text>"
                    essai_wsr.WriteLine(ligne_as_string)
                End If
            End If
        Next

        ' Ends the document opened by the header.
        ligne_as_string = "</svg>"
        essai_wsr.WriteLine(ligne_as_string)

        ' Releases the file and writes any text still buffered in the writer.
        essai_wsr.Close()

    End Sub
#End Region 'Dessin_des_reseaux
End Class
