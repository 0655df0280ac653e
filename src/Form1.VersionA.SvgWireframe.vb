' Exports and draws a road network held in shared form-level arrays. One method writes a
' semicolon-separated table of links with WKT geometry for QGIS. Another derives a stroke-width
' scale from the largest capacity. A third spreads signed travel times from an isochrone node, and
' the last writes an SVG wireframe of grid, links, labels and nodes. The methods talk only through
' shared fields such as scenario_i, ligne_as_string and pipo_double_0. The drawing reads
' coeff_mult_largeur_trait_dbl(scenario_i), so Calcul_base_largeur_traits_pour_svg must run first
' for the same scenario_i.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.IO.Compression

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Any existing file is deleted and a new StreamWriter recreates it, so each call writes the
    ''' whole table from scratch: one header row, then one row per link row 1 to row_max_link.
    ''' </summary>
    Public Sub Fichier_qgis_reseau_par_mode(ByVal fichier As String)
		If System.IO.File.Exists(fichier) Then
			System.IO.File.Delete(fichier)
		End If
		Dim objWriter_01 As New System.IO.StreamWriter(fichier)

		' The header holds 20 fixed columns plus one per scenario, and each data row below appends
		' exactly as many fields in the same order, so a column added here needs a matching field
		' in the link loop.
		ligne_as_string = "WKT"
		ligne_as_string += ";Row_qgis"
		ligne_as_string = ligne_as_string & ";vide"
		ligne_as_string = ligne_as_string & ";Zone"
		ligne_as_string = ligne_as_string & ";Noeud_A"
		ligne_as_string = ligne_as_string & ";Noeud_B"
		ligne_as_string = ligne_as_string & ";Longeur"
		ligne_as_string = ligne_as_string & ";Category"
		ligne_as_string = ligne_as_string & ";Capacity"
		ligne_as_string = ligne_as_string & ";V_a_vide"
		ligne_as_string = ligne_as_string & ";Pen_VLx100"
		ligne_as_string = ligne_as_string & ";Pen_PLx100"
		ligne_as_string = ligne_as_string & ";Pen_TCx100"
        ligne_as_string = ligne_as_string & ";Avec_arbo"
        ligne_as_string = ligne_as_string & ";TV_HPM"
        ligne_as_string = ligne_as_string & ";perso1"
        ligne_as_string = ligne_as_string & ";TV_HPS"
        ligne_as_string = ligne_as_string & ";perso2"
        ligne_as_string = ligne_as_string & ";TV_JO"
        ligne_as_string = ligne_as_string & ";perso3"

        ' scenario_i is a shared field, so after this loop and the per-link loops below it holds
        ' the value these loops leave, not the caller's scenario.
        For scenario_i = 1 To nbre_de_scenarios
			ligne_as_string = ligne_as_string & ";R_" & reseau_nom(scenario_i)
		Next 'scenario_i
		objWriter_01.WriteLine(ligne_as_string)

        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
                ' The column headed "vide" gets the start node id only when the link is a virtual
                ' connector leaving a zone; every other link writes an empty field so the column
                ' count stays fixed.
                If link_1_fixe(i).est_connecteur_virtuel And noeud(noeud_row_depart_du_row_link(i)).est_une_zone Then
                    ligne_as_string = ligne_as_string & ";" & noeud_id_depart_du_row_link(i)
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                ' The column headed "Zone" gets the arrival node id only for a virtual connector
                ' entering a zone.
                If link_1_fixe(i).est_connecteur_virtuel And noeud(noeud_row_arrivee_du_row_link(i)).est_une_zone Then
                    ligne_as_string = ligne_as_string & ";" & noeud_id_arrivee_du_row_link(i)
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                ligne_as_string = ligne_as_string & ";" & noeud_id_depart_du_row_link(i)
                ligne_as_string = ligne_as_string & ";" & noeud_id_arrivee_du_row_link(i)
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).longueur_reelle_en_m
                ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).id
                ' Links whose category id equals col_arbo leave capacity and free speed blank.
                If Not categorie_troncons(link_1_fixe(i).row_category).id = col_arbo Then
                    ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).capacity_heure
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If

                If Not categorie_troncons(link_1_fixe(i).row_category).id = col_arbo Then
                    ' The speed is stored in m/s and converted to km/h, then truncated: 13.9 m/s
                    ' gives 50.04, written as 50.
                    ligne_as_string = ligne_as_string & ";" & Math.Truncate(categorie_troncons(link_1_fixe(i).row_category).vitesse_en_ms_a_vide * 3.6)
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If

                ' A cost factor of 100 (x100 scale, so 1.0) is the neutral value and is written as
                ' blank; only penalties or bonuses appear in the file.
                If Not link_1_fixe(i).cost_factor_x100_troncon_VL = 100 Then
                    ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_VL
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                If Not link_1_fixe(i).cost_factor_x100_troncon_PL = 100 Then
                    ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_PL
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                If Not link_1_fixe(i).cost_factor_x100_troncon_TC = 100 Then
                    ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_TC
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If

                If link_1_fixe(i).est_arbo > 0 Then
                    ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).est_arbo
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If

                ' Counts come from scenario 1 only, and a zero or negative count is left blank;
                ' each count is followed by an empty field that fills the perso column after it.
                If link_2_suite(1, i).comptages_hpm > 0 Then
                    ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hpm
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                ligne_as_string = ligne_as_string & ";" & ""

                If link_2_suite(1, i).comptages_hps > 0 Then
                    ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hps
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                ligne_as_string = ligne_as_string & ";" & ""


                If link_2_suite(1, i).comptages_jo > 0 Then
                    ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_jo
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
                ligne_as_string = ligne_as_string & ";" & ""

                ' Each scenario adds one field, which holds type_sub_parent_i as it stands after
                ' the call when link_ouvert_au_sub_parent returns True, and is empty otherwise.
                For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";"
                    If link_ouvert_au_sub_parent(scenario_i, i, type_sub_parent_i) Then
                        ligne_as_string = ligne_as_string & type_sub_parent_i
                    Else
                        ligne_as_string = ligne_as_string & ""
                    End If
                Next 'scenario_i
                objWriter_01.WriteLine(ligne_as_string)
        Next 'i
		objWriter_01.Close()
	End Sub

	''' <summary>
	''' The scale is kept per scenario in coeff_mult_largeur_trait_dbl and is later halved by
	''' Dessin_du_reseau_fil_de_fer to give half stroke widths.
	''' </summary>
	Public Sub Calcul_base_largeur_traits_pour_svg()
		' Virtual connectors are skipped, so their capacity never sets the scale. Because the
		' maximum starts at 0, only positive capacities raise it.
		capacite_max_link = 0
		For i = 1 To row_max_link
			If Not link_1_fixe(i).est_connecteur_virtuel Then
				If link_1_fixe(i).capacity > capacite_max_link Then
					capacite_max_link = link_1_fixe(i).capacity
				End If
			End If
		Next 'i
		' The scale grows with the square root of the network area and shrinks with the largest
		' capacity. With coeff 10, a 20000 by 20000 extent and a max capacity of 2000, it gives 10
		' * 20000 / 2000 / 10000 = 0.01. The drawing halves that to 0.005, so a 2000-capacity link
		' gets a half width of 10.
		pipo_double_0 = coeff_largeur_trait_x
		pipo_double_0 *= Math.Sqrt(CDbl(amplitude_x_reseau) * CDbl(amplitude_y_reseau))
		pipo_double_0 /= capacite_max_link
		pipo_double_0 /= 10000
		coeff_mult_largeur_trait_dbl(scenario_i) = pipo_double_0
	End Sub


	''' <summary>
	''' Cost 0 marks a node not yet reached. The first sweep gives positive seconds from
	''' noeud_isochrone to downstream nodes, and the second gives negative seconds to upstream nodes
	''' that lead to it.
	''' </summary>
	Public Sub Calcul_isochrones_a_terminer()
		For row_i_noeud = 1 To row_max_noeud
			cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) = 0
		Next 'row_i_noeud

    ' Each Do sweep relaxes every link once, Bellman-Ford style. The loop runs
    ' longueur_max_chemin_parametre + 1 times when that value is at least 0, so paths with more
    ' links than that may keep no value or a longer time. loop_max records the largest sweep count
    ' seen.
    loop_i = 0

    Do
      loop_i = loop_i + 1
      If loop_max < loop_i Then
        loop_max = loop_i
      End If

      For i = 1 To row_max_link
        ' A link spreads time only if it is open to VL/PL traffic, has a positive loaded travel
        ' time and starts at a reached node or the isochrone node. Its arrival node must not be
        ' the isochrone node, so that node stays at 0 through both sweeps.
        If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso (cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) > 0 Or noeud_row_depart_du_row_link(i) = noeud_isochrone) AndAlso noeud_row_arrivee_du_row_link(i) <> noeud_isochrone AndAlso link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s > 0 Then
          pipo_double_0 = cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i))
          pipo_double_0 += link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
          ' The smaller time is kept. From the isochrone node, links of 90 s to C and 30 s from C
          ' to D give D 120. A direct 100 s link to D then lowers D to 100.
          If cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) = 0 Or cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) > pipo_double_0 Then
            cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) = pipo_double_0
          End If
        End If
      Next 'i
      ' The generalised link costs are recomputed after every forward sweep, before the next one
      ' runs.
      Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours()

    Loop While loop_i <= longueur_max_chemin_parametre

    loop_i = 0

    Do
      loop_i = loop_i + 1
      If loop_max < loop_i Then
        loop_max = loop_i
      End If

      For i = 1 To row_max_link
        ' The backward sweep walks links into nodes with negative time or into the isochrone node
        ' itself. A link of 120 s into the isochrone node gives its start node -120, and a 60 s
        ' link into that node gives -180.
        If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso (cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) < 0 Or noeud_row_arrivee_du_row_link(i) = noeud_isochrone) AndAlso noeud_row_depart_du_row_link(i) <> noeud_isochrone AndAlso link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s > 0 Then
          pipo_double_0 = cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i))
          pipo_double_0 -= link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
          ' Among negatives, the value closest to zero (the shortest time to reach the isochrone
          ' node) is kept. A node already holding a positive forward time is never overwritten,
          ' because a positive value is never below a negative candidate.
          If cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) = 0 Or cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) < pipo_double_0 Then
            cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) = pipo_double_0
          End If
        End If
      Next 'i

    Loop While loop_i <= longueur_max_chemin_parametre

  End Sub

	''' <summary>
	''' The SVG is written in painting order, so later elements cover earlier ones: grid, link
	''' lines, category labels, node squares, node ids, then zone names. The Finally block closes
	''' the writer even if writing throws.
	''' </summary>
	Public Sub Dessin_du_reseau_fil_de_fer(ByVal fichier As String)

		' The per-scenario scale is halved here because the values built from it are half widths.
		coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i) / 2
		If System.IO.File.Exists(fichier) Then
			System.IO.File.Delete(fichier)
		End If
		Dim objWriter_01 As New System.IO.StreamWriter(fichier)
		Try

		' The header is written before any element; the closing </svg> tag is written after the
		' last one.
		En_tete_du_fichier_svg_inkscape(objWriter_01, fichier)

		' Because these are Do ... Loop While loops, the line at 0 is always drawn, even when the
		' frame size is 0 or negative. The thin silver grid lines are 100 units apart.
		ordonnee_ligne = 0
		Do
			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string & " x1=" & Chr(34) & cadre_reseau_x1_egal_0 & Chr(34) & " y1=" & Chr(34) & ordonnee_ligne & Chr(34)
			ligne_as_string = ligne_as_string & " x2=" & Chr(34) & cadre_reseau_x2_positif & Chr(34) & " y2=" & Chr(34) & ordonnee_ligne & Chr(34)
			ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & "silver" & Chr(34) & " stroke-width=" & Chr(34) & "1px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
			objWriter_01.WriteLine(ligne_as_string)

			ordonnee_ligne = ordonnee_ligne + 100
		Loop While ordonnee_ligne <= cadre_reseau_y2_positif

		abscisse_ligne = 0
		Do
			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string & " x1=" & Chr(34) & abscisse_ligne & Chr(34) & " y1=" & Chr(34) & cadre_reseau_y1_egal_0 & Chr(34)
			ligne_as_string = ligne_as_string & " x2=" & Chr(34) & abscisse_ligne & Chr(34) & " y2=" & Chr(34) & cadre_reseau_y2_positif & Chr(34)
			ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & "silver" & Chr(34) & " stroke-width=" & Chr(34) & "1px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
			objWriter_01.WriteLine(ligne_as_string)

			abscisse_ligne = abscisse_ligne + 100
		Loop While abscisse_ligne <= cadre_reseau_x2_positif

		' A second pass draws 5px silver lines every 500 units on top of the thin grid.
		ordonnee_ligne = 0
		Do
			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string & " x1=" & Chr(34) & cadre_reseau_x1_egal_0 & Chr(34) & " y1=" & Chr(34) & ordonnee_ligne & Chr(34)
			ligne_as_string = ligne_as_string & " x2=" & Chr(34) & cadre_reseau_x2_positif & Chr(34) & " y2=" & Chr(34) & ordonnee_ligne & Chr(34)
			ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & "silver" & Chr(34) & " stroke-width=" & Chr(34) & "5px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
			objWriter_01.WriteLine(ligne_as_string)

			ordonnee_ligne = ordonnee_ligne + 500
		Loop While ordonnee_ligne <= cadre_reseau_y2_positif

		abscisse_ligne = 0
		Do
			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string & " x1=" & Chr(34) & abscisse_ligne & Chr(34) & " y1=" & Chr(34) & cadre_reseau_y1_egal_0 & Chr(34)
			ligne_as_string = ligne_as_string & " x2=" & Chr(34) & abscisse_ligne & Chr(34) & " y2=" & Chr(34) & cadre_reseau_y2_positif & Chr(34)
			ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & "silver" & Chr(34) & " stroke-width=" & Chr(34) & "5px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
			objWriter_01.WriteLine(ligne_as_string)

			abscisse_ligne = abscisse_ligne + 500
		Loop While abscisse_ligne <= cadre_reseau_x2_positif

        ' The half width is capacity times the halved scale, truncated, with a floor of 1 so
        ' low-capacity links stay visible. Virtual connectors get a fixed 20 before truncation.
        For i = 1 To row_max_link
            If Not link_1_fixe(i).est_connecteur_virtuel Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            demi_largeur_trait_dbl = Math.Truncate(pippox_double)
            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            couleur_trait = "black"
            ' Links closed to VL/PL traffic in the current scenario are drawn orange instead of
            ' black.
            If Not link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                couleur_trait = "orange"
            End If

            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

            ' The vector (y1 - y2, x2 - x1) is the link direction turned by 90 degrees. A link in
            ' the opposite direction gets the opposite vector, so the two directions of a road are
            ' drawn side by side, not on top of each other.
            decalage_x = -y2 + y1 	'le decalage_x( du troncon a) doit etre perpendiculaire à la dif de longitude : rotation anti horaire de 90 degrés 	
            decalage_y = -x1 + x2 	'le decalage_y(du troncon b) doit etre perpendiculaire à la dif de latitude  _ : rotation horaire de 90 degrés 	

            'inclinaison du trononcon
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
            ' The offset is normalised and scaled to the half width plus 1. For A(0,0), B(100,0)
            ' and half width 4, the vector (0,100) becomes (0,1) and then (0,5), so A to B is
            ' drawn at y = 5 and B to A at y = -5.
            decalage_x = decalage_x / longueur_du_troncon_dbl 	'le decalage doit etre perpendiculaire et applique à la demi largeur du troncon
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1) 	'le decalage doit etre perpendiculaire et applique à la demi largeur du troncon
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

            x1 = x1 + decalage_x
            x2 = x2 + decalage_x
            y1 = y1 + decalage_y
            y2 = y2 + decalage_y

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Math.Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Math.Truncate(y1)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Math.Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Math.Truncate(y2)) & Chr(34)
            ' The stroke width written is the half width itself, not twice it.
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & demi_largeur_trait_dbl & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter_01.WriteLine(ligne_as_string)
        Next 'i

        ' The label font size is taken from col_arbo as it stands.
        taille_texte = col_arbo
        For i = 1 To row_max_link
            If Not link_1_fixe(i).est_connecteur_virtuel Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            demi_largeur_trait_dbl = Math.Truncate(pippox_double)
            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If

            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

            ' Each label starts at the link midpoint and is pushed out by twice the perpendicular
            ' offset, so it sits beyond its own line on that direction's side.
            coord_x = x1 + x2
            coord_x = coord_x / 2
            coord_y = y1 + y2
            coord_y = coord_y / 2

            decalage_x = -y2 + y1 	'le decalage_x( du troncon a) doit etre perpendiculaire à la dif de longitude : rotation anti horaire de 90 degrés 	
            decalage_y = -x1 + x2 	'le decalage_y(du troncon b) doit etre perpendiculaire à la dif de latitude  _ : rotation horaire de 90 degrés 	

            'inclinaison du trononcon
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
            decalage_x = decalage_x / longueur_du_troncon_dbl 	'le decalage doit etre perpendiculaire et applique à la demi largeur du troncon
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1) 	'le decalage doit etre perpendiculaire et applique à la demi largeur du troncon
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

            coord_x = coord_x + 2 * decalage_x
            coord_x = Math.Truncate(coord_x)
            coord_y = coord_y + 2 * decalage_y
            coord_y = Math.Truncate(coord_y)

            ligne_as_string = "<text x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
            ' The label text is the link's row_category index, not the category id written in the
            ' QGIS table.
            ligne_as_string = ligne_as_string & CStr(link_1_fixe(i).row_category) & ""
            ligne_as_string = ligne_as_string & "</text>"
            objWriter_01.WriteLine(ligne_as_string)
        Next 'i

        ' Nodes are visited by id from 1 to num_id_noeud_max, mapped to rows through
        ' row_noeud_du_id_noeud. Only rows flagged noeud_existe are drawn.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                demi_largeur_du_noeud = 5
                couleur_du_noeud = "grey"
                ' The colour is set by intersection type, and a zone flag overrides it; any other
                ' type stays grey.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    couleur_du_noeud = "lime"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    couleur_du_noeud = "silver"
                End If
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    couleur_du_noeud = "fuchsia"
                End If
                ' The half size is reset to 5 for each node before scaling, so the scaling never
                ' compounds. With coeff_taille_noeud 20 it becomes 10, a 20 by 20 square centred
                ' on the node.
                demi_largeur_du_noeud = CInt(coeff_taille_noeud / 10 * demi_largeur_du_noeud)
                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                objWriter_01.WriteLine(ligne_as_string)
            End If
        Next 'id

        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                ' Node ids are written slightly right of and below the node point, at a third of
                ' taille_texte_numero_noeud.
                ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 4 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 8 & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " font-size=" & Chr(34) & CInt(taille_texte_numero_noeud / 3) & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & CStr(id) & ""
                ligne_as_string = ligne_as_string & "</text>"
                objWriter_01.WriteLine(ligne_as_string)
            End If
        Next 'id
    
        ' Zone labels use a third of demi_largeur_17 as font size, and sit further right (+15)
        ' than node ids so the two texts do not overlap.
        taille_texte = demi_largeur_17
        For j = 1 To row_max_zone
			If zone_existe_row(j) Then
				' Zones whose node id is not positive have no node to anchor a label and are
				' skipped.
				If noeud_id_de_la_zone_row_zone(j) > 0 Then
					id_noeud = noeud_id_de_la_zone_row_zone(j)
					ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 15 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 8 & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " font-size=" & Chr(34) & CInt(taille_texte / 3) & "px" & Chr(34) & ">"
					ligne_as_string = ligne_as_string & "Zone " & CStr(j) & ""
					ligne_as_string = ligne_as_string & "</text>"
					objWriter_01.WriteLine(ligne_as_string)
				End If
			End If
		Next 'j

		ligne_as_string = "</svg>"
		objWriter_01.WriteLine(ligne_as_string)

		Finally
			objWriter_01.Close()
		End Try
	End Sub

End Class
