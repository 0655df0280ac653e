' Writes three SVG drawings of the road network from the form's shared state: a map of link flows
' as red strokes, a map of node loads drawn over grey links, and a map of node-load changes for
' the current scenario compared with scenario 1. Each method follows the same order: delete the
' old file, open a StreamWriter, write the header through En_tete_du_fichier_svg_inkscape, draw a
' 12-bar colour legend, then draw the links, node circles and labels, and finish with the closing
' svg tag. All three read scenario_i, coeff_mult_largeur_trait_dbl, Nodes and the link arrays.
' They also overwrite the same form-level scratch fields (StartX, EndY, pipo_int_1, couleur_trait,
' ligne_as_string and others), so these fields hold no meaningful value between calls. SVG paints
' later elements on top of earlier ones, so the writing order decides what is visible: legend and
' links first, circles next, text last.
Option Explicit On

Imports System.IO

Partial Public Class Form1
    Inherits Form

#Region "Déclarations des variables"


#End Region ' Déclarations des variables

#Region "Déclarations des tableaux"
#End Region ' Déclarations des tableaux

#Region "Dessin_svg_du_reseau_des_charges_en_rouge"
    '*************************************************************************************************************************************
    '*
    '*      Sub Dessin_svg_du_reseau_des_charges_en_rouge(fichier As String)
    '*
    '*************************************************************************************************************************************
    Public Sub Dessin_svg_du_reseau_des_charges_en_rouge(fichier As String)
        ' Copies the current scenario's width multiplier into a form-level field; the link loop
        ' below reads this copy rather than the array.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        ' Removes any earlier output so the file holds only this drawing.
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        ' The header must be written first and the closing svg tag last; every element line in
        ' between is written in document order.
        Using outfile As StreamWriter = New StreamWriter(fichier)
        ' Writes the SVG opening content; everything written after this call is assumed to sit
        ' inside that svg element.
        En_tete_du_fichier_svg_inkscape(outfile, fichier)

        '--------------------------------------------------------------------------------------------------------------
        '   Légende
        '--------------------------------------------------------------------------------------------------------------
        pipo_int_1 = 0
        ' Builds 12 horizontal legend bars. pipo_int_1 goes 10, 20 … 120, and each step selects
        ' the next colour class, so the bars run gainsboro, palegreen, lawngreen, limegreen,
        ' yellow, khaki, gold, orange, tomato, red, darkred, black.
        For i = 1 To 12 'nbre_de_classes
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
            ' The If/ElseIf chain tests from the highest threshold down, so the first match wins.
            ' For example, 20 fails every test down to "> 10" and gets palegreen, and 10 matches
            ' nothing and keeps gainsboro.
            If pipo_int_1 > 110 Then : couleur_trait = "black"
            ElseIf pipo_int_1 > 100 Then : couleur_trait = "darkred"
            ElseIf pipo_int_1 > 90 Then : couleur_trait = "red"
            ElseIf pipo_int_1 > 80 Then : couleur_trait = "tomato"
            ElseIf pipo_int_1 > 70 Then : couleur_trait = "orange"
            ElseIf pipo_int_1 > 60 Then : couleur_trait = "gold"
            ElseIf pipo_int_1 > 50 Then : couleur_trait = "khaki"
            ElseIf pipo_int_1 > 40 Then : couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then : couleur_trait = "limegreen"
            ElseIf pipo_int_1 > 20 Then : couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > 10 Then : couleur_trait = "palegreen"
            End If

            ' Each bar is 400 units long and starts at the graph margin.
            StartX = marge_des_graphes_en_metre + 0 : EndX = marge_des_graphes_en_metre + 400
            ' Bars are spaced 100 units apart vertically: the first sits at margin + 100 and the
            ' twelfth at margin + 1200.
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = StartY
            ' Every legend bar has the same fixed thickness, whatever the scenario multiplier is.
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40
            ligne_as_string = "<line" : ligne_as_string &= " x1=""" & CInt(Math.Truncate(StartX)) & """ y1=""" & CInt(Math.Truncate(StartY)) & """" : ligne_as_string &= " x2=""" & CInt(Math.Truncate(EndX)) & """ y2=""" & CInt(Math.Truncate(EndY)) & """"
            ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """"
            ' Unlike the link strokes below, the legend width is written untruncated, so it may
            ' carry a decimal part.
            ligne_as_string &= " stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            outfile.WriteLine(ligne_as_string)
        Next i
        '--------------------------------------------------------------------------------------------------------------
        '   Dessin des troncons
        '--------------------------------------------------------------------------------------------------------------
        For i = 1 To row_max_link_dont_connecteurs
            ' Only links flagged as open to VL/PL traffic are drawn; closed links leave no trace
            ' in the file.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                ' The stroke half-width is proportional to the link flow in this scenario. For
                ' example, a flow of 300 with a multiplier of 0.02 gives a half-width of 6 and a
                ' 12px stroke.
                demi_largeur_trait_dbl = Me.debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                ' A floor of 1 keeps links with zero or tiny flow visible as a 2px line.
                If demi_largeur_trait_dbl < 1.0 Then demi_largeur_trait_dbl = 1.0
                couleur_trait = "red"

                ' Endpoint coordinates are read by going from the link's row to the node's id,
                ' then back to a row through row_noeud_du_id_noeud, so the lookup follows the id
                ' index.
                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                '***********************************************************************************************************************
                '
                '   Décalage des coordonnées d'affichage du troncon de demi_largeur_trait_dbl parallèlement à lui même
                '   afin de ne pas superposer les deux sens de circulation
                '
                '***********************************************************************************************************************
                decalage_x = -(EndY - StartY)
                ' (decalage_x, decalage_y) is (-dy, dx), the link direction turned a quarter turn.
                ' A link from (0,0) to (100,0) gives (0,100), and the reverse link gives (0,-100),
                ' so the two directions of a road are pushed to opposite sides.
                decalage_y = -(StartX - EndX)
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                ' Dividing by the length below turns the perpendicular into a unit vector, so the
                ' offset does not depend on how long the link is.
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)
                ' Both endpoints get the same shift, so the drawn line stays parallel to the real
                ' link.
                StartX += decalage_x
                EndX += decalage_x
                StartY += decalage_y
                EndY += decalage_y

                ligne_as_string = "<line"
                ligne_as_string &= " x1=""" & CInt(Math.Truncate(StartX)) & """ y1=""" & CInt(Math.Truncate(StartY)) & """"
                ligne_as_string &= " x2=""" & CInt(Math.Truncate(EndX)) & """ y2=""" & CInt(Math.Truncate(EndY)) & """"
                ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """"
                ' The stroke width is twice the half-width, truncated to whole pixels; a
                ' half-width of 6.8 gives 13px.
                ligne_as_string &= " stroke-width=""" & CInt(Math.Truncate(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                outfile.WriteLine(ligne_as_string)
            End If
        Next i
        '-----------------------------------------------------------------------------------------------------------------
        ligne_as_string = "</svg>"
        ' Closes the svg element opened by the header; without it the file is not well-formed XML.
        outfile.WriteLine(ligne_as_string)
        outfile.Close()
        End Using

    End Sub
#End Region ' Dessin_svg_du_reseau_des_charges_en_rouge

#Region "Dessin_svg_des_charges_des_noeuds"
    ''' <summary>
    ''' Draws every open link as a grey stroke sized by flow, puts a small grey dot on each ordinary
    ''' node, then adds a circle and a number for each node with a positive load, coloured by load
    ''' class.
    ''' </summary>
    Public Sub Dessin_svg_des_charges_des_noeuds(fichier As String)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Using outfile As StreamWriter = New StreamWriter(fichier)

        ' Same header, then the same legend as the red-load map, so the colour classes can be
        ' compared across drawings.
        En_tete_du_fichier_svg_inkscape(outfile, fichier)
        '--------------------------------------------------------------------------------------------------------------
        '   Légende
        '--------------------------------------------------------------------------------------------------------------
        pipo_int_1 = 0
        ' The legend bars use steps of 10 to 120, while the node circles below use load thresholds
        ' of 500 to 5000, so the bar colours and the circle colours come from the same palette but
        ' on different scales.
        For i = 1 To 12 'nbre_de_classes
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
            If pipo_int_1 > 110 Then : couleur_trait = "black"
            ElseIf pipo_int_1 > 100 Then : couleur_trait = "darkred"
            ElseIf pipo_int_1 > 90 Then : couleur_trait = "red"
            ElseIf pipo_int_1 > 80 Then : couleur_trait = "tomato"
            ElseIf pipo_int_1 > 70 Then : couleur_trait = "orange"
            ElseIf pipo_int_1 > 60 Then : couleur_trait = "gold"
            ElseIf pipo_int_1 > 50 Then : couleur_trait = "khaki"
            ElseIf pipo_int_1 > 40 Then : couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then : couleur_trait = "limegreen"
            ElseIf pipo_int_1 > 20 Then : couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > 10 Then : couleur_trait = "palegreen"
            End If

            StartX = marge_des_graphes_en_metre + 0 : EndX = marge_des_graphes_en_metre + 400
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = StartY
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40
            ligne_as_string = "<line" : ligne_as_string &= " x1=""" & CInt(Math.Truncate(StartX)) & """ y1=""" & CInt(Math.Truncate(StartY)) & """" : ligne_as_string &= " x2=""" & CInt(Math.Truncate(EndX)) & """ y2=""" & CInt(Math.Truncate(EndY)) & """"
            ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """"
            ligne_as_string &= " stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            outfile.WriteLine(ligne_as_string)
        Next i
        '--------------------------------------------------------------------------------------------------------------
        '   Dessin des troncons en gainsboro
        '--------------------------------------------------------------------------------------------------------------
        For i = 1 To row_max_link_dont_connecteurs
            ' The links are drawn first so the circles and labels written later sit on top of
            ' them.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Reads the multiplier array directly for the current scenario; the result equals
                ' the copied field used by the red-load map.
                demi_largeur_trait_dbl = Me.debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1.0 Then demi_largeur_trait_dbl = 1.0
                ' All links share one neutral colour here, so only the node circles carry the load
                ' classes.
                couleur_trait = "Gainsboro"

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                '***********************************************************************************************************************
                '
                '   Décalage des coordonnées d'affichage du troncon de demi_largeur_trait_dbl parallèlement à lui même
                '   afin de ne pas superposer les deux sens de circulation
                '
                '***********************************************************************************************************************
                decalage_x = -(EndY - StartY)
                decalage_y = -(StartX - EndX)
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)
                StartX += decalage_x
                EndX += decalage_x
                StartY += decalage_y
                EndY += decalage_y

                ligne_as_string = "<line"
                ligne_as_string &= " x1=""" & CInt(Math.Truncate(StartX)) & """ y1=""" & CInt(Math.Truncate(StartY)) & """"
                ligne_as_string &= " x2=""" & CInt(Math.Truncate(EndX)) & """ y2=""" & CInt(Math.Truncate(EndY)) & """"
                ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """"
                ligne_as_string &= " stroke-width=""" & CInt(Math.Truncate(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                outfile.WriteLine(ligne_as_string)
            End If
        Next i
        '-----------------------------------------------------------------------------------------------------------------
        '   Dessin des noeuds
        '-----------------------------------------------------------------------------------------------------------------
        For id = 1 To num_id_noeud_max
            ' Nodes are visited by id from 1 to num_id_noeud_max and mapped to rows. Nodes that do
            ' not exist, are marked de_construction, are zones or are dead ends get no dot.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = False Then Continue For
            If Nodes(row_noeud_du_id_noeud(id)).de_construction Then Continue For
            If Nodes(row_noeud_du_id_noeud(id)).est_une_zone Then Continue For

            If Nodes(row_noeud_du_id_noeud(id)).est_impasse Then Continue For
            ' Every remaining node gets a fixed 6-unit grey dot, so nodes with no load are still
            ' shown.
            demi_largeur_du_noeud = 6
            couleur_du_noeud = "grey"
            ' The circle centre is written as the raw coordinate value, without the truncation
            ' used for link endpoints.
            ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage & """ cy=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
            outfile.WriteLine(ligne_as_string)
        Next id
        '--------------------------------------------------------------------------------------------------------------
        '   Documents des charges : Charges aux connecteurs
        '--------------------------------------------------------------------------------------------------------------
        For row_i_noeud = 1 To row_max_noeud ' Dessin des noeuds à deux connecteurs en rond sans indice de carrefour
            ' These skip rules are the same as for the grey dots, but rows are scanned directly
            ' from 1 to row_max_noeud.
            If Nodes(row_i_noeud).noeud_existe = False Then Continue For
            If Nodes(row_i_noeud).de_construction Then Continue For
            If Nodes(row_i_noeud).est_une_zone Then Continue For

            If Nodes(row_i_noeud).est_impasse Then Continue For
            ' A zero or negative load is skipped, which also keeps the square root below defined.
            If charge_row_noeud(row_i_noeud, scenario_i) <= 0 Then Continue For

            ' The radius grows with the square root of the load, so the circle area grows with the
            ' load. For example, a load of 2500 gives 50 × 100 = 5000, and a multiplier of 0.002
            ' makes a radius of 10.
            pipo_double_0 = Math.Sqrt(charge_row_noeud(row_i_noeud, scenario_i))
            pipo_double_0 = pipo_double_0 * 100.0
            demi_largeur_du_noeud = pipo_double_0 * coeff_mult_largeur_trait_dbl(scenario_i)
            If demi_largeur_du_noeud < 1 Then demi_largeur_du_noeud = 1

            couleur_du_noeud = "grey"
            ' Thresholds run from 5000 down in steps of 500, and the first match wins. A load of
            ' 2500 is not above 2500 but is above 2000, so it is khaki. Loads of 5 or less stay
            ' grey.
            If charge_row_noeud(row_i_noeud, scenario_i) > 5000 Then : couleur_du_noeud = "black"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 4500 Then : couleur_du_noeud = "darkred"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 4000 Then : couleur_du_noeud = "red"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 3500 Then : couleur_du_noeud = "tomato"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 3000 Then : couleur_du_noeud = "orange"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 2500 Then : couleur_du_noeud = "gold"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 2000 Then : couleur_du_noeud = "khaki"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 1500 Then : couleur_du_noeud = "yellow"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 1000 Then : couleur_du_noeud = "limegreen"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 500 Then : couleur_du_noeud = "lawngreen"
            ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 5 Then : couleur_du_noeud = "palegreen"
            End If
            ' This circle is written after the 6-unit grey dot of the same node, so it covers that
            ' dot whenever its radius is larger.
            ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & Nodes(row_i_noeud).x_pour_affichage & """ cy=""" & Nodes(row_i_noeud).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
            outfile.WriteLine(ligne_as_string)
        Next row_i_noeud
        '--------------------------------------------------------------------------------------------------------------
        '   Documents des charges : Charges aux connecteurs
        '--------------------------------------------------------------------------------------------------------------
        For row_i_noeud = 1 To row_max_noeud ' Ecriture des charges aux noeuds
            ' Same filter as the circle pass, so each node that has a circle also gets a label.
            If Nodes(row_i_noeud).noeud_existe = False Then Continue For
            If Nodes(row_i_noeud).de_construction Then Continue For
            If Nodes(row_i_noeud).est_une_zone Then Continue For

            If Nodes(row_i_noeud).est_impasse Then Continue For
            If charge_row_noeud(row_i_noeud, scenario_i) <= 0 Then Continue For

            ' The font size is half the circle radius factor. With a load of 2500 and a multiplier
            ' of 0.002, this gives 50 × 50 × 0.002 = 5px.
            pippox_double = Math.Sqrt(charge_row_noeud(row_i_noeud, scenario_i))
            pippox_double = pippox_double * 50.0
            pippox_double = pippox_double * coeff_mult_largeur_trait_dbl(scenario_i)
            ' The font size is truncated to an integer, so a very small load with a small
            ' multiplier can give a size of 0.
            taille_texte = CInt(Math.Truncate(pippox_double))

            ' The label is placed 30 units left of and above the node centre, so it does not sit
            ' over the circle's middle.
            ligne_as_string = "<text x=""" & Nodes(row_i_noeud).x_pour_affichage - 30 & """ y=""" & Nodes(row_i_noeud).y_pour_affichage - 30 & """ stroke=""grey"" font-size=""" & taille_texte & "px"">"
            ' The label shows the load truncated to a whole number; 2499.9 prints as 2499.
            ligne_as_string &= CInt(Math.Truncate(charge_row_noeud(row_i_noeud, scenario_i))) & "</text>"
            outfile.WriteLine(ligne_as_string)
        Next row_i_noeud

        ' Closing tag, written after all labels so they fall inside the svg element.
        ligne_as_string = "</svg>"
        outfile.WriteLine(ligne_as_string)
        outfile.Close()
        End Using

    End Sub
#End Region ' Dessin_svg_des_charges_des_noeuds

#Region "Dessin_svg_des_delta_charges_des_noeuds"
    ''' <summary>
    ''' Draws grey links and grey node dots, then, for nodes with more than two branches, a circle
    ''' sized by the absolute change in load from scenario 1 to the current scenario, with a
    ''' percentage label.
    ''' </summary>
    Public Sub Dessin_svg_des_delta_charges_des_noeuds(fichier As String)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        ' The writer is opened without a Using block, so the Close call at the end is what
        ' releases the file.
        Dim outfile As StreamWriter = New StreamWriter(fichier)

        ' Same header and legend as the other two drawings.
        En_tete_du_fichier_svg_inkscape(outfile, fichier)
        '--------------------------------------------------------------------------------------------------------------
        '   Légende
        '--------------------------------------------------------------------------------------------------------------
        pipo_int_1 = 0
        For i = 1 To 12 'nbre_de_classes
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
            If pipo_int_1 > 110 Then : couleur_trait = "black"
            ElseIf pipo_int_1 > 100 Then : couleur_trait = "darkred"
            ElseIf pipo_int_1 > 90 Then : couleur_trait = "red"
            ElseIf pipo_int_1 > 80 Then : couleur_trait = "tomato"
            ElseIf pipo_int_1 > 70 Then : couleur_trait = "orange"
            ElseIf pipo_int_1 > 60 Then : couleur_trait = "gold"
            ElseIf pipo_int_1 > 50 Then : couleur_trait = "khaki"
            ElseIf pipo_int_1 > 40 Then : couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then : couleur_trait = "limegreen"
            ElseIf pipo_int_1 > 20 Then : couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > 10 Then : couleur_trait = "palegreen"
            End If

            StartX = marge_des_graphes_en_metre + 0 : EndX = marge_des_graphes_en_metre + 400
            StartY = marge_des_graphes_en_metre + 10 * pipo_int_1
            EndY = StartY
            demi_largeur_trait_dbl = demi_largeur_trait_legende_40
            ligne_as_string = "<line" : ligne_as_string &= " x1=""" & CInt(Math.Truncate(StartX)) & """ y1=""" & CInt(Math.Truncate(StartY)) & """" : ligne_as_string &= " x2=""" & CInt(Math.Truncate(EndX)) & """ y2=""" & CInt(Math.Truncate(EndY)) & """"
            ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """"
            ligne_as_string &= " stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            outfile.WriteLine(ligne_as_string)
        Next i
        '--------------------------------------------------------------------------------------------------------------
        '   Dessin des troncons en gainsboro
        '--------------------------------------------------------------------------------------------------------------
        For i = 1 To row_max_link_dont_connecteurs
            ' The grey link background is built exactly as in the node-load map, with widths set
            ' by the current scenario's flows.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                demi_largeur_trait_dbl = Me.debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1.0 Then demi_largeur_trait_dbl = 1.0
                ' Links stay neutral so that only the red or green change circles carry meaning.
                couleur_trait = "Gainsboro"

                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                '***********************************************************************************************************************
                '
                '   Décalage des coordonnées d'affichage du troncon de demi_largeur_trait_dbl parallèlement à lui même
                '   afin de ne pas superposer les deux sens de circulation
                '
                '***********************************************************************************************************************
                decalage_x = -(EndY - StartY)
                decalage_y = -(StartX - EndX)
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0)
                StartX += decalage_x
                EndX += decalage_x
                StartY += decalage_y
                EndY += decalage_y

                ligne_as_string = "<line"
                ligne_as_string &= " x1=""" & CInt(Math.Truncate(StartX)) & """ y1=""" & CInt(Math.Truncate(StartY)) & """"
                ligne_as_string &= " x2=""" & CInt(Math.Truncate(EndX)) & """ y2=""" & CInt(Math.Truncate(EndY)) & """"
                ligne_as_string &= " fill=""none"" stroke=""" & couleur_trait & """"
                ligne_as_string &= " stroke-width=""" & CInt(Math.Truncate(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                outfile.WriteLine(ligne_as_string)
            End If
        Next i
        '-----------------------------------------------------------------------------------------------------------------
        '   Dessin des noeuds
        '-----------------------------------------------------------------------------------------------------------------
        For row_i_noeud = 1 To row_max_noeud ' Dessin des noeuds à deux connecteurs en rond sans indice de carrefour
            ' Base grey dots for every existing, non-construction, non-zone, non-dead-end node,
            ' written before the change circles so those circles cover them.
            If Nodes(row_i_noeud).noeud_existe = False Then Continue For
            If Nodes(row_i_noeud).de_construction Then Continue For
            If Nodes(row_i_noeud).est_une_zone Then Continue For

            If Nodes(row_i_noeud).est_impasse Then Continue For
            demi_largeur_du_noeud = 6
            couleur_du_noeud = "grey"
            ' A fixed 6-unit radius, independent of load.
            ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & Nodes(row_i_noeud).x_pour_affichage & """ cy=""" & Nodes(row_i_noeud).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
            outfile.WriteLine(ligne_as_string)
        Next row_i_noeud
        '--------------------------------------------------------------------------------------------------------------
        '   Documents des charges : Charges aux connecteurs
        '--------------------------------------------------------------------------------------------------------------
        For row_i_noeud = 1 To row_max_noeud ' Dessin des noeuds à deux connecteurs en rond sans indice de carrefour
            If Nodes(row_i_noeud).noeud_existe = False Then Continue For
            If Nodes(row_i_noeud).de_construction Then Continue For
            If Nodes(row_i_noeud).est_une_zone Then Continue For

            If Nodes(row_i_noeud).est_impasse Then Continue For

            ' The change is the current scenario's load minus the scenario 1 load; pipo_int_1 is
            ' reused here after the legend loop.
            pipo_int_1 = Me.charge_row_noeud(row_i_noeud, scenario_i) - Me.charge_row_noeud(row_i_noeud, 1)
            ' Takes the absolute value so the square root below gets a non-negative input; the
            ' sign is read again from the loads when choosing the colour.
            If pipo_int_1 < 0 Then pipo_int_1 = -pipo_int_1
            ' Nodes whose load did not change get no circle and no label.
            If pipo_int_1 = 0 Then Continue For
            ' Only nodes with more than two branches in this scenario are drawn; the count is
            ' looked up by node id, not by row.
            If nombre_de_branches_du_carrefour(Nodes(row_i_noeud).id_noeud, scenario_i) <= 2 Then Continue For

            ' Square-root scaling with a larger factor than the load map, because changes are
            ' usually smaller than loads. For example, a change of 400 gives 20 × 350 = 7000, and
            ' a multiplier of 0.002 makes a radius of 14.
            pipo_double_0 = Math.Sqrt(pipo_int_1)
            pipo_double_0 = pipo_double_0 * 350.0
            demi_largeur_du_noeud = pipo_double_0 * coeff_mult_largeur_trait_dbl(scenario_i)
            If demi_largeur_du_noeud < 1 Then demi_largeur_du_noeud = 1

            couleur_du_noeud = "grey"
            ' Red marks an increase over scenario 1. Because unchanged nodes were skipped above,
            ' the limegreen branch covers only decreases.
            If charge_row_noeud(row_i_noeud, scenario_i) > charge_row_noeud(row_i_noeud, 1) Then : couleur_du_noeud = "red"
            Else : couleur_du_noeud = "limegreen"
            End If
            ' Written after the grey dots, so each change circle sits over its node's dot.
            ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & Nodes(row_i_noeud).x_pour_affichage & """ cy=""" & Nodes(row_i_noeud).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
            outfile.WriteLine(ligne_as_string)
        Next row_i_noeud
        '--------------------------------------------------------------------------------------------------------------
        '   Documents des charges : Charges aux connecteurs
        '--------------------------------------------------------------------------------------------------------------
        For row_i_noeud = 1 To row_max_noeud ' Ecriture des charges aux noeuds
            If Nodes(row_i_noeud).noeud_existe = False Then Continue For
            If Nodes(row_i_noeud).de_construction Then Continue For
            If Nodes(row_i_noeud).est_une_zone Then Continue For

            If Nodes(row_i_noeud).est_impasse Then Continue For
            ' Same change computation and filters as the circle pass, so each label matches a
            ' drawn circle.
            pipo_int_1 = Me.charge_row_noeud(row_i_noeud, scenario_i) - Me.charge_row_noeud(row_i_noeud, 1)
            If pipo_int_1 < 0 Then pipo_int_1 = -pipo_int_1
            If pipo_int_1 = 0 Then Continue For
            ' Same branch-count rule as for the circles.
            If nombre_de_branches_du_carrefour(Nodes(row_i_noeud).id_noeud, scenario_i) <= 2 Then Continue For


            ' The font factor is 120 against 350 for the radius. For example, a change of 400 with
            ' a multiplier of 0.002 gives 20 × 120 × 0.002 = 4.8, truncated to 4px.
            pippox_double = Math.Sqrt(pipo_int_1)
            pippox_double = pippox_double * 120
            ' The font size is kept in demi_largeur_du_noeud as a truncated integer and then
            ' copied to taille_texte.
            demi_largeur_du_noeud = CInt(Math.Truncate(pippox_double * coeff_mult_largeur_trait_dbl(scenario_i)))
            taille_texte = demi_largeur_du_noeud

            ' The label is placed 40 units left of and 20 below the node centre, away from the
            ' load labels' up-left position used in the other drawing.
            ligne_as_string = "<text x=""" & Nodes(row_i_noeud).x_pour_affichage - 40 & """ y=""" & Nodes(row_i_noeud).y_pour_affichage + 20 & """ stroke=""grey"" font-size=""" & taille_texte & "px"">"
            ' Prints the signed relative change against scenario 1, truncated toward zero. For
            ' example, going from 2000 to 2300 prints "15 %", and going from 2000 to 1700 prints
            ' "-15 %".
            ligne_as_string &= Math.Truncate(100 * ((charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1)) / charge_row_noeud(row_i_noeud, 1))) & " %</text>"
            outfile.WriteLine(ligne_as_string)
        Next row_i_noeud

        ' Closing tag after the last label, so all elements fall inside the svg element.
        ligne_as_string = "</svg>"
        outfile.WriteLine(ligne_as_string)
        ' Close flushes the buffered lines and releases the file; without it, the output may be
        ' incomplete and the file stays locked.
        outfile.Close()

    End Sub
#End Region ' Dessin_svg_des_delta_charges_des_noeuds
End Class
