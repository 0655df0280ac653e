' Builds a wireframe SVG of the road network for the current scenario and computes travel times to
' and from one node. All methods share form-level state in the partial class: link arrays indexed
' by link row, Nodes indexed by node row, and scenario_i to pick the scenario. The drawing reads
' the width coefficient that Calcul_base_largeur_traits_pour_svg stores for scenario_i, so that
' routine has to run first for the scenario. The isochrone routine fills one value per node:
' positive for times from noeud_isochrone and negative for times towards it. A fatal-error helper
' shows a message and ends the application.
Imports System.IO
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Variables globales"




#End Region

#Region "Pour tous les veh"

    ''' <summary>
    ''' Shows the message, then the End statement stops the whole application at once, so no code
    ''' after a call to this routine ever runs.
    ''' </summary>
    Public Sub Proc_warning_critical_and_termination(ByVal my_local_message As String)
        MsgBox("CRITICAL WARNING - " + my_local_message)
        End
    End Sub

    ''' <summary>
    ''' Sets the scale that turns a link capacity into a stroke width, so the busiest real link gets
    ''' a width that grows with the size of the network. Virtual connectors are left out of the
    ''' maximum.
    ''' </summary>
    Public Sub Calcul_base_largeur_traits_pour_svg()
        capacite_max_link = 0
        For i = 1 To row_max_link_dont_connecteurs
            If Not (link_1_fixe(i).est_connecteur_virtuel) Then
                If link_1_fixe(i).capacity > capacite_max_link Then
                    capacite_max_link = link_1_fixe(i).capacity
                End If
            End If
        Next

        pipo_double_0 = 60D
        ' Worked example: amplitudes 1000 and 4000 give a square root of 2000. Then 60 * 2000 =
        ' 120000, divided by a maximum capacity of 2000 gives 60, and divided by 10000 gives 0.006
        ' for this scenario.
        pipo_double_0 *= Sqrt(CDbl(amplitude_x_reseau) * CDbl(amplitude_y_reseau))
        pipo_double_0 /= capacite_max_link
        pipo_double_0 /= 10000.0D
        coeff_mult_largeur_trait_dbl(scenario_i) = pipo_double_0
    End Sub

    ''' <summary>
    ''' Fills cout_tps_pour_isochrone_atteinte_du_row_noeud by repeated relaxation over all links,
    ''' in the manner of Bellman-Ford. A value of 0 means unreached, and the isochrone node itself
    ''' stays at 0.
    ''' </summary>
    Public Sub Calcul_isochrones_a_terminer()
        For row_i_noeud = 1 To row_max_noeud
            cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) = 0.0D
        Next

        ' loop_i counts passes, and loop_max keeps the largest pass count seen. Each loop runs
        ' longueur_max_chemin_en_links_sans_correspondance_sans_effet + 1 passes, so with a value
        ' of 3 it runs passes 1 to 4.
        loop_i = 0

        Do
            loop_i += 1
            If loop_max < loop_i Then
                loop_max = loop_i
            End If

            ' Forward pass: times from noeud_isochrone. After k passes, every node that a path of
            ' k open links or fewer can reach holds its shortest time.
            For i = 1 To row_max_link_dont_connecteurs
                If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                    ' A link spreads time only from a reached start node, or from the isochrone
                    ' node itself. Links into the isochrone node, and links with zero time, are
                    ' skipped. This keeps every reached value above zero, so 0 can keep meaning
                    ' unreached.
                    If (cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) > 0.0D _
                            Or noeud_row_depart_du_row_link(i) = noeud_isochrone) _
                            AndAlso noeud_row_arrivee_du_row_link(i) <> noeud_isochrone _
                            AndAlso link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s > 0.0D Then
                        pipo_double_0 = cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i))
                        pipo_double_0 += link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
                        ' Keeps the smaller time. For example, with A as the isochrone node, A→B
                        ' at 30 s and B→C at 45 s give B = 30 and C = 75, unless some other route
                        ' reaches C in less.
                        If cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) = 0.0 _
                                Or cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) > pipo_double_0 Then
                            cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) = pipo_double_0
                        End If
                    End If
                End If
            Next

            ' The generalised-cost routine is called once per forward pass. The backward pass
            ' below does not call it.
            Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours_ancien_depend_du_type()

        Loop Until loop_i > longueur_max_chemin_en_links_sans_correspondance_sans_effet

        ' Backward pass: times towards noeud_isochrone, stored as negative values. A node that
        ' reaches the isochrone node in 40 s gets -40.
        loop_i = 0
        Do
            loop_i += 1
            If loop_max < loop_i Then
                loop_max = loop_i
            End If
            For i = 1 To row_max_link_dont_connecteurs
                If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                    ' Only a negative end value, or the isochrone node itself, spreads backward.
                    ' End nodes holding a positive forward time are never used as a source here.
                    If (cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) < 0.0D _
                            Or noeud_row_arrivee_du_row_link(i) = noeud_isochrone) _
                            AndAlso noeud_row_depart_du_row_link(i) <> noeud_isochrone _
                            AndAlso link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s > 0.0D Then
                        pipo_double_0 = cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i))
                        pipo_double_0 -= link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
                        ' The larger (less negative) value is the shorter time. A node that
                        ' already has a positive forward time is never replaced, because a
                        ' positive value is never below a negative candidate.
                        If cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) = 0.0D _
                                Or cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) < pipo_double_0 Then
                            cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) = pipo_double_0
                        End If
                    End If
                End If
            Next


        Loop Until loop_i > longueur_max_chemin_en_links_sans_correspondance_sans_effet

    End Sub

    ''' <summary>
    ''' Writes the SVG in painting order: grid, link bands, link labels, node squares, node numbers,
    ''' then zone names. Elements written later are drawn on top of earlier ones.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_fil_de_fer(ByVal fichier As String)
        ' The stored coefficient is halved here. With 0.006 stored, a link of capacity 2000 gets
        ' 2000 * 0.003 = 6.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i) / 2


        ' The file is deleted and then rewritten from scratch, so nothing from an earlier drawing
        ' is kept.
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If
        Using my_stream_writer As New StreamWriter(fichier)

        En_tete_du_fichier_svg_inkscape(my_stream_writer, fichier)

        ' Thin grid lines every 100 units. Do...Loop Until always draws the line at 0 and stops at
        ' the last multiple not above the frame edge; a height of 1250 gives 13 lines, from 0 to
        ' 1200.
        ordonnee_ligne = 0 : Do
            ligne_as_string = "<line"
            ligne_as_string &= " x1=""" & cadre_reseau_x1_egal_0 & """ y1=""" & ordonnee_ligne & """"
            ligne_as_string &= " x2=""" & cadre_reseau_x2_positif & """ y2=""" & ordonnee_ligne & """"
            ligne_as_string &= " fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            my_stream_writer.WriteLine(ligne_as_string)
            ordonnee_ligne += 100
        Loop Until ordonnee_ligne > cadre_reseau_y2_positif
        abscisse_ligne = 0 : Do
            ligne_as_string = "<line"
            ligne_as_string &= " x1=""" & abscisse_ligne & """ y1=""" & cadre_reseau_y1_egal_0 & """"
            ligne_as_string &= " x2=""" & abscisse_ligne & """ y2=""" & cadre_reseau_y2_positif & """"
            ligne_as_string &= " fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            my_stream_writer.WriteLine(ligne_as_string)
            abscisse_ligne += 100
        Loop Until abscisse_ligne > cadre_reseau_x2_positif

        ' A second, thicker grid every 500 units, drawn over the thin one. For a height of 1250 it
        ' draws lines at 0, 500 and 1000.
        ordonnee_ligne = 0 : Do
            ligne_as_string = "<line"
            ligne_as_string &= " x1=""" & cadre_reseau_x1_egal_0 & """ y1=""" & ordonnee_ligne & """"
            ligne_as_string &= " x2=""" & cadre_reseau_x2_positif & """ y2=""" & ordonnee_ligne & """"
            ligne_as_string &= " fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            my_stream_writer.WriteLine(ligne_as_string)
            ordonnee_ligne += 500
        Loop Until ordonnee_ligne > cadre_reseau_y2_positif
        abscisse_ligne = 0 : Do
            ligne_as_string = "<line"
            ligne_as_string &= " x1=""" & abscisse_ligne & """ y1=""" & cadre_reseau_y1_egal_0 & """"
            ligne_as_string &= " x2=""" & abscisse_ligne & """ y2=""" & cadre_reseau_y2_positif & """"
            ligne_as_string &= " fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            my_stream_writer.WriteLine(ligne_as_string)
            abscisse_ligne += 500
        Loop Until abscisse_ligne > cadre_reseau_x2_positif


        ' One band per link, including virtual connectors. Connectors get a fixed width of 20, and
        ' closed links are drawn in orange.
        For i = 1 To row_max_link_dont_connecteurs
            If Not (link_1_fixe(i).est_connecteur_virtuel) Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20.0D
            End If

            ' Truncate drops the fractional part, and the floor of 1 keeps small-capacity links
            ' visible.
            demi_largeur_trait_dbl = Truncate(pippox_double)

            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            couleur_trait = "black"
            If Not link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                couleur_trait = "orange"
            End If

            ' The row is mapped to an id and back to a row through row_noeud_du_id_noeud before
            ' the display coordinates are read.
            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            ' This vector is the link direction turned by 90 degrees. A reverse link gets the
            ' opposite vector, so the two directions of a two-way road sit on opposite sides
            ' instead of overlapping.
            decalage_x = -EndY + StartY
            decalage_y = -StartX + EndX
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
            decalage_x /= longueur_du_troncon_dbl
            ' Scaling the unit vector to width + 1 moves the band off the centreline. For a link
            ' from (0,0) to (100,0) with width 6, the band runs from (0,7) to (100,7), and the
            ' reverse link runs at y = -7.
            decalage_x *= demi_largeur_trait_dbl + 1.0D
            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= demi_largeur_trait_dbl + 1.0D
            StartX += decalage_x
            EndX += decalage_x
            StartY += decalage_y
            EndY += decalage_y

            ' Coordinates are cut to integers with Fix, which rounds toward zero.
            ligne_as_string = "<line"
            ligne_as_string &= " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string &= " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
            ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            my_stream_writer.WriteLine(ligne_as_string)

        Next

        taille_texte = 10

        ' Repeats the width and offset calculation so that each label lands beside its own band.
        For i = 1 To row_max_link_dont_connecteurs

            If Not (link_1_fixe(i).est_connecteur_virtuel) Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20.0D
            End If

            demi_largeur_trait_dbl = Truncate(pippox_double)


            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            ' Starts from the midpoint of the link. Adding twice the offset then places the text
            ' just beyond the band, on the same side.
            coord_x = StartX + EndX : coord_x /= 2
            coord_y = StartY + EndY : coord_y /= 2

            'On va calculer un decalage pour ecrire le numero du lien sur le coté de la bande passante...
            decalage_x = -EndY + StartY
            decalage_y = -StartX + EndX

            longueur_du_troncon_dbl = decalage_x * decalage_x
            longueur_du_troncon_dbl += decalage_y * decalage_y
            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= (demi_largeur_trait_dbl + 1.0)
            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= (demi_largeur_trait_dbl + 1.0)

            ' Worked example: with width 6 the label moves 14 units to the side of the midpoint.
            ' The text written is the link's row_category.
            coord_x += 2 * decalage_x : coord_x = Truncate(coord_x)
            coord_y += 2 * decalage_y : coord_y = Truncate(coord_y)

            ligne_as_string = "<text x=""" & CInt(Fix(coord_x)) & """ y=""" & CInt(Fix(coord_y)) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"
            ligne_as_string &= link_1_fixe(i).row_category & "</text>"
            my_stream_writer.WriteLine(ligne_as_string)

        Next

        'NUMEROS DE NOEUDS
        For id = 1 To num_id_noeud_max
            ' The loop goes over ids, not rows, and only existing nodes are drawn.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe Then

                demi_largeur_du_noeud = 5

                couleur_du_noeud = "grey"

                ' The intersection type sets the colour, and any type not listed stays grey. The
                ' zone check comes last, so a zone node is always fuchsia whatever its type.
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    couleur_du_noeud = "red"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    couleur_du_noeud = "black"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    couleur_du_noeud = "lime"
                End If
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    couleur_du_noeud = "silver"
                End If

                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then
                    couleur_du_noeud = "fuchsia"
                End If

                ' The base half-size of 5 is scaled by coeff_taille_noeud / 10. A coefficient of
                ' 20 gives a 20 × 20 square centred on the node.
                demi_largeur_du_noeud = coeff_taille_noeud / 10 * demi_largeur_du_noeud

                ligne_as_string = "<rect " & "width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud _
                    & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud _
                    & """ fill=""" & couleur_du_noeud & """" & "/>"
                my_stream_writer.WriteLine(ligne_as_string)

            End If
        Next

        ' Node numbers are offset by (+4, +8) from the node centre. CInt rounds the font size to
        ' the nearest integer, with halves going to the even number.
        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe Then
                ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 4 & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 8 _
                                  & """ stroke=""black"" font-size=""" & CInt(taille_texte_numero_noeud / 3) & "px"">"
                ligne_as_string = ligne_as_string & id & "</text>"
                my_stream_writer.WriteLine(ligne_as_string)
            End If
        Next

        ' Zone labels use 50 / 3, which rounds to a font size of 17. They are placed 15 units
        ' right of the zone's node, and only zones linked to a node id above 0 are written.
        taille_texte = 50

        For j = 1 To row_max_zone
            If zone_existe_row(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 15 & """ y=""" & Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 8 _
                                    & """ stroke=""black"" font-size=""" & CInt(taille_texte / 3) & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j & "</text>"
                    my_stream_writer.WriteLine(ligne_as_string)
                End If
            End If
        Next

        'On termine le fichier svg
        ligne_as_string = "</svg>"
        my_stream_writer.WriteLine(ligne_as_string)


        ' Close flushes the closing </svg> tag to disk. The Using block then disposes the writer
        ' again, which has no further effect.
        my_stream_writer.Close()
        End Using

    End Sub

#End Region
End Class
