' Writes two SVG drawings of the road network to a file: one shows the current scenario's open
' links in silver with the flows of the layer chosen by arbo overlaid in red and labelled, and the
' other compares the current scenario's total flows against scenario 1 using a coloured difference
' scale, a legend and text laid along each link. Each method deletes any existing file, writes the
' header through En_tete_du_fichier_svg_inkscape, and then emits elements in paint order (links,
' then labels, then nodes) so that later elements cover earlier ones, before closing the root tag.
' Link geometry comes from the departure and arrival nodes, shifted sideways by the line's
' half-width plus one so the two directions of a road sit side by side. Coordinates, widths and
' colours are held in variables declared outside these methods, and each drawing step overwrites
' them.
Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Draws the current scenario with the layer selected by arbo: debits_uvp_link(scenario_i, 0,
    ''' i) gives the total flow used for the background lines, debits_uvp_link(scenario_i, arbo, i)
    ''' gives the layer's flow drawn in red, and row_link_de_l_arbo(arbo) names the one link
    ''' highlighted in purple.
    ''' </summary>
    Sub Dessin_svg_du_reseau_et_de_l_arborescence(ByVal fichier As String, ByVal arbo As Integer)
        ' The doubled factor is stored in coeff_largeur_trait_troncons_dbl and drives every width
        ' in this method; the difference drawing below uses the undoubled factor, so the same flow
        ' gives lines half as wide there.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i) * 2 'arbitraire car sinon c'est trop fin et l'affichage des textes est tout petit
        ' ouverture du fichier en écriture
        If System.IO.File.Exists(fichier) Then
            System.IO.File.Delete(fichier)
        End If
        ' The writer is opened before the Try, so a failure to open the file propagates without
        ' reaching Finally; once it is open, Finally closes it even if a later step throws,
        ' leaving what was written so far without the closing svg tag.
        Dim sw As New System.IO.StreamWriter(fichier)
        Try
        ' ecriture de l'en tête
        En_tete_du_fichier_svg_inkscape(sw, fichier)
        ' déssiner les links en circulation 1 sens simple 
        For i = 1 To row_max_link_dont_connecteurs

            ' Only links open to traffic in the current scenario get a background line; closed
            ' links leave no trace.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' The half-width scales with total flow, and the floor of 1 keeps empty or light
                ' links visible: a flow of 0.2 with a factor of 2 gives 0.4, which is raised to 1,
                ' giving a 2px stroke.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                pipo_double_0 = 100.0# * debits_uvp_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

                couleur_trait = "silver"

                ' Each endpoint is reached by taking the node's id and looking it up again through
                ' row_noeud_du_id_noeud, so the drawing uses whatever row that table currently
                ' maps the id to.
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' calcul du décalage vers la droite
                decalage_x = -EndY + StartY
                ' Together with the line above, this rotates the link direction a quarter turn: a
                ' link from (0,0) to (100,0) gives the vector (0,100), which points down the
                ' screen in SVG's downward y axis, that is, to the right of travel.
                decalage_y = -StartX + EndX


                ' A link whose two nodes share display coordinates has length zero here; the
                ' divisions below then give NaN, and the integer conversion used when writing the
                ' line throws.
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                ' Scaling the unit vector by half-width + 1 moves the centre line just over half a
                ' stroke off the node-to-node axis, so the opposite direction, shifted the other
                ' way, does not overlap. For example, from (0,0) to (100,0) with half-width 4 the
                ' offset is (0,5) and the line runs from (0,5) to (100,5).
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                StartX += decalage_x
                EndX += decalage_x
                StartY += decalage_y
                EndY += decalage_y

                ligne_as_string = "<line"
                ' Coordinates are cut toward zero with Fix before writing, so 12.9 is written as
                ' 12 and -3.7 as -3.
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
                ' Butt caps end the stroke exactly at the shifted endpoints; the stroke width is
                ' twice the half-width cut to an integer, so a half-width of 2.6 gives 5px.
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2.0# * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                sw.WriteLine(ligne_as_string)


            End If


        Next i

        ' This second pass is written after every silver line, so the red lines are painted on
        ' top; they use the same offset rule, but their width comes from the arbo layer's flow
        ' instead of the total.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then


                ' Links with zero or negative flow in the arbo layer are skipped, so only that
                ' layer's links appear in red.
                If debits_uvp_link(scenario_i, arbo, i) > 0 Then ' on trace 
                    demi_largeur_trait_dbl = debits_uvp_link(scenario_i, arbo, i) * coeff_largeur_trait_troncons_dbl
                    If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                    couleur_trait = "red"
                    StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                    StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                    EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                    EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                    ' calcul du décalage vers la droite
                    decalage_x = -EndY + StartY
                    decalage_y = -StartX + EndX

                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                    StartX += decalage_x
                    EndX += decalage_x
                    StartY += decalage_y
                    EndY += decalage_y
                    StartX = Math.Truncate(StartX)
                    EndX = Math.Truncate(EndX)
                    StartY = Math.Truncate(StartY)
                    EndY = Math.Truncate(EndY)

                    ligne_as_string = "<line"
                    ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
                    ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
                    ' The link recorded for this arbo in row_link_de_l_arbo is drawn purple
                    ' instead of red at the same width, which singles it out among the layer's
                    ' links.
                    If row_link_de_l_arbo(arbo) = i Then
                        ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & "purple" & """ stroke-width=""" & CInt(Fix(2.0# * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                    Else
                        ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2.0# * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                    End If
                    sw.WriteLine(ligne_as_string)


                End If

            End If


        Next i

        ' Labels in this method use a fixed 20px size, whereas the difference drawing recomputes
        ' taille_texte for each link.
        taille_texte = 20

        ' écrire les textes des débits uvp
        For i = 1 To row_max_link_dont_connecteurs
            ' The third pass labels exactly the links drawn in red, with their arbo flow, and
            ' comes after all lines so no line covers the text.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                If debits_uvp_link(scenario_i, arbo, i) > 0 Then ' on trace 
                    demi_largeur_trait_dbl = debits_uvp_link(scenario_i, arbo, i) * coeff_largeur_trait_troncons_dbl
                    If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                    StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                    StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                    EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                    EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                    ' The label anchor starts at the link's midpoint: nodes at (0,0) and (100,0)
                    ' give (50,0).
                    coord_x = StartX + EndX
                    coord_x = coord_x / 2.0#
                    coord_y = StartY + EndY
                    coord_y = coord_y / 2.0#

                    ' calcul du décalage vers la droite
                    decalage_x = -EndY + StartY
                    decalage_y = -StartX + EndX

                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                    decalage_x = decalage_x / longueur_du_troncon_dbl
                    decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                    decalage_y = decalage_y / longueur_du_troncon_dbl
                    decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                    ' Doubling the offset places the text beyond the red line on the same side:
                    ' with half-width 4 the line sits 5 units off the axis and the anchor 10 units
                    ' off, for example at (50,10).
                    coord_x = coord_x + (2 * decalage_x)
                    coord_y = coord_y + (2 * decalage_y)
                    coord_x = Math.Truncate(coord_x)
                    coord_y = Math.Truncate(coord_y)

                    ligne_as_string = "<text x=""" & CInt(Fix(coord_x)) & """ y=""" & CInt(Fix(coord_y)) & """ stroke=""" & "red" & """ font-size=""" & taille_texte & "px"">"
                    ' The flow is cut to an integer, so 12.8 is shown as 12.
                    ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, arbo, i)))
                    ligne_as_string = ligne_as_string & "</text>"
                    sw.WriteLine(ligne_as_string)
                End If
            End If
        Next i

        ' dessin des noeuds
        For id = 1 To num_id_noeud_max

            ' Nodes are visited by id through row_noeud_du_id_noeud; ids whose node does not exist
            ' or is flagged de_construction get no square.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Nodes(row_noeud_du_id_noeud(id)).de_construction = False Then

                ' Later tests override earlier ones, so a zone node that is also typed feux or
                ' gira takes the intersection's size and colour; only a plain zone keeps the
                ' 5-unit grey square.
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "grey"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If

                ' The square is centred on the node: half-width 8 at (100,200) gives a 16×16 rect
                ' at x=92, y=192. Node coordinates are written as they are, without the Fix
                ' applied to link coordinates.
                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                sw.WriteLine(ligne_as_string)
            End If

        Next id


        ' Nodes come last, so their squares cover the ends of the links; the closing root tag is
        ' written only if every pass completes.
        ligne_as_string = "</svg>"
        sw.WriteLine(ligne_as_string)

        'fermeture du fichier
        Finally
        sw.Close()
        End Try


    End Sub ' fin de dessin_svg_du_reseaU_et_de_l_arborescence

    ''' <summary>
    ''' Compares the current scenario scenario_i with scenario 1, which serves as the reference,
    ''' using the total layer (index 0) of debits_uvp_link; a positive difference means more flow in
    ''' scenario_i than in scenario 1.
    ''' </summary>
    Sub Dessin_svg_du_reseau_diff_charges(ByVal fichier As String)
        ' ouverture du fichier en écriture
        If System.IO.File.Exists(fichier) Then
            System.IO.File.Delete(fichier)
        End If
        Dim sw As New System.IO.StreamWriter(fichier)
        Try

        ' ecriture de l'en tête
        En_tete_du_fichier_svg_inkscape(sw, fichier)

        ' déssiner les links en circulation 1 sens simple 
        For i = 1 To row_max_link_dont_connecteurs

            ' The silver background shows the reference network: links open in scenario 1, with
            ' widths from scenario 1's flow times the current scenario's undoubled factor.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                demi_largeur_trait_dbl = debits_uvp_link(1, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                couleur_trait = "silver"

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' calcul du décalage vers la droite
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                StartX += decalage_x
                EndX += decalage_x
                StartY += decalage_y
                EndY += decalage_y

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2.0# * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                sw.WriteLine(ligne_as_string)
            End If

        Next i


        '' déssiner une légende
        pipo_int_1 = 0
        ' The legend is 12 horizontal bars, each 400 units long starting at the margin, placed at
        ' margin + 100, 200 … 1200; pipo_int_1 runs 10, 20 … 120 and picks each colour by
        ' threshold, so 10 is gainsboro (no branch matches), 50 is yellow and 120 is black.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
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
            StartY = marge_des_graphes_en_metre + (10 * pipo_int_1)
            EndY = marge_des_graphes_en_metre + (10 * pipo_int_1)

            ' Every bar has the fixed width 2 × demi_largeur_trait_legende_40, written without
            ' Fix, so a fractional value appears as is.
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            sw.WriteLine(ligne_as_string)
        Next i


        '' déssiner les links en circulation 2 sens simples sur un seul
        ' le sens par rapport à la charge 1 est pris en compte , link 1 et i, le sens de i en fonction de 1

        For i = 1 To row_max_link_dont_connecteurs
            ' Only links closed in both scenarios are left out.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Or link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then ' ici on traite les 3 cas ou dans au moins un des réseau est ouvert à la circul
                ' The width follows the size of the change regardless of its sign, with a floor of
                ' 1: a drop of 30 with factor 0.1 gives a half-width of 3, and a change of 4 gives
                ' 0.4, which is raised to 1.
                demi_largeur_trait_dbl = Math.Abs((debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) * coeff_mult_largeur_trait_dbl(scenario_i))
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                pipo_int_1 = debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)

                ' The chain below covers every number, so this initial blue is always replaced:
                ' rises above 50 go from yellow to darkred in steps of 100, changes within ±50 are
                ' gainsboro, and falls go from palegreen to limegreen. For example, +300 gives
                ' orange, -120 gives palegreen and -400 gives limegreen.
                couleur_trait = "blue"
                If pipo_int_1 > 550 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 > 450 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 > 350 Then
                    couleur_trait = "tomato"
                ElseIf pipo_int_1 > 250 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 > 150 Then
                    couleur_trait = "gold"
                ElseIf pipo_int_1 > 50 Then
                    couleur_trait = "yellow"
                ElseIf pipo_int_1 > -50 Then
                    couleur_trait = "gainsboro"
                ElseIf pipo_int_1 > -150 Then
                    couleur_trait = "palegreen"
                ElseIf pipo_int_1 > -250 Then
                    couleur_trait = "lawngreen"
                ElseIf pipo_int_1 <= -250 Then
                    couleur_trait = "limegreen"
                End If

                ' gestion des cas où l'un est ouvert dans le sens principal et l'autre non
                If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then couleur_trait = "royalblue" ' il est ouvert initial et pas ouvert pour ce scenario donc il est fermé
                ' Both overrides run after the scale, so a link whose open state differs between
                ' the two scenarios takes their colour whatever its flow change.
                If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False And link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then couleur_trait = "blue" ' il est fermé initial et il est ouvert donc ouverture

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' calcul du décalage vers la droite
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                StartX += decalage_x
                EndX += decalage_x
                StartY += decalage_y
                EndY += decalage_y

                ' Truncation is needed here because these values go straight into the path data
                ' without the Fix used on line attributes.
                StartX = Math.Truncate(StartX)
                EndX = Math.Truncate(EndX)
                StartY = Math.Truncate(StartY)
                EndY = Math.Truncate(EndY)

                ' Each link becomes a path whose id is its row i, so the label pass can attach
                ' text to it through textPath. The path runs from the shifted arrival point to the
                ' shifted departure point, and text placed on it follows that direction.
                ligne_as_string = "<path id=""" & i & """ d="
                ligne_as_string = ligne_as_string & """M " & EndX & "," & EndY
                ligne_as_string = ligne_as_string & " L " & StartX & "," & StartY & """"
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                sw.WriteLine(ligne_as_string)


            End If

        Next i

        ' Labels are attempted only for links open in scenario 1, which is a subset of the links
        ' given a path above, so every href #i refers to a path already written.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' The half-width is recomputed as in the path pass; below, it sets the negative dy
                ' that lifts the label off the stroke.
                demi_largeur_trait_dbl = Math.Abs((debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) * coeff_mult_largeur_trait_dbl(scenario_i))
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                coord_x = StartX + EndX
                coord_x = coord_x / 2.0#
                coord_y = StartY + EndY
                coord_y = coord_y / 2.0#

                ' calcul du décalage vers la droite
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                coord_x = coord_x + (2 * decalage_x)
                coord_y = coord_y + (2 * decalage_y)
                coord_x = Math.Truncate(coord_x)
                coord_y = Math.Truncate(coord_y)

                ' Font size grows with both the change and the link length, each capped at 500:
                ' Fix(40 × (min(|diff|,500) + min(length,500)) / 1000). A change of 200 on a 300 m
                ' link gives 20, written as 3 × 20 = 60px; a change of 50 on a 50 m link gives 4
                ' and no label.
                pippox_double = 0
                If Math.Abs(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) > 500 Then
                    pippox_double = 500
                Else
                    pippox_double = Math.Abs(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i))
                End If
                If link_1_fixe(i).longueur_en_m > 500 Then
                    pippox_double += 500
                Else
                    pippox_double += link_1_fixe(i).longueur_en_m
                End If

                pippox_double = pippox_double / 1000.0
                pippox_double = 4 * 10 * pippox_double

                taille_texte = CInt(Fix(pippox_double))

                ' A label is written only when the size exceeds 6, which means the capped sum
                ' reaches at least 175; the largest size is 40, giving 120px.
                If taille_texte > 6 Then
                    ' text-anchor middle together with startOffset 50% centres the label along the
                    ' path, and the value shown is the signed difference cut to an integer, so a
                    ' fall reads as a negative number.
                    ligne_as_string = "<text stroke=""" & "red" & """ font-size=""" & 3 * taille_texte & "px"" style=""text-anchor: middle"" dy=""-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
                    ligne_as_string = ligne_as_string & "><textPath xlink:href=""#" & i & """ startOffset=""50%"">"
                    ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)))
                    ligne_as_string = ligne_as_string & "</textPath></text>"
                    sw.WriteLine(ligne_as_string)

                End If

            End If


        Next i

        ' dessin des noeuds
        For id = 1 To num_id_noeud_max

            ' Unlike the first drawing, the zone test comes last here, so every zone node is a
            ' fuchsia 6-unit square even if it is typed feux or gira.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Nodes(row_noeud_du_id_noeud(id)).de_construction = False Then

                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If

                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If

                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                sw.WriteLine(ligne_as_string)
            End If

        Next id

        ' ecriture des étiquettes, ici numéro de noeud sous le noeud
        For id = 1 To num_id_noeud_max
            ' Node ids are written 10 units right of and 20 below the node centre, in grey at
            ' taille_texte_numero_noeud, and they come after the squares so they stay visible.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Nodes(row_noeud_du_id_noeud(id)).de_construction = False Then

                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 ' descendre le numéro de noeud un peu en dessous 
                ligne_as_string = ligne_as_string & """ stroke=""" & "grey" & """ font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)
            End If

        Next id

        ' ecriture des étiquettes, ici les zones
        taille_texte = 50
        ' Zone labels overwrite taille_texte with a fixed 50px; zones flagged as not existing, or
        ' without a positive node id in noeud_id_de_la_zone_row_zone, get no label.
        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ' "Zone j" is placed 50 units right of and 20 below its node, further right
                    ' than the node id written at +10 on the same baseline.
                    ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & """ y=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 ' descendre le numéro de noeud un peu en dessous 
                    ligne_as_string = ligne_as_string & """ stroke=""" & "grey" & """ font-size=""" & taille_texte & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j
                    ligne_as_string = ligne_as_string & "</text>"
                    sw.WriteLine(ligne_as_string)

                End If
            End If
        Next j


        ' As in the first drawing, this tag is reached only if every pass completes, and Finally
        ' still closes the writer when one fails.
        ligne_as_string = "</svg>"
        sw.WriteLine(ligne_as_string)

        'fermeture du fichier
        Finally
        sw.Close()
        End Try

    End Sub ' fin de dessin_svg_du_reseaU_charges

End Class
