' Writes the road network as an SVG drawing in which each link is a coloured stroke whose hue
' encodes a speed band and whose thickness follows its capacity, with the speed in km/h printed
' beside it. The two routines differ only in the speed source: the free-flow speed stored once per
' link, or the loaded speed stored per scenario in link_2_suite. Both read form-level state
' (scenario_i, the link and node arrays, the zone tables) and also write their working values into
' form-level fields, so that state must be filled before either is called. Output is layered in
' paint order: strokes, speed labels, node squares, node numbers, zone names.
Option Strict Off
Option Explicit On
Imports System.Convert
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "DECLARATION DES VARIABLES"



#End Region

#Region "DESSIN STATIQUE : AVEC VITESSE A VIDE"


    ''' <summary>
    ''' Rewrites the file at fichier from scratch. A stroke is written for every link row
    ''' 1..row_max_link, open or not, while labels appear only on open links with a positive speed.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_vitesses_a_vide_des_troncons(ByVal fichier As String)

        'Initialisations
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        ' Removes any earlier drawing so the writer starts from an empty file; the header is
        ' written before any element so that the closing tag written at the end pairs with it.
        If File.Exists(fichier) Then File.Delete(fichier)
        Dim sw As New StreamWriter(fichier)

        En_tete_du_fichier_svg_inkscape(sw, fichier)

        'LES TRAITS COLORES

        For i = 1 To row_max_link

            ' Real links get a half width proportional to capacity; virtual connectors get a fixed
            ' half width of 20 whatever their capacity. Example: capacity 1800 with a coefficient
            ' of 0.005 gives 9, hence an 18px stroke.
            If link_1_fixe(i).est_connecteur_virtuel = False Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If

            ' Truncate drops the fraction and the floor of 1 keeps tiny or zero capacities
            ' visible; e.g. 0.4 becomes 0 and then 1, giving a 2px stroke.
            demi_largeur_trait_dbl = Truncate(pippox_double)

            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            ' The default grey is kept for links closed to traffic and for virtual connectors, so
            ' only open real links get a speed colour.
            couleur_trait = "gainsboro"

            ' Speed is stored in m/s; times 3.6 gives km/h, and CInt rounds to the nearest integer
            ' (halves to even), e.g. 13.9 m/s gives 50.04 and then 50.
            pipo_int_1 = CInt(link_1_fixe(i).vitesse_en_ms_a_vide * 3.6)
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                If link_1_fixe(i).est_connecteur_virtuel = False Then
                    ' Bands are tested in ascending order and the first upper bound the speed
                    ' falls below wins, so each threshold must exceed the previous one for every
                    ' colour to be reachable; 120 km/h and above lands in the last band.
                    If pipo_int_1 < col_arbo Then
                        couleur_trait = "black"
                    ElseIf pipo_int_1 < demi_largeur_4 Then
                        couleur_trait = "darkred"
                    ElseIf pipo_int_1 < 30 Then
                        couleur_trait = "red"
                    ElseIf pipo_int_1 < demi_largeur_trait_legende_40 Then
                        couleur_trait = "tomato"
                    ElseIf pipo_int_1 < demi_largeur_17 Then
                        couleur_trait = "orange"
                    ElseIf pipo_int_1 < demi_largeur_19 Then
                        couleur_trait = "gold"
                    ElseIf pipo_int_1 < 70 Then
                        couleur_trait = "khaki"
                    ElseIf pipo_int_1 < 80 Then
                        couleur_trait = "yellow"
                    ElseIf pipo_int_1 < 100 Then
                        couleur_trait = "limegreen"
                    ElseIf pipo_int_1 < 120 Then
                        couleur_trait = "lawngreen"
                    ElseIf pipo_int_1 >= 120 Then
                        couleur_trait = "palegreen"
                    End If
                End If

            End If

            ' Endpoints are looked up from link row to node id to node row, so every start and end
            ' id must map to a row holding display coordinates.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

            ' (y1 − y2, x2 − x1) is the link direction turned a quarter turn, i.e. perpendicular
            ' to it. Swapping the endpoints flips its sign, so the two directions of a two-way
            ' road are pushed to opposite sides and do not overlap.
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
            ' Dividing by the length gives a unit vector; scaling by half width plus 1 shifts the
            ' stroke so its inner edge sits 1 unit off the node-to-node axis. Example: from (0,0)
            ' to (30,40) with half width 5 gives (−40,30)/50 × 6 = (−4.8, 3.6).
            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= demi_largeur_trait_dbl + 1
            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= demi_largeur_trait_dbl + 1

            x1 += decalage_x
            x2 += decalage_x
            y1 += decalage_y
            y2 += decalage_y

            ligne_as_string = "<line"
            ' Coordinates are truncated toward zero and written as integers; all operands here are
            ' strings, so mixing + and & only concatenates.
            ligne_as_string = ligne_as_string + " x1=" & Chr(34) & CInt(Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Truncate(y1)) & Chr(34)
            ligne_as_string = ligne_as_string + " x2=" & Chr(34) & CInt(Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Truncate(y2)) & Chr(34)
            ' stroke-width is twice the half width; butt caps stop the stroke exactly at the
            ' shifted endpoints instead of running past the nodes.
            ligne_as_string = ligne_as_string + " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Truncate(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

            sw.WriteLine(ligne_as_string)
        Next

        'LES VITESSES A VIDE

        taille_texte = demi_largeur_19

        ' A second pass over the links puts every label after every stroke in the file, so labels
        ' are painted on top of the strokes.
        For i = 1 To row_max_link

            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' Links with zero or negative free-flow speed get no label although their stroke
                ' is still drawn.
                If link_1_fixe(i).vitesse_en_ms_a_vide > 0 Then

                    If link_1_fixe(i).est_connecteur_virtuel = False Then
                        pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                    Else
                        pippox_double = 20
                    End If

                    ' The half width is recomputed with the same rule as for the strokes so each
                    ' label offset matches its own stroke.
                    demi_largeur_trait_dbl = Truncate(pippox_double)
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    pipo_int_2 = CInt(link_1_fixe(i).vitesse_en_ms_a_vide * 3.6)

                    x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                    y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                    x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                    y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                    ' The label anchor starts at the link midpoint.
                    coord_x = x1 + x2
                    coord_x /= 2
                    coord_y = y1 + y2
                    coord_y /= 2
                    decalage_x = -y2 + y1
                    decalage_y = -x1 + x2
                    longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                    longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)
                    decalage_x /= longueur_du_troncon_dbl
                    decalage_x *= demi_largeur_trait_dbl + 1
                    decalage_y /= longueur_du_troncon_dbl
                    decalage_y *= demi_largeur_trait_dbl + 1

                    ' Moving twice the perpendicular offset from the midpoint places the text
                    ' beyond the outer edge of the shifted stroke, on the same side. With the
                    ' earlier example, midpoint (15,20) plus 2 × (−4.8, 3.6) gives (5.4, 27.2),
                    ' truncated to (5, 27).
                    coord_x = Truncate(coord_x + 2 * decalage_x)
                    coord_y = Truncate(coord_y + 2 * decalage_y)

                    ' The font size comes from taille_texte, set to demi_largeur_19 just before
                    ' this loop.
                    ligne_as_string = "<text" & " x=" & Chr(34) & CInt(Truncate(coord_x)) & Chr(34) & " y=" & Chr(34) & CInt(Truncate(coord_y)) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & pipo_int_2 & ""
                    ligne_as_string = ligne_as_string + "</text>"

                    sw.WriteLine(ligne_as_string)
                End If
            End If
        Next

        'LES NOEUDS


        For id = 1 To num_id_noeud_max
            ' Node ids run 1..num_id_noeud_max and may have gaps; only ids flagged as existing are
            ' drawn.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                ' Later tests override earlier ones, so an unrecognised type keeps grey with half
                ' size 7, and a zone node is fuchsia with half size 12 whatever its intersection
                ' type.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ' The square is centred on the node: its corner is the position minus the half
                ' size, e.g. a node at (100,200) with half size 8 gives a 16×16 rect at (92,192).
                ' Subtraction binds tighter than &, so the arithmetic happens before
                ' concatenation.
                ligne_as_string = "<rect" &
                    " width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud &
                    Chr(34) & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud &
                    Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud &
                    Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                sw.WriteLine(ligne_as_string)
            End If
        Next

        ' Numbers are written in a separate pass after all squares so that no square hides a
        ' neighbouring number.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ' Text sits 10 units right of the node and demi_largeur_4 units lower; + is
                ' evaluated before &, so these are numeric sums, not string joins.
                ligne_as_string = "<text" & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4 & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " font-size=" & Chr(34) & taille_texte_numero_noeud & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & id & ""
                ligne_as_string = ligne_as_string + "</text>"
                sw.WriteLine(ligne_as_string)
            End If
        Next

        ' Zone names use a font size of demi_largeur_17, and the same value shifts them right of
        ' the zone node.
        taille_texte = demi_largeur_17
        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then
                ' A zone row without a node id (0 or less) has nowhere to attach its name and is
                ' skipped.
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text" & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4 & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string + "Zone " & j & ""
                    ligne_as_string = ligne_as_string + "</text>"
                    sw.WriteLine(ligne_as_string)
                End If
            End If
        Next

        ' Closes the root element; Close then flushes the buffered lines to disk and releases the
        ' file.
        ligne_as_string = "</svg>"
        sw.WriteLine(ligne_as_string)
        sw.Close()

    End Sub

#End Region

#Region "DESSIN STATIQUE : AVEC VITESSE EN CHARGE"


    ''' <summary>
    ''' Same layering and geometry as the free-flow routine; only the speed differs, read from
    ''' link_2_suite for the current scenario_i, so the drawing changes with the scenario through
    ''' both widths and colours.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_vitesses_en_charge_des_troncons(ByVal fichier As String)

        'Initialisations
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        If File.Exists(fichier) Then File.Delete(fichier)
        Dim sw As New StreamWriter(fichier)

        En_tete_du_fichier_svg_inkscape(sw, fichier)

        'LES TRAITS COLORES


        For i = 1 To row_max_link

            ' Width rules match the free-flow drawing, so a link has the same thickness in both
            ' outputs for a given scenario.
            If link_1_fixe(i).est_connecteur_virtuel = False Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If

            demi_largeur_trait_dbl = Truncate(pippox_double)

            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            couleur_trait = "gainsboro"

            ' The loaded speed comes from the per-scenario table, converted to km/h and rounded as
            ' in the free-flow drawing, and feeds the same colour bands so both drawings share one
            ' legend.
            pipo_int_1 = CInt(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6)
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                If link_1_fixe(i).est_connecteur_virtuel = False Then
                    If pipo_int_1 < col_arbo Then
                        couleur_trait = "black"
                    ElseIf pipo_int_1 < demi_largeur_4 Then
                        couleur_trait = "darkred"
                    ElseIf pipo_int_1 < 30 Then
                        couleur_trait = "red"
                    ElseIf pipo_int_1 < demi_largeur_trait_legende_40 Then
                        couleur_trait = "tomato"
                    ElseIf pipo_int_1 < demi_largeur_17 Then
                        couleur_trait = "orange"
                    ElseIf pipo_int_1 < demi_largeur_19 Then
                        couleur_trait = "gold"
                    ElseIf pipo_int_1 < 70 Then
                        couleur_trait = "khaki"
                    ElseIf pipo_int_1 < 80 Then
                        couleur_trait = "yellow"
                    ElseIf pipo_int_1 < 100 Then
                        couleur_trait = "limegreen"
                    ElseIf pipo_int_1 < 120 Then
                        couleur_trait = "lawngreen"
                    ElseIf pipo_int_1 >= 120 Then
                        couleur_trait = "palegreen"
                    End If
                End If

            End If

            ' The offset geometry matches the free-flow drawing; changing it in one routine but
            ' not the other would make the two outputs place strokes differently.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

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

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string + " x1=" & Chr(34) & CInt(Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Truncate(y1)) & Chr(34)
            ligne_as_string = ligne_as_string + " x2=" & Chr(34) & CInt(Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Truncate(y2)) & Chr(34)
            ligne_as_string = ligne_as_string + " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Truncate(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

            sw.WriteLine(ligne_as_string)
        Next

        'LES VITESSES EN CHARGE

        taille_texte = demi_largeur_19

        For i = 1 To row_max_link

            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' A link whose loaded speed is zero or negative in this scenario keeps its stroke
                ' but gets no number.
                If link_2_suite(scenario_i, i).vitesse_en_ms_en_charge > 0 Then

                    If link_1_fixe(i).est_connecteur_virtuel = False Then
                        pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                    Else
                        pippox_double = 20
                    End If

                    demi_largeur_trait_dbl = Truncate(pippox_double)
                    If demi_largeur_trait_dbl < 1 Then
                        demi_largeur_trait_dbl = 1
                    End If

                    ' pipo_int_1 is reused here, overwriting the value left by the stroke pass;
                    ' the two passes do not depend on each other.
                    pipo_int_1 = CInt(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6)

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
                    longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)
                    decalage_x /= longueur_du_troncon_dbl
                    decalage_x *= demi_largeur_trait_dbl + 1
                    decalage_y /= longueur_du_troncon_dbl
                    decalage_y *= demi_largeur_trait_dbl + 1

                    ' Same two-offset placement as the free-flow labels, keeping the number just
                    ' outside its own stroke.
                    coord_x = Truncate(coord_x + 2 * decalage_x)
                    coord_y = Truncate(coord_y + 2 * decalage_y)

                    ligne_as_string = "<text" & " x=" & Chr(34) & CInt(Truncate(coord_x)) & Chr(34) & " y=" & Chr(34) & CInt(Truncate(coord_y)) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & pipo_int_1 & ""
                    ligne_as_string = ligne_as_string + "</text>"

                    sw.WriteLine(ligne_as_string)
                End If
            End If
        Next


        'LES NOEUDS

        For id = 1 To num_id_noeud_max
            ' Node squares depend only on node data, not on the scenario, so they come out the
            ' same as in the free-flow drawing.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ligne_as_string = "<rect" &
                    " width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud &
                    Chr(34) & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud &
                    Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud &
                    Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                sw.WriteLine(ligne_as_string)
            End If
        Next

        ' Node numbers are painted after the squares so they stay readable.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ligne_as_string = "<text" & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4 & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " font-size=" & Chr(34) & taille_texte_numero_noeud & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & id & ""
                ligne_as_string = ligne_as_string + "</text>"
                sw.WriteLine(ligne_as_string)
            End If
        Next

        ' taille_texte switches from the label size to demi_largeur_17 for the zone names.
        taille_texte = demi_largeur_17
        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text" & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4 & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string + "Zone " & j & ""
                    ligne_as_string = ligne_as_string + "</text>"
                    sw.WriteLine(ligne_as_string)
                End If
            End If
        Next

        ' The file is complete only once this tag is written and Close has flushed the writer.
        ligne_as_string = "</svg>"
        sw.WriteLine(ligne_as_string)
        sw.Close()

    End Sub

#End Region

End Class
