' Writes two SVG drawings of the road network with a shared pattern: each link is drawn as a
' stroke whose width grows with its flow, shifted sideways off the line between its two nodes, and
' node squares are drawn last. The first drawing overlays, for one scenario, the flows of a chosen
' column `arbo` on top of the total flows, with numeric labels. The second compares scenario
' `scenario_i` with scenario 1, colouring each link by its flow difference and adding a colour
' legend, path-following labels, node numbers and zone names. Both methods depend on form-level
' state (node and link tables, flow arrays, `scenario_i` and display coefficients) being filled
' before they are called. Both also reuse shared fields as scratch variables. Elements are written
' in paint order, so later layers appear on top.
Imports System.Math

Partial Public Class Form1
	Inherits System.Windows.Forms.Form



	''' <summary>
	''' Writes four layers in order: silver strokes from column 0 flows, red strokes from column
	''' `arbo` flows, red flow labels, then node squares.
	''' </summary>
	Public Sub Dessin_du_reseau_et_de_l_arborescence(ByVal fichier As String, ByVal arbo As Integer)

		' Widths in this drawing are twice the per-scenario multiplier. The result is kept in a
		' shared field that every later width computation here reads.
		coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i) * 2

		' Any existing file at the path is removed before a new writer is opened on it.
		If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
		Using MonStreamWriter As New System.IO.StreamWriter(fichier)

		' The header comes from the shared helper. The matching closing `</svg>` tag is written at
		' the end of this method.
		En_tete_du_fichier_svg_inkscape(MonStreamWriter, fichier)


		For i = 1 To row_max_link
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

				' Half-width is proportional to the link's column 0 flow and is floored at 1, so a
				' link with zero flow still shows a 2px stroke.
				demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1


				pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
				pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))


				couleur_trait = "silver"

				' Endpoints are found by mapping each end node's id to its row in `noeud`.
				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				' (-dy, dx) is perpendicular to the link. Example: a link from (0,0) to (100,0)
				' gives (0,100), which has length 100, so the unit vector is (0,1). With a
				' half-width of 5, the shift is (0,6). The reversed link from (100,0) to (0,0)
				' gives (0,-100), so the two directions of a road land on opposite sides.
				decalage_x = -y2 + y1
				decalage_y = -x1 + x2
				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
				decalage_x = decalage_x / longueur_du_troncon_dbl
				' Shifting by half-width + 1 puts the inner edge of the stroke one unit away from
				' the line joining the two nodes.
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x

				y1 = y1 + decalage_y
				y2 = y2 + decalage_y


				ligne_as_string = "<line"

				' `Fix` drops the decimals before `CInt`, so coordinates are truncated toward zero
				' rather than rounded.
				ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
				ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"

				' Butt caps stop each stroke exactly at its shifted endpoints.
				ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""" & "/>"

				MonStreamWriter.WriteLine(ligne_as_string)

			End If
		Next


		For i = 1 To row_max_link
			' Only open links that carry flow in column `arbo` get the overlay. Its width uses
			' that column, so it is usually narrower than the silver stroke beneath it.
			If (link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso debits_uvp_link(scenario_i, arbo, i) > 0) Then

				demi_largeur_trait_dbl = debits_uvp_link(scenario_i, arbo, i) * coeff_largeur_trait_troncons_dbl

				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				couleur_trait = "red"

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				decalage_x = -y2 + y1
				decalage_y = -x1 + x2
				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x

				y1 = y1 + decalage_y
				y2 = y2 + decalage_y


				' Truncating first makes the following `CInt` calls, which would otherwise round,
				' emit the truncated value.
				x1 = Truncate(x1)
				x2 = Truncate(x2)
				y1 = Truncate(y1)
				y2 = Truncate(y2)

				ligne_as_string = "<line"

				ligne_as_string = ligne_as_string & " x1=""" & CInt(x1) & """ y1=""" & CInt(y1) & """"
				ligne_as_string = ligne_as_string & " x2=""" & CInt(x2) & """ y2=""" & CInt(y2) & """"


				' The link that `row_link_de_l_arbo` associates with `arbo` is highlighted in
				' purple instead of red.
				If row_link_de_l_arbo(arbo) = i Then
					ligne_as_string = ligne_as_string & " fill=""none"" stroke=""purple"" stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""" & "/>"
				Else
					ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""" & "/>"
				End If

				MonStreamWriter.WriteLine(ligne_as_string)


			End If

		Next
		' All labels in this drawing use this font size.
		taille_texte = demi_largeur_4

		For i = 1 To row_max_link
			If (link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso debits_uvp_link(scenario_i, arbo, i) > 0) Then

				demi_largeur_trait_dbl = debits_uvp_link(scenario_i, arbo, i) * coeff_largeur_trait_troncons_dbl

				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				' The label anchor starts at the link midpoint.
				coord_x = x1 + x2                                   'cette façon de faire est ici nécessaire (le simple diviser par 2  ne marchait pas)
				coord_x /= 2
				coord_y = y1 + y2                                    'car la fonction Truncate permet de se débarasser des décimales :)
				coord_y /= 2

				decalage_x = -y2 + y1
				decalage_y = -x1 + x2
				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				' Moving the anchor by twice the stroke offset places the label beyond the red
				' stroke, on the same side as it.
				coord_x = coord_x + 2 * decalage_x
				coord_y = coord_y + 2 * decalage_y

				coord_x = Truncate(coord_x)
				coord_y = Truncate(coord_y)

				ligne_as_string = "<text x=""" & CInt(coord_x) & """ y=""" & CInt(coord_y) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"
				' The label shows the column `arbo` flow with its decimals truncated.
				ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, arbo, i))) & ""
				ligne_as_string = ligne_as_string & "</text>"

				MonStreamWriter.WriteLine(ligne_as_string)

			End If
		Next


		' Node ids are scanned from 1 to `num_id_noeud_max`. Nodes that do not exist or are
		' flagged `de_construction` are skipped.
		For id = 1 To num_id_noeud_max
			If (noeud(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Not noeud(row_noeud_du_id_noeud(id)).de_construction) Then
				demi_largeur_du_noeud = 6
				couleur_du_noeud = "grey"

				' Each later test overrides earlier ones, so a zone whose intersection type is
				' "feux" ends up as a red square of half-side 8.
				If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
					demi_largeur_du_noeud = 5
					couleur_du_noeud = "grey"
				End If
				If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
					demi_largeur_du_noeud = 8
					couleur_du_noeud = "red"
				End If
				If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
					demi_largeur_du_noeud = 6
					couleur_du_noeud = "black"
				End If

				' The square is centred on the node's display position: its corner is offset by
				' the half-side and its side is twice the half-side.
				ligne_as_string = "<rect width=""" & CStr(2 * demi_largeur_du_noeud) & """ height=""" & CStr(2 * demi_largeur_du_noeud) & """ x=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & """ fill=""" & couleur_du_noeud & """" & "/>"

				MonStreamWriter.WriteLine(ligne_as_string)
			End If
		Next


		' Closing the root element ends the document that the header opened.
		ligne_as_string = "</svg>"
		MonStreamWriter.WriteLine(ligne_as_string)
		MonStreamWriter.Close()
		End Using

	End Sub


	''' <summary>
	''' Compares scenario `scenario_i` against scenario 1. It writes reference links in silver, a
	''' 12-bar colour legend, difference-coloured paths, difference labels along those paths, node
	''' squares, node numbers and zone names.
	''' </summary>
	Public Sub Dessin_du_reseau_diff_charges(ByVal fichier As String)


		If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
		Using MonStreamWriter As New System.IO.StreamWriter(fichier)

		En_tete_du_fichier_svg_inkscape(MonStreamWriter, fichier)


		For i = 1 To row_max_link
			If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
				' The background layer uses scenario 1 open links and flows, scaled by the
				' multiplier of `scenario_i` without doubling.
				demi_largeur_trait_dbl = debits_uvp_link(1, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				couleur_trait = "silver"

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				decalage_x = -y2 + y1
				decalage_y = -x1 + x2
				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x

				y1 = y1 + decalage_y
				y2 = y2 + decalage_y

				ligne_as_string = "<line"

				ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
				ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"

				ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""" & "/>"

				MonStreamWriter.WriteLine(ligne_as_string)

			End If
		Next


		' Twelve legend bars: the running value grows by `col_arbo` each pass, so bar i has value
		' i × `col_arbo`.
		pipo_int_1 = 0
		For i = 1 To 12
			couleur_trait = "gainsboro"
			pipo_int_1 = pipo_int_1 + col_arbo
			' The tests run from the highest threshold down, so the first one passed sets the
			' colour. A value that passes none stays gainsboro.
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
			ElseIf pipo_int_1 > demi_largeur_19 Then
				couleur_trait = "gold"
			ElseIf pipo_int_1 > demi_largeur_17 Then
				couleur_trait = "khaki"
			ElseIf pipo_int_1 > demi_largeur_trait_legende_40 Then
				couleur_trait = "yellow"
			ElseIf pipo_int_1 > 30 Then
				couleur_trait = "limegreen"
			ElseIf pipo_int_1 > demi_largeur_4 Then
				couleur_trait = "lawngreen"
			ElseIf pipo_int_1 > col_arbo Then
				couleur_trait = "palegreen"
			End If

			x1 = marge_des_graphes_en_metre + 0
			x2 = marge_des_graphes_en_metre + 400
			' Each bar is 400 units long and drawn horizontally at a height proportional to its
			' running value, measured from the graph margin.
			y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
			y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
			demi_largeur_trait_dbl = demi_largeur_trait_legende_40

			ligne_as_string = "<line"

			ligne_as_string = ligne_as_string & " x1=""" & CInt(x1) & """ y1=""" & CInt(y1) & """"
			ligne_as_string = ligne_as_string & " x2=""" & CInt(x2) & """ y2=""" & CInt(y2) & """"

			ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""" & "/>"

			MonStreamWriter.WriteLine(ligne_as_string)

		Next


		For i = 1 To row_max_link
			' A link open in either scenario is drawn, so links that are opened or closed between
			' the two scenarios still appear.
			If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Or link_2_suite(scenario_i, i). _
				est_ouvert_a_la_circulation_des_veh_VL_PL Then


				' Width follows the absolute flow change and is floored at 1, so increases and
				' decreases of the same size look alike and only colour tells them apart.
				demi_largeur_trait_dbl = Abs((debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) * coeff_mult_largeur_trait_dbl(scenario_i))
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				' The signed change is rounded to an integer. Examples: +300 gives orange, -100
				' gives palegreen, and -300 gives limegreen.
				pipo_int_1 = CInt(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i))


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
				ElseIf pipo_int_1 > demi_largeur_17 Then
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


				' These two tests override the difference colour: royalblue marks a link open only
				' in scenario 1, and blue marks a link open only in `scenario_i`.
				If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL And Not _
					link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
					couleur_trait = "royalblue"
				End If

				If Not link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL And
					link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
					couleur_trait = "blue"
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
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x

				y1 = y1 + decalage_y
				y2 = y2 + decalage_y


				x1 = Truncate(x1)
				x2 = Truncate(x2)
				y1 = Truncate(y1)
				y2 = Truncate(y2)

				' Each path gets the link row as its id and runs from the end node to the start
				' node. The `textPath` labels below reference it by that id.
				ligne_as_string = "<path id=""" & i & """ d="
				ligne_as_string = ligne_as_string & """M " & x2 & "," & y2
				ligne_as_string = ligne_as_string & " L " & x1 & "," & y1 & """"

				ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""" & "/>"

				MonStreamWriter.WriteLine(ligne_as_string)
			End If
		Next


		' Labels are written only for links open in scenario 1. Their paths were already written
		' above, since those links also pass the earlier test.
		For i = 1 To row_max_link
			If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

				demi_largeur_trait_dbl = Abs((debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) * coeff_mult_largeur_trait_dbl(scenario_i))
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				coord_x = x1 + x2                                   'cette façon de faire est ici nécessaire (le simple diviser par 2  ne marchait pas)
				coord_x /= 2
				coord_y = y1 + y2                                    'car la fonction Truncate permet de se débarasser des décimales :)
				coord_y /= 2

				decalage_x = -y2 + y1
				decalage_y = -x1 + x2
				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				coord_x = coord_x + 2 * decalage_x
				coord_y = coord_y + 2 * decalage_y


				coord_x = Truncate(coord_x)
				coord_y = Truncate(coord_y)

				' Label size combines the flow change and the link length, each capped at 500, and
				' then scales the sum to the range 0–40. Example: a change of 200 on a 300 m link
				' gives 500/1000×40 = 20, written as font-size 60px. A change of 50 on a 100 m
				' link gives 6, which fails the test below, so no label is written.
				pippox_double = 0
				If Abs(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) > 500 Then
					pippox_double = 500
				Else
					pippox_double = Abs(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i))
				End If
				If link_1_fixe(i).longueur_reelle_en_m > 500 Then
					pippox_double = pippox_double + 500
				Else
					pippox_double = pippox_double + link_1_fixe(i).longueur_reelle_en_m
				End If

				pippox_double = pippox_double / 1000
				pippox_double = 40 * pippox_double

				taille_texte = CInt(Fix(pippox_double))

				If taille_texte > 6 Then
					' The text is centred on the middle of the path and raised by the stroke
					' half-width, so it sits beside the stroke.
					ligne_as_string = "<text stroke=""red"" font-size=""" & 3 * taille_texte & "px"" style=""text-anchor: middle"" dy=""-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
					ligne_as_string = ligne_as_string & "><textPath xlink:href=""#" & i & """ startOffset=""50%"">"
					ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i))) & ""
					ligne_as_string = ligne_as_string & "</textPath></text>"

					MonStreamWriter.WriteLine(ligne_as_string)
				End If

			End If
		Next


		' The zone test comes last, so here every zone is drawn fuchsia whatever its intersection
		' type.
		For id = 1 To num_id_noeud_max
			If (noeud(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Not noeud(row_noeud_du_id_noeud(id)).de_construction) Then
				demi_largeur_du_noeud = 6
				couleur_du_noeud = "grey"
				If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
					demi_largeur_du_noeud = 8
					couleur_du_noeud = "red"
				End If
				If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
					demi_largeur_du_noeud = 6
					couleur_du_noeud = "black"
				End If

				If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
					demi_largeur_du_noeud = 6
					couleur_du_noeud = "fuchsia"
				End If

				ligne_as_string = "<rect width=""" & CStr(2 * demi_largeur_du_noeud) & """ height=""" _
					& CStr(2 * demi_largeur_du_noeud) & """ x=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & """ y=""" _
					& CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & """ fill=""" & couleur_du_noeud & """" & "/>"
				MonStreamWriter.WriteLine(ligne_as_string)
			End If
		Next


		' Each drawn node gets its id as grey text, offset right by `col_arbo` and down by
		' `demi_largeur_4` from its centre.
		For id = 1 To num_id_noeud_max
			If (noeud(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Not noeud(row_noeud_du_id_noeud(id)).de_construction) Then
				ligne_as_string = "<text x=""" & (noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + col_arbo) & """ y=""" _
					& (noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + demi_largeur_4) & """ stroke=""grey"" font-size=""" _
					& taille_texte_numero_noeud & "px"">"
				ligne_as_string = ligne_as_string & id & ""
				ligne_as_string = ligne_as_string & "</text>"
				MonStreamWriter.WriteLine(ligne_as_string)
			End If
		Next


		taille_texte = demi_largeur_17

		' Zones that exist and have a positive node id are labelled "Zone j" beside that node.
		For j = 1 To row_max_zone
			If Me.zone_existe_row(j) AndAlso Me.noeud_id_de_la_zone_row_zone(j) > 0 Then
				id_noeud = Me.noeud_id_de_la_zone_row_zone(j)
				ligne_as_string = "<text x=""" & (noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + demi_largeur_17) & """ y=""" _
					& (noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + demi_largeur_4) & """ stroke=""grey"" font-size=""" _
					& taille_texte & "px"">"
				ligne_as_string = ligne_as_string & "Zone " & j & ""
				ligne_as_string = ligne_as_string & "</text>"
				MonStreamWriter.WriteLine(ligne_as_string)
			End If
		Next

		' Closing the root element ends the comparison document.
		ligne_as_string = "</svg>"
		MonStreamWriter.WriteLine(ligne_as_string)
		MonStreamWriter.Close()
		End Using


	End Sub


End Class
