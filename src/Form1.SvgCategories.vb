' Writes the road network as an SVG drawing, in two variants that follow the same pipeline: delete
' any existing target file, open a StreamWriter, emit the header, append elements in painting
' order, and close with '</svg>'. Links are drawn as thick lines shifted sideways off the
' node-to-node axis, then labelled with their category. Nodes are then drawn as squares on top of
' them, followed by node numbers and zone names. The first variant adds a background grid and
' sizes links by priority; the second sizes links by capacity and colours them by category. Both
' read the network for the current scenario_i from form-level arrays and use form fields such as
' StartX, decalage_x and ligne_as_string as scratch values, which each loop overwrites before use.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Drawing.Printing


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Déclaration des variables globales"





#End Region


    ''' <summary>
    ''' Draws the grid, links, category labels, nodes, node numbers and zone names into fichier;
    ''' link width depends on priority, and links closed to traffic are drawn in orange.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_avec_categories_des_noeuds_et_troncons_et_grille(ByVal fichier As String)

        ' Removes any previous drawing so the file holds only this run's output.
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim ecriture As New StreamWriter(fichier)
        ' The Finally block closes the writer even if a step throws; in that case the file ends
        ' without its closing tag.
        Try
        ' Called first so that every element written below follows the header, inside the one
        ' document that the '</svg>' line at the end closes.
        En_tete_du_fichier_svg_inkscape(ecriture, fichier)

        ' grille fine horizontale
        ordonnee_ligne = 0
        ' Do...Loop While tests after writing, so the line at ordinate 0 is written even when
        ' cadre_reseau_y2_positif is below 0. Lines run every 100 units: with a frame height of
        ' 250, rows are written at 0, 100 and 200.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & cadre_reseau_x1_egal_0 & """ y1=""" & ordonnee_ligne & """"
            ligne_as_string = ligne_as_string & " x2=""" & cadre_reseau_x2_positif & """ y2=""" & ordonnee_ligne & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            ecriture.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 100
        Loop While ordonnee_ligne <= cadre_reseau_y2_positif

        ' grille fine verticale
        abscisse_ligne = 0
        ' Vertical fine lines every 100 units span the full frame height, from
        ' cadre_reseau_y1_egal_0 to cadre_reseau_y2_positif.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & abscisse_ligne & """ y1=""" & cadre_reseau_y1_egal_0 & """"
            ligne_as_string = ligne_as_string & " x2=""" & abscisse_ligne & """ y2=""" & cadre_reseau_y2_positif & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            ecriture.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 100
        Loop While abscisse_ligne <= cadre_reseau_x2_positif

        ' grille épaisse horizontale
        ordonnee_ligne = 0
        ' Thick lines every 500 units are written after the fine grid, so at multiples of 500 they
        ' paint over the fine lines already there.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & cadre_reseau_x1_egal_0 & """ y1=""" & ordonnee_ligne & """"
            ligne_as_string = ligne_as_string & " x2=""" & cadre_reseau_x2_positif & """ y2=""" & ordonnee_ligne & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            ecriture.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 500
        Loop While ordonnee_ligne <= cadre_reseau_y2_positif

        ' grille épaisse verticale
        abscisse_ligne = 0
        ' Thick vertical lines follow the same 500-unit step and are also drawn over the fine
        ' vertical lines.
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & abscisse_ligne & """ y1=""" & cadre_reseau_y1_egal_0 & """"
            ligne_as_string = ligne_as_string & " x2=""" & abscisse_ligne & """ y2=""" & cadre_reseau_y2_positif & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            ecriture.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 500
        Loop While abscisse_ligne <= cadre_reseau_x2_positif

        ' tronçons
        For i = 1 To row_max_link_dont_connecteurs
            ' Half width defaults to 15 and is raised to 20 for priority 2; priority 1 keeps 15. A
            ' link closed to traffic is forced back to 15 and coloured orange whatever its
            ' priority, because that test comes last.
            demi_largeur_trait_dbl = 15
            couleur_trait = "grey"
            If link_2_suite(scenario_i, i).priority = 2 Then
                demi_largeur_trait_dbl = 20
            End If
            If link_2_suite(scenario_i, i).priority = 1 Then
                demi_largeur_trait_dbl = 15
            End If
            If Not link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                couleur_trait = "orange"
                demi_largeur_trait_dbl = 15
            End If

            ' End points are the display coordinates of the link's start and end nodes, reached
            ' through the node's id and row_noeud_du_id_noeud.
            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            ' (StartY-EndY, EndX-StartX) is the link direction turned by a right angle. Dividing
            ' by its length and scaling by half width plus 1 gives a sideways shift that puts the
            ' line's near edge one unit off the axis. Example: start (0,0), end (100,0) and half
            ' width 15 give (0,100), length 100, and shift (0,16).
            decalage_x = -EndY + StartY
            decalage_y = -StartX + EndX
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= demi_largeur_trait_dbl + 1
            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= demi_largeur_trait_dbl + 1

            ' Shifting both ends moves the whole line parallel to its axis. A link running the
            ' opposite way between the same nodes gets the opposite shift, so the two directions
            ' are drawn side by side rather than on top of each other. In the example, the line
            ' runs at y=16 with width 30 and covers y 1 to 31.
            StartX += decalage_x
            EndX += decalage_x
            StartY += decalage_y
            EndY += decalage_y

            ligne_as_string = "<line"
            ' Coordinates are truncated toward zero to whole units.
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
            ' Stroke width is the full width, twice the half width; butt caps keep the stroke from
            ' extending past the end points.
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            ecriture.WriteLine(ligne_as_string)
        Next

        ' catégories des tronçons
        taille_texte = 20
        ' Recomputes the same half width as the drawing loop so each label is offset consistently
        ' with its own line; colour is not needed here.
        For i = 1 To row_max_link_dont_connecteurs
            demi_largeur_trait_dbl = 15
            If link_2_suite(scenario_i, i).priority = 2 Then
                demi_largeur_trait_dbl = 20
            End If
            If link_2_suite(scenario_i, i).priority = 1 Then
                demi_largeur_trait_dbl = 15
            End If
            If Not link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                demi_largeur_trait_dbl = 15
            End If

            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            ' The label anchor starts at the midpoint of the unshifted link.
            coord_x = StartX + EndX
            coord_x /= 2
            coord_y = StartY + EndY
            coord_y /= 2

            decalage_x = -EndY + StartY
            decalage_y = -StartX + EndX
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= demi_largeur_trait_dbl + 1
            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= demi_largeur_trait_dbl + 1

            ' Moving by twice the line's shift places the label just beyond the far edge of the
            ' line, on its side. Example: midpoint (50,0) with shift (0,16) puts the text at
            ' (50,32).
            coord_x = Fix(coord_x + 2 * decalage_x)
            coord_y = Fix(coord_y + 2 * decalage_y)

            ligne_as_string = "<text x=""" & CInt(Fix(coord_x)) & """ y=""" & CInt(Fix(coord_y)) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"
            ' Every link is labelled here, including closed ones and those with category 0, unlike
            ' in the second drawing method.
            ligne_as_string = ligne_as_string & link_1_fixe(i).row_category
            ligne_as_string = ligne_as_string & "</text>"
            ecriture.WriteLine(ligne_as_string)
        Next

        ' noeuds
        For id = 1 To num_id_noeud_max
            ' Ids may have gaps, so only rows flagged noeud_existe are drawn.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe Then
                ' Size and colour start as grey at 7, and each later test overrides the earlier
                ' ones. A zone node is therefore fuchsia even if it is under construction or has
                ' an intersection type, and a node under construction is orange whatever its
                ' intersection type.
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).de_construction Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "orange"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ' Scales the half width by coeff_taille_noeud/10 and rounds with CInt. A
                ' coefficient of 10 keeps sizes unchanged; 20 turns a signal node's 10 into 20,
                ' giving a 40 by 40 square.
                demi_largeur_du_noeud = CInt(coeff_taille_noeud / 10 * demi_largeur_du_noeud)

                ' x and y give the top-left corner, so subtracting the half width centres the
                ' square on the node; because nodes are written after links, they paint over the
                ' link ends.
                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' numéros des noeuds
        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe Then
                ' Node numbers sit 10 right of and 20 below the node centre, at the size held in
                ' taille_texte_numero_noeud.
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & """ stroke=""black"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' zones
        taille_texte = 50
        ' Only zones that exist and have a positive node id are labelled, since that id is used to
        ' find the position. The label 'Zone j' uses the zone row j, not the node id, and sits 50
        ' right of and 20 below the zone's node.
        For j = 1 To row_max_zone
            If zone_existe_row(j) AndAlso noeud_id_de_la_zone_row_zone(j) > 0 Then
                id_noeud = noeud_id_de_la_zone_row_zone(j)
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & """ y=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & """ stroke=""black"" font-size=""" & taille_texte & "px"">"
                ligne_as_string = ligne_as_string & "Zone " & j
                ligne_as_string = ligne_as_string & "</text>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' Closes the SVG document; this line is reached only when every loop above has completed.
        ligne_as_string = "</svg>"
        ecriture.WriteLine(ligne_as_string)
        Finally
            ecriture.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Draws links sized by capacity and coloured by category, then their category numbers, nodes,
    ''' node numbers and zone names, with no grid.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_avec_categorie_des_troncons(ByVal fichier As String)

        ' Reads the width multiplier for the current scenario once; both link loops below use it.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim ecriture As New StreamWriter(fichier)
        Try
        En_tete_du_fichier_svg_inkscape(ecriture, fichier)

        ' tronçons
        For i = 1 To row_max_link_dont_connecteurs
            ' Half width is capacity times the multiplier, truncated, with a minimum of 1; virtual
            ' connectors get a fixed 20. Example: capacity 1800 and multiplier 0.01 give 18, so a
            ' 36px stroke; capacity 50 gives 0.5, which truncates to 0 and is raised to 1, for a
            ' 2px stroke.
            If Not link_1_fixe(i).est_connecteur_virtuel Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            demi_largeur_trait_dbl = Fix(pippox_double)
            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            ' Gainsboro remains for closed links and for categories that match no branch, such as
            ' 0 or negative values. Open links get one colour per category from 1 to 32, and
            ' categories above 32 get Thistle.
            couleur_trait = "gainsboro"
            pipo_int_1 = link_1_fixe(i).row_category
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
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
                ElseIf pipo_int_1 = 10 Then
                    couleur_trait = "Coral"
                ElseIf pipo_int_1 = 11 Then
                    couleur_trait = "DarkBlue"
                ElseIf pipo_int_1 = 12 Then
                    couleur_trait = "DarkGoldenRod"
                ElseIf pipo_int_1 = 13 Then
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
                ElseIf pipo_int_1 = 20 Then
                    couleur_trait = "DeepPink"
                ElseIf pipo_int_1 = 21 Then
                    couleur_trait = "DeepSkyBlue"
                ElseIf pipo_int_1 = 22 Then
                    couleur_trait = "IndianRed"
                ElseIf pipo_int_1 = 23 Then
                    couleur_trait = "Indigo"
                ElseIf pipo_int_1 = 24 Then
                    couleur_trait = "Khaki"
                ElseIf pipo_int_1 = 25 Then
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

            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            ' Same perpendicular shift as in the first method, but scaled by the capacity-based
            ' half width, so wider links are pushed further off the axis while their near edge
            ' still sits one unit from it.
            decalage_x = -EndY + StartY
            decalage_y = -StartX + EndX
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= demi_largeur_trait_dbl + 1
            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= demi_largeur_trait_dbl + 1

            StartX += decalage_x
            EndX += decalage_x
            StartY += decalage_y
            EndY += decalage_y

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
            ' The width is cast to an integer so the attribute carries no decimal part.
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
            ecriture.WriteLine(ligne_as_string)
        Next

        ' catégories des tronçons
        taille_texte = 60
        ' Labels only open links with a positive category, so closed or uncategorised links, drawn
        ' in gainsboro, get no number. The text is 60 units high here, against 20 in the first
        ' method.
        For i = 1 To row_max_link_dont_connecteurs
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso link_1_fixe(i).row_category > 0 Then
                If Not link_1_fixe(i).est_connecteur_virtuel Then
                    pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                Else
                    pippox_double = 20
                End If
                ' Half width is recomputed exactly as in the drawing loop so the label lands just
                ' beyond the edge of the line it belongs to.
                demi_largeur_trait_dbl = Fix(pippox_double)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                pipo_int_2 = link_1_fixe(i).row_category

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                coord_x = StartX + EndX
                coord_x /= 2
                coord_y = StartY + EndY
                coord_y /= 2

                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                ' Offsets by twice the shift from the midpoint, as in the first method.
                coord_x = Fix(coord_x + 2 * decalage_x)
                coord_y = Fix(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=""" & CInt(Fix(coord_x)) & """ y=""" & CInt(Fix(coord_y)) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"
                ligne_as_string = ligne_as_string & pipo_int_2
                ligne_as_string = ligne_as_string & "</text>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' noeuds
        For id = 1 To num_id_noeud_max
            ' Node squares here are not scaled by coeff_taille_noeud, and nodes under construction
            ' are not singled out. A signal node has half width 8 here against 10 in the first
            ' method, and a zone node still overrides its intersection type.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe Then
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ' Draws a square centred on the node and painted over the link ends.
                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' numéros des noeuds
        For id = 1 To num_id_noeud_max
            ' Node numbers use the same placement and size as in the first method.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe Then
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & """ stroke=""black"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' zones
        taille_texte = 50
        ' Zone labels follow the same rule as in the first method: 50 right of and 20 below the
        ' zone's node, for existing zones with a positive node id only.
        For j = 1 To row_max_zone
            If zone_existe_row(j) AndAlso noeud_id_de_la_zone_row_zone(j) > 0 Then
                id_noeud = noeud_id_de_la_zone_row_zone(j)
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & """ y=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & """ stroke=""black"" font-size=""" & taille_texte & "px"">"
                ligne_as_string = ligne_as_string & "Zone " & j
                ligne_as_string = ligne_as_string & "</text>"
                ecriture.WriteLine(ligne_as_string)
            End If
        Next

        ' The closing tag is written only after all elements; if something fails earlier, the
        ' Finally block still closes the writer.
        ligne_as_string = "</svg>"
        ecriture.WriteLine(ligne_as_string)
        Finally
            ecriture.Close()
        End Try

    End Sub

End Class
