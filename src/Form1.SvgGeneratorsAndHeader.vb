' Writes an SVG map of the road network and its traffic-generating zones from shared Form1 state,
' and also holds two helpers: one that ends windowless Excel processes and one that counts the
' branches and links at each node. The drawing routine deletes the target file, calls the header
' routine to write the XML prolog, metadata and the still-open svg element, then appends shapes
' and finally closes the element. Shapes are written in this order: link volume lines, a colour
' legend, node squares, desire lines between zones, their flow labels, zone circles and zone
' names. Later elements paint over earlier ones. Nothing is returned; every routine reads and
' writes Form1 fields such as Nodes, the link tables and matrices_type_veh_input.
Imports System.IO
Imports System.Math


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Déclaration des variables"



    'Variables spécifiques à la création de la map de zooplan

    'Variables spécifiques à la création de la map de zooplan

#End Region 'Déclaration des variables

    ''' <summary>
    ''' Builds the whole map in one pass. Node coordinates (x_pour_affichage, y_pour_affichage) must
    ''' already be set. The width coefficient follows scenario_i, but the links are drawn from
    ''' scenario 1 and every flow comes from vehicle type 1 of matrices_type_veh_input.
    ''' </summary>
    Sub Dessin_de_chaque_generateur(ByVal fichier As String)

        ' One coefficient per scenario; it scales both link volumes and zone-to-zone flows into
        ' line half-widths.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        'repèrage des zones (générateurs)

        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                ' The sum restarts at 0 for each origin zone that exists.
                demi_largeur_du_noeud = 0
                For row_zone_arrivee = 1 To row_max_zone
                    ' Each flow is truncated with Fix before it is added, so a flow of 0.6
                    ' contributes nothing.
                    demi_largeur_du_noeud += CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)))
                Next
                ' Half-size is 10 times the square root of the summed outgoing flow. For example,
                ' flows 30, 40 and 30 give 100, so the result is 10*10 = 100.
                demi_largeur_du_noeud = CInt(Fix(10 * Sqrt(demi_largeur_du_noeud)))
                couleur_du_noeud = "fuchsia"
            End If
        Next

        'Dessin dans Inkscape

        If File.Exists(fichier) Then
            ' Any previous map at this path is removed before it is written again.
            File.Delete(fichier)
        End If

        ' The header must be written first because it opens the svg element that is closed just
        ' before the writer is released.
        Using flux_texte As New StreamWriter(fichier)

        En_tete_du_fichier_svg_inkscape(flux_texte, fichier)

        'Link avec épaisseur donnant le débit VL
        For i = 1 To row_max_link_dont_connecteurs
            ' Only links open to light and heavy vehicles in scenario 1 are drawn; closed links
            ' produce no element.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' The half-width is the link's total volume (debits_tv_link(1, 0, i)) times the
                ' coefficient, with a floor of 1. A zero-volume link is therefore still drawn 2px
                ' wide.
                demi_largeur_trait_dbl = debits_tv_link(1, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "silver"

                ' Link row to start-node row, then to that node's id, then back to a node row
                ' through row_noeud_du_id_noeud.
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage
                ' (StartY-EndY, EndX-StartX) is the link direction turned by 90 degrees. With
                ' SVG's downward y axis it points to the right of travel, so the two directions of
                ' a road sit side by side.
                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                ' The unit normal is scaled by half-width+1, which shifts the line's centre so its
                ' edge stays 1 unit off the node axis. For a link from (0,0) to (100,0) with
                ' half-width 4, the offset is (0,5) and the line runs from (0,5) to (100,5).
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                StartX = StartX + decalage_x
                EndX = EndX + decalage_x
                StartY = StartY + decalage_y
                EndY = EndY + decalage_y
                ligne_as_string = "<line"
                ' Fix truncates toward zero before CInt, so coordinates are cut rather than
                ' rounded.
                ligne_as_string = ligne_as_string + " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
                ligne_as_string = ligne_as_string + " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
                ' The stroke width is twice the half-width, truncated; half-width 2.7 gives 5px. A
                ' butt cap makes the line stop exactly at the shifted end points.
                ligne_as_string = ligne_as_string + " fill=""none"" stroke=""" + couleur_trait + """ stroke-width=""" + CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) + "px"" stroke-linecap=""butt""/>"
                flux_texte.WriteLine(ligne_as_string)
            End If
        Next

        'tracé d'une légende principale
        pipo_int_1 = 0
        ' Legend of 12 bars with pipo_int_1 = 10, 20, … 120. Each colour comes from the highest
        ' threshold exceeded: 10 stays gainsboro, 20 is palegreen, 100 is red, 110 is darkred and
        ' 120 is black.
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
            ' Every bar spans x from the margin to the margin+400. The bars are stacked 100 apart,
            ' from y = margin+100 down to margin+1200.
            StartX = marge_des_graphes_en_metre + 000
            EndX = marge_des_graphes_en_metre + 250 + 50 + 100
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = marge_des_graphes_en_metre + 10 * pipo_int_1
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40
            ligne_as_string = "<line"

            ligne_as_string = ligne_as_string + " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
            ligne_as_string = ligne_as_string + " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
            ' Unlike link widths, the legend width is written without truncation: 2 *
            ' demi_largeur_trait_legende_40, converted with CStr.
            ligne_as_string = ligne_as_string + " fill=""none"" stroke=""" + couleur_trait + """ stroke-width=""" + CStr(2 * demi_largeur_trait_dbl) + "px"" stroke-linecap=""butt""/>"

            flux_texte.WriteLine(ligne_as_string)
        Next
        'Fin du tracé d'une légende principale

        '  *********** création du fichier SVG pour inkscape
        For id = 1 To num_id_noeud_max
            ' Loops over node ids and maps each to a row. Ids whose node does not exist are
            ' skipped.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ' The checks override one another in order: default grey 6, signals red 10,
                ' roundabout black 6, then zone fuchsia 6. A zone node is fuchsia whatever its
                ' intersection type.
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
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If

                ' The square's side is twice the half-size, and its corner is the centre minus the
                ' half-size. A signal node at (500,300) gives a 20x20 square at (490,290).
                ligne_as_string = "<rect width=""" & CStr(2 * demi_largeur_du_noeud)
                ligne_as_string = ligne_as_string & """ height=""" & CStr(2 * demi_largeur_du_noeud) & """ "
                ligne_as_string = ligne_as_string & "x=""" & CStr(Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & """ "
                ligne_as_string = ligne_as_string & "y=""" & CStr(Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & """ "
                ligne_as_string = ligne_as_string & "fill=""" + couleur_du_noeud + """/>"
                flux_texte.WriteLine(ligne_as_string)
            End If
        Next id


        'Links de liaison reliant les générateurs (pas de largeur des links)
        'On affiche les débits VL entre deux générateurs au dessous 5 UVP sur chaque brin on met un trait de 1 pixel
        For row_zone_depart = 1 To row_max_zone
            ' Every ordered pair of existing zones is tested, so A to B and B to A are separate
            ' lines. The perpendicular shift places them side by side.
            If zone_existe_row(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row(row_zone_arrivee) = True Then
                        ' Only flows strictly above seuil_min_tracage_ligne_desir get a line.
                        If (matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) > seuil_min_tracage_ligne_desir) Then
                            ' The half-width is the absolute flow times the coefficient times 3,
                            ' with a floor of 1. A flow of 50 with coefficient 0.02 gives 3, so
                            ' the stroke is 6px.
                            demi_largeur_trait_dbl = Abs(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) * coeff_largeur_trait_troncons_dbl * 3)
                            If demi_largeur_trait_dbl < 1 Then
                                demi_largeur_trait_dbl = 1
                            End If
                            couleur_trait = "orange"
                            ' Zone row to the zone's node id, then to a node row, then to display
                            ' coordinates.
                            StartX = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage
                            StartY = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage
                            EndX = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).x_pour_affichage
                            EndY = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).y_pour_affichage
                            decalage_x = -EndY + StartY
                            decalage_y = -StartX + EndX
                            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                            decalage_x = decalage_x / longueur_du_troncon_dbl
                            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                            decalage_y = decalage_y / longueur_du_troncon_dbl
                            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                            StartX = StartX + decalage_x
                            EndX = EndX + decalage_x
                            StartY = StartY + decalage_y
                            EndY = EndY + decalage_y
                            ligne_as_string = "<line"
                            ligne_as_string = ligne_as_string + " x1=""" & CInt(Fix(StartX)) & """ y1=""" & CInt(Fix(StartY)) & """"
                            ligne_as_string = ligne_as_string + " x2=""" & CInt(Fix(EndX)) & """ y2=""" & CInt(Fix(EndY)) & """"
                            ligne_as_string = ligne_as_string + " fill=""none"" stroke=""" + couleur_trait + """ stroke-width=""" + CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) + "px"" stroke-linecap=""butt""/>"
                            flux_texte.WriteLine(ligne_as_string)
                        End If
                    End If
                Next
            End If
        Next
        '   1ère fois : ***************** écriture du texte des débits de matrice de type P1 *************
        taille_texte = 20
        ' Repeats the same filter and half-width as the desire-line loop so that each label sits
        ' beside its own line. The two loops must stay in step.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row(row_zone_arrivee) = True Then
                        If (matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) > seuil_min_tracage_ligne_desir) Then
                            demi_largeur_trait_dbl = Abs(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) * coeff_largeur_trait_troncons_dbl * 3)
                            If demi_largeur_trait_dbl < 1 Then
                                demi_largeur_trait_dbl = 1
                            End If
                            StartX = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage
                            StartY = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage
                            EndX = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).x_pour_affichage
                            EndY = Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).y_pour_affichage
                            ' Starts from the midpoint of the two zone nodes.
                            coord_x = StartX + EndX
                            coord_x = coord_x / 2
                            coord_y = StartY + EndY
                            coord_y = coord_y / 2
                            decalage_x = -EndY + StartY
                            decalage_y = -StartX + EndX
                            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                            decalage_x = decalage_x / longueur_du_troncon_dbl
                            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                            decalage_y = decalage_y / longueur_du_troncon_dbl
                            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                            ' The label sits at twice the line's offset from the axis, just beyond
                            ' the drawn line. Zones at (0,0) and (200,0) with half-width 3 give an
                            ' offset of (0,4), so the label is at (100,8).
                            coord_x = Truncate(coord_x + 2 * decalage_x)
                            coord_y = Truncate(coord_y + 2 * decalage_y)
                            ligne_as_string = "<text x=""" & CInt(coord_x) & """ y=""" & CInt(coord_y) & """ stroke=""red"" font-size=""" & CStr(taille_texte) & "px"">"
                            ' The label text is the flow truncated to an integer.
                            ligne_as_string = ligne_as_string & CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee))) & "</text>"
                            flux_texte.WriteLine(ligne_as_string)
                        End If
                    End If
                Next
            End If
        Next
        ' ********************** Fin du texte des débits de matrice de type P1 *************
        '2ème : *************************** écriture des cercles (ce serait les générateurs) ************
        For row_zone_depart = 1 To row_max_zone
            ' Circles come after lines and labels, so they cover the ends of the desire lines.
            If zone_existe_row(row_zone_depart) = True Then
                demi_largeur_du_noeud = 0.0
                ' Unlike the line loops, this sum covers every destination row, including rows
                ' with no zone and flows below the threshold.
                For row_zone_arrivee = 1 To row_max_zone
                    demi_largeur_du_noeud += CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)))
                Next
                ' Radius is 10 times the square root of the truncated row sum. A sum of 400 gives
                ' radius 200. A zone with no outgoing flow gets r="0", which SVG does not render.
                demi_largeur_du_noeud = CInt(Fix(10 * Sqrt(demi_largeur_du_noeud)))
                couleur_du_noeud = "fuchsia"
                ' The centre is the zone's node position, written with CStr and not truncated.
                ligne_as_string = "<circle cx=" & """" & CStr(Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage) & """ "
                ligne_as_string = ligne_as_string & "cy=" & """" & CStr(Nodes(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage) & """ "
                ligne_as_string = ligne_as_string & "r=" & """" & CStr(demi_largeur_du_noeud) & """ "
                ligne_as_string = ligne_as_string & "stroke=""grey"" stroke-width=""1"" " & "fill=""" + couleur_du_noeud + """/>"
                flux_texte.WriteLine(ligne_as_string)
            End If
        Next
        '3ème nommage des zones : ******************** écriture du texte pour les zones (générateurs) *************
        taille_texte = 90
        ' Names are written last, so they are painted over the circles.
        For j = 1 To Me.row_max_zone
            If zone_existe_row(j) = True Then
                ' A zone with no node id (0 or less) has no position, so it gets no name.
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ' The text is placed 50 right of and 20 below the zone's node, in grey at
                    ' 90px.
                    ligne_as_string = "<text x=""" & CStr(Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50) & """ y=""" & CStr(Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20) _
                    & """ stroke=""grey"" font-size=""" & CStr(taille_texte) & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j & "</text>"
                    flux_texte.WriteLine(ligne_as_string)
                End If
            End If
        Next

        ' ****** Fin de l'écriture *****

        'Fin du fichier SVG pour inkscape
        ligne_as_string = "</svg>"
        ' Closes the svg element that the header left open.
        flux_texte.WriteLine(ligne_as_string)

        'fermer le flux
        flux_texte.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Writes the XML prolog, the opening svg tag with its namespaces and size, then the metadata,
    ''' defs, editor view settings, title and desc. It leaves the svg element open for the caller's
    ''' shapes. The file name passed in becomes both the document name and the title.
    ''' </summary>
    Sub En_tete_du_fichier_svg_inkscape(ByVal flux_texte_var_locale As StreamWriter, ByVal mon_fich_var_locale As String)
        'Declaration svg
        ligne_as_string = "<?xml version=""1.0"" encoding=""utf-8"" standalone=""no""?>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<svg"
        ' Each attribute of the svg tag goes on its own line; the tag is only closed by the ">" at
        ' the end of the inkscape:version attribute.
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:dc=""http://purl.org/dc/elements/1.1/"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:cc=""http://creativecommons.org/ns#"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:svg=""http://www.w3.org/2000/svg"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns=""http://www.w3.org/2000/svg"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:sodipodi=""http://sodipodi.sourceforge.net/DTD/sodipodi-0.dtd"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:inkscape=""http://www.inkscape.org/namespaces/inkscape"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "version=""1.1"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' Canvas width and height are the network frame's extents (x2 - x1 and y2 - y1), written
        ' as unitless numbers in the same units as the shapes' coordinates.
        ligne_as_string = "width=""" & CStr(cadre_reseau_x2_positif - cadre_reseau_x1_egal_0) & """"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "height=""" & CStr(cadre_reseau_y2_positif - cadre_reseau_y1_egal_0) & """"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id=""svg17360"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "sodipodi:docname=""" & mon_fich_var_locale & """"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:version=""0.92.4 (5da689c313, 2019-01-14)"">"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        'metadatas
        ligne_as_string = "<metadata"
        ' The metadata block describes the document in RDF and Dublin Core terms as an SVG still
        ' image; it draws nothing.
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id = ""metadata17366"" >"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<rdf:RDF>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<cc:Work"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "rdf:about="""">"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " <dc:format>image/svg+xml</dc:format>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<dc:type"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "rdf:resource=""http://purl.org/dc/dcmitype/StillImage""/>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</cc:Work>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</rdf:RDF>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</metadata>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<defs"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id = ""defs17364"" />"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<sodipodi:namedview"
        ' The namedview holds only the editor's view state (page colour, tolerances, zoom, centre,
        ' window size and position). It draws nothing.
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "pagecolor=""#ffffff"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "bordercolor=""#666666"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "borderopacity=""1"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "objecttolerance=""10"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " gridtolerance=""10"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "guidetolerance=""10"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:pageopacity=""0"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:pageshadow=""2"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-width=""1729"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-height=""1057"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id=""namedview17362"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "showgrid=""false"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:zoom=""0.034823529"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:cx=""14850"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:cy=""12050"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-x=""-8"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " inkscape:window-y=""-8"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-maximized=""1"""
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:current-layer=""svg17360""/>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The title puts the file name inside literal double quotes; desc holds fixed placeholder
        ' text.
        ligne_as_string = "<title> """ & mon_fich_var_locale & """</title>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<desc>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "Commentaire"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</desc>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
    End Sub

    ''' <summary>
    ''' Lists every process named Excel and kills those whose main window title is empty, meaning
    ''' instances with no titled window. Instances showing a workbook window keep running.
    ''' </summary>
    Sub Kill_kill_excel()
        'on ferme Excel s'il n'y a pas de fichier source excel déjà ouvert 
        Dim processes() As Process = Process.GetProcessesByName("Excel")
        For Each p As Process In processes
            If Len(p.MainWindowTitle) = 0 Then p.Kill()
        Next
    End Sub

    ''' <summary>
    ''' Has two independent parts. The first counts, per scenario, the open links that arrive at
    ''' each node row. The second counts, for existing non-zone nodes in scenario 1 only, the
    ''' outgoing and incoming links that have no open reverse link, and adds them to
    ''' nbre_de_troncons.
    ''' </summary>
    Sub Identifie_les_noeuds_de_construction_ne_sert_plus()
        'Initialiser à 0, les nombres de branches des différents carrefours
        For scenario_i = 0 To nbre_de_scenarios
            For row_i_noeud = 1 To row_max_noeud
                nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) = 0
            Next
        Next

        'Boucle recherchant le nombre de links arrivant sur chaque noeud
        'Le scenario 0 est le même que le scénario de base, il est mis à jour en automatique par rapport au scénario de base
        For scenario_i = 0 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link_dont_connecteurs
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                    ' The node loop only finds the link's arrival row. Each open incoming link
                    ' adds 1, so a node reached by 3 open links in scenario 2 gets 3.
                    For row_i_noeud = 1 To row_max_noeud
                        If row_i_noeud = noeud_row_arrivee_du_row_link(row_link_i) Then
                            nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) += 1
                        End If
                    Next
                End If
            Next
        Next

        'Est-ce un noeud simple de liaison entre deux routes, parmi les candidats ?
        '*********** création des liaisons de liaisons ne sert plus
        For row_i_noeud = 1 To row_max_noeud
            If Nodes(row_i_noeud).noeud_existe = True Then
                If Nodes(row_i_noeud).est_une_zone = False Then
                    Nodes(row_i_noeud).Nbre_de_links_partant = 0
                    Nodes(row_i_noeud).Nbre_de_links_arrivant = 0
                    For numero_de_row_ordre_du_link = 1 To row_max_link_dont_connecteurs
                        If link_2_suite(1, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                            If noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) = row_i_noeud Then
                                ' An outgoing link n→m counts 1 at first.
                                Nodes(row_i_noeud).Nbre_de_links_partant += 1
                                'recherche de l'existence d'un link inverse
                                For i = 1 To row_max_link_dont_connecteurs
                                    If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                                        ' The search looks for an open link m→n, the reverse of
                                        ' the current one, and takes 1 away for each match. A
                                        ' two-way road therefore adds 0 and a one-way link adds 1.
                                        ' Two parallel reverse links would subtract twice.
                                        If noeud_row_arrivee_du_row_link(i) = noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) Then
                                            If noeud_row_depart_du_row_link(i) = noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) Then
                                                Nodes(row_i_noeud).Nbre_de_links_partant -= 1
                                            End If
                                        End If
                                    End If
                                Next i
                            End If
                            If noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) = row_i_noeud Then
                                ' Arrivals use the same rule: an incoming link m→n counts 1, minus
                                ' 1 for each open link n→m.
                                Nodes(row_i_noeud).Nbre_de_links_arrivant += 1
                                'recherche de l'existence d'un link inverse
                                For i = 1 To row_max_link_dont_connecteurs
                                    If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                                        If noeud_row_depart_du_row_link(i) = noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) Then
                                            If noeud_row_arrivee_du_row_link(i) = noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) Then
                                                Nodes(row_i_noeud).Nbre_de_links_arrivant -= 1
                                            End If
                                        End If
                                    End If
                                Next i

                            End If
                        End If
                    Next
                    ' Both counts are added to the value nbre_de_troncons already holds; this
                    ' method does not reset it first. A node with one one-way link in, one one-way
                    ' link out and one two-way road adds 2.
                    Nodes(row_i_noeud).nbre_de_troncons = Nodes(row_i_noeud).nbre_de_troncons + Nodes(row_i_noeud).Nbre_de_links_arrivant
                    Nodes(row_i_noeud).nbre_de_troncons = Nodes(row_i_noeud).nbre_de_troncons + Nodes(row_i_noeud).Nbre_de_links_partant

                End If
            End If
        Next row_i_noeud
    End Sub
End Class
