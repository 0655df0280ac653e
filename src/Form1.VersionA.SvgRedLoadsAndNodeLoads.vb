' Writes three SVG maps of the road network for the scenario held in scenario_i. The first shows
' link flows as red strokes; the second shows node loads as coloured circles with values; the
' third shows the change in node load against scenario 1 as red or green circles with percentages.
' Each routine recreates its target file, writes the header through
' En_tete_du_fichier_svg_inkscape, draws a twelve-band colour legend, then the links, then the
' node marks, and ends with the closing svg tag. All three read form-level network, flow and load
' arrays and reuse shared scratch fields such as pipo_int_1, x1 to y2 and ligne_as_string, so
' those fields hold leftover values after any call. SVG paints in document order, so each later
' group covers the earlier ones.
Option Strict Off
Option Explicit On
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region "DÃ©claration des constantes"
    ''' <summary>
    ''' These four fixed values (20, 50, 60, 40) are compared in the legend colour ladder alongside
    ''' multiples of col_arbo, and the delta labels use two of them as offsets. They do not change
    ''' with col_arbo.
    ''' </summary>
    Const demi_largeur_4 As Integer = 2 * 10
    Const demi_largeur_17 As Integer = 5 * 10
    Const demi_largeur_19 As Integer = 6 * 10
    Const demi_largeur_trait_legende_40 As Integer = 4 * 10
#End Region
#Region "DÃ©claration des variables"

#End Region
#Region "DÃ©claration des tableaux"
#End Region
#Region "Sous routines"
    ''' <summary>
    ''' Draws every link open to traffic as a red stroke whose width follows its flow in scenario_i,
    ''' over the legend.
    ''' </summary>
    Sub Dessin_du_reseau_des_charges_en_rouge(ByVal fichier As String)

        ' The scenario's width coefficient is kept in a form-level field, and the link loop below
        ' reads it from there. The other two maps read the coefficient array directly.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        ' Any earlier output is removed, so the writer starts from an empty file.
        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        Dim Writer As System.IO.StreamWriter
        Writer = New System.IO.StreamWriter(fichier)
        ' The header goes in before any shape, and every shape below is written between it and the
        ' closing tag.
        En_tete_du_fichier_svg_inkscape(Writer, fichier)
        ' pipo_int_1 is shared scratch. Reset to 0 here, it climbs by col_arbo on each pass, so
        ' band i has pipo_int_1 = i * col_arbo.
        pipo_int_1 = 0
        ' The twelve legend bands are written first, so links and nodes paint over them where they
        ' overlap.
        For i = 1 To 12
            ' This is the default colour. The first band keeps it, because there pipo_int_1 equals
            ' col_arbo and fails every test.
            couleur_trait = "gainsboro"
            pipo_int_1 += col_arbo
            ' Thresholds run from highest to lowest, so the first match wins. With col_arbo = 10,
            ' band 5 has pipo_int_1 = 50: it is not above 110 down through 60, and not above 50,
            ' but it is above 40, so it is yellow. Band 12 at 120 is black.
            If pipo_int_1 > 11 * col_arbo Then
                couleur_trait = "black"
            ElseIf pipo_int_1 > 10 * col_arbo Then
                couleur_trait = "darkred"
            ElseIf pipo_int_1 > 9 * col_arbo Then
                couleur_trait = "red"
            ElseIf pipo_int_1 > 8 * col_arbo Then
                couleur_trait = "tomato"
            ElseIf pipo_int_1 > 7 * col_arbo Then
                couleur_trait = "orange"
            ElseIf pipo_int_1 > demi_largeur_19 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > demi_largeur_17 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > demi_largeur_trait_legende_40 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 3 * col_arbo Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > demi_largeur_4 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > col_arbo Then
                couleur_trait = "palegreen"
            End If
            ' Each band is a horizontal bar 40 * col_arbo long, starting at the margin. Its y is
            ' col_arbo * pipo_int_1, which is i times col_arbo squared, so bars are col_arbo
            ' squared apart.
            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 40 * col_arbo
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            ' Legend stroke width is twice this, 8 * col_arbo, for every band. It is written as
            ' computed, without truncation.
            demi_largeur_trait_dbl = 4 * col_arbo
            ligne_as_string = "<line"
            ligne_as_string += " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
            ligne_as_string += " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
            ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            Writer.WriteLine(ligne_as_string)
        Next i
        ' Link rows start at 1. Only links flagged open to traffic are drawn; the others leave no
        ' trace.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Half width is the flow at index 0 of debits_uvp_link for this scenario times the
                ' coefficient. For example, a flow of 1200 with coefficient 0.01 gives 12, which
                ' is a 24px stroke.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                ' The floor of 1 keeps links with zero or tiny flow visible as a 2px stroke.
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "red"
                ' Endpoints come from the link's start and end node ids, mapped to node rows and
                ' then to display coordinates.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                ' (y1 - y2, x2 - x1) is the direction of travel turned a quarter turn, so it is
                ' perpendicular to the link. A link running the opposite way gets the negated
                ' vector and lands on the other side, so the two directions of a road draw side by
                ' side.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                ' This is the link's own length. The two endpoints must sit at different
                ' positions, because the length is used as a divisor just below.
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = CDbl(System.Math.Sqrt(longueur_du_troncon_dbl))
                ' Normalising and then scaling by half width plus 1 moves the centre line so the
                ' stroke's inner edge sits 1 unit off the node-to-node line. For example, a link
                ' from (0,0) to (100,0) with half width 12 gets offset (0, 13).
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                ' Both ends shift by the same offset, so the drawn line stays parallel to the
                ' link.
                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ligne_as_string = "<line"
                ' Coordinates are truncated toward zero before conversion to Integer, so 12.9
                ' becomes 12 and -0.5 becomes 0.
                ligne_as_string += " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
                ' Unlike the legend, the link stroke width is truncated to whole pixels. For
                ' example, half width 12.7 gives 25.4, written as 25px.
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                Writer.WriteLine(ligne_as_string)

            End If
        Next i

        ' The closing tag ends the document. Close flushes the buffered text and releases the
        ' file.
        ligne_as_string = "</svg>"
        Writer.WriteLine(ligne_as_string)
        Writer.Close()
    End Sub
    ''' <summary>
    ''' Draws the legend, all open links as pale strokes sized by flow, a small grey dot on each
    ''' ordinary node, then circles sized and coloured by node load, then the load values as text.
    ''' </summary>
    Sub Dessin_des_charges_des_noeuds(ByVal fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        Dim Writer As System.IO.StreamWriter
        Writer = New System.IO.StreamWriter(fichier)
        En_tete_du_fichier_svg_inkscape(Writer, fichier)
        ' This is the same twelve-band legend as in the red link map.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 += col_arbo
            If pipo_int_1 > 11 * col_arbo Then
                couleur_trait = "black"
            ElseIf pipo_int_1 > 10 * col_arbo Then
                couleur_trait = "darkred"
            ElseIf pipo_int_1 > 9 * col_arbo Then
                couleur_trait = "red"
            ElseIf pipo_int_1 > 8 * col_arbo Then
                couleur_trait = "tomato"
            ElseIf pipo_int_1 > 7 * col_arbo Then
                couleur_trait = "orange"
            ElseIf pipo_int_1 > demi_largeur_19 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > demi_largeur_17 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > demi_largeur_trait_legende_40 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 3 * col_arbo Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > demi_largeur_4 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > col_arbo Then
                couleur_trait = "palegreen"
            End If
            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 40 * col_arbo
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            demi_largeur_trait_dbl = 4 * col_arbo
            ligne_as_string = "<line"
            ligne_as_string += " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
            ligne_as_string += " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
            ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            Writer.WriteLine(ligne_as_string)
        Next i
        ' Links use the same width rule and perpendicular offset as the red map, so two-way roads
        ' still show as two parallel strokes.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' Same half-width rule as before, but the coefficient is read from the array
                ' rather than the stored field.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                ' Links are drawn in a neutral colour here, so only the node marks carry the
                ' colour scale.
                couleur_trait = "Gainsboro"
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = CDbl(System.Math.Sqrt(longueur_du_troncon_dbl))
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ligne_as_string = "<line"
                ligne_as_string += " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                Writer.WriteLine(ligne_as_string)

            End If
        Next i
        ' Base dots: each existing node that is not under construction, not a zone and not a dead
        ' end gets a grey circle of radius 6. This pass walks ids through row_noeud_du_id_noeud,
        ' while the load passes below apply the same four filters walking rows.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
                    If noeud(row_noeud_du_id_noeud(id)).est_une_zone = False Then
                        If noeud(row_noeud_du_id_noeud(id)).est_impasse = False Then
                            demi_largeur_du_noeud = 6
                            couleur_du_noeud = "grey"
                            ligne_as_string = "<circle"
                            ligne_as_string += " r=" & Chr(34) & CStr(demi_largeur_du_noeud) & Chr(34)
                            ligne_as_string += " cx=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage) & Chr(34)
                            ligne_as_string += " cy=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage) & Chr(34)
                            ligne_as_string += " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                            Writer.WriteLine(ligne_as_string)
                        End If
                    End If
                End If
            End If
        Next id

        ' Load circles come after the base dots and cover them. A dot stays visible only where the
        ' load circle has a radius below 6 or is absent.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            ' Nodes with zero or negative load get no circle and no label, only
                            ' the base dot.
                            If charge_row_noeud(row_i_noeud, scenario_i) > 0 Then
                                ' Radius grows with the square root of the load, so circle area
                                ' follows the load. For example, a load of 2500 gives 50 * 100 =
                                ' 5000, and a coefficient of 0.01 turns that into radius 50.
                                pipo_double_0 = System.Math.Sqrt(charge_row_noeud(row_i_noeud, scenario_i))
                                pipo_double_0 *= 100
                                demi_largeur_du_noeud = CInt(pipo_double_0 * coeff_mult_largeur_trait_dbl(scenario_i))
                                ' The floor of 1 keeps very small loads visible.
                                If demi_largeur_du_noeud < 1 Then
                                    demi_largeur_du_noeud = 1
                                End If
                                couleur_du_noeud = "grey"
                                ' Bands are 500 wide, tested from the top down, and the first
                                ' match wins. A load of 2500 is not above 2500 but is above 2000,
                                ' so it is khaki. Loads above 0 up to and including 5 stay grey.
                                If charge_row_noeud(row_i_noeud, scenario_i) > 5000 Then
                                    couleur_du_noeud = "black"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 4500 Then
                                    couleur_du_noeud = "darkred"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 4000 Then
                                    couleur_du_noeud = "red"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 3500 Then
                                    couleur_du_noeud = "tomato"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 3000 Then
                                    couleur_du_noeud = "orange"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 2500 Then
                                    couleur_du_noeud = "gold"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 2000 Then
                                    couleur_du_noeud = "khaki"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 1500 Then
                                    couleur_du_noeud = "yellow"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 1000 Then
                                    couleur_du_noeud = "limegreen"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 500 Then
                                    couleur_du_noeud = "lawngreen"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 5 Then
                                    couleur_du_noeud = "palegreen"
                                End If
                                ligne_as_string = "<circle"
                                ligne_as_string += " r=" & Chr(34) & CStr(demi_largeur_du_noeud) & Chr(34)
                                ligne_as_string += " cx=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage) & Chr(34)
                                ligne_as_string += " cy=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage) & Chr(34)
                                ligne_as_string += " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                                Writer.WriteLine(ligne_as_string)
                            End If
                        End If
                    End If
                End If
            End If
        Next row_i_noeud

        ' The third pass writes each load as a number after all circles, so the text sits on top.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            If charge_row_noeud(row_i_noeud, scenario_i) > 0 Then
                                ' Font size uses factor 50, half the circle's 100. A load of 2500
                                ' with coefficient 0.01 gives 25px, half of radius 50.
                                pippox_double = System.Math.Sqrt(charge_row_noeud(row_i_noeud, scenario_i))
                                pippox_double *= 50
                                pippox_double *= coeff_mult_largeur_trait_dbl(scenario_i)
                                taille_texte = CInt(Fix(pippox_double))
                                ' The text anchor is 30 left and 30 up from the node centre,
                                ' whatever the font size.
                                ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage - 30) & Chr(34)
                                ligne_as_string += " y=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage - 30) & Chr(34)
                                ligne_as_string += " stroke=" & Chr(34) & "grey" & Chr(34)
                                ligne_as_string += " font-size=" & Chr(34) & CInt(taille_texte) & "px" & Chr(34) & ">"
                                ' The load is truncated to a whole number for display, so 2499.8
                                ' shows as 2499.
                                ligne_as_string += CInt(Fix(charge_row_noeud(row_i_noeud, scenario_i))) & ""
                                ligne_as_string += "</text>"
                                Writer.WriteLine(ligne_as_string)
                            End If
                        End If
                    End If
                End If
            End If
        Next row_i_noeud

        ' Closing tag and release of the file, as in the red map.
        ligne_as_string = "</svg>"
        Writer.WriteLine(ligne_as_string)
        Writer.Close()
    End Sub
    ''' <summary>
    ''' Compares each node's load in scenario_i with scenario 1, which is the reference. It draws
    ''' the legend, grey links and grey dots, then red circles where load rose and limegreen where
    ''' it fell, with the change in percent. When scenario_i is 1, every difference is 0, so only
    ''' the legend, links and dots appear.
    ''' </summary>
    Sub Dessin_des_delta_charges_des_noeuds(ByVal fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        Dim Writer As System.IO.StreamWriter
        Writer = New System.IO.StreamWriter(fichier)
        En_tete_du_fichier_svg_inkscape(Writer, fichier)
        ' This is the same legend as in the other two maps.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 += col_arbo
            If pipo_int_1 > 11 * col_arbo Then
                couleur_trait = "black"
            ElseIf pipo_int_1 > 10 * col_arbo Then
                couleur_trait = "darkred"
            ElseIf pipo_int_1 > 9 * col_arbo Then
                couleur_trait = "red"
            ElseIf pipo_int_1 > 8 * col_arbo Then
                couleur_trait = "tomato"
            ElseIf pipo_int_1 > 7 * col_arbo Then
                couleur_trait = "orange"
            ElseIf pipo_int_1 > demi_largeur_19 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > demi_largeur_17 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > demi_largeur_trait_legende_40 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 3 * col_arbo Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > demi_largeur_4 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > col_arbo Then
                couleur_trait = "palegreen"
            End If
            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 40 * col_arbo
            y1 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            y2 = marge_des_graphes_en_metre + col_arbo * pipo_int_1
            demi_largeur_trait_dbl = 4 * col_arbo
            ligne_as_string = "<line"
            ligne_as_string += " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
            ligne_as_string += " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
            ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            Writer.WriteLine(ligne_as_string)
        Next i
        ' Grey link backdrop, identical to the load map.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "Gainsboro"
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = CDbl(System.Math.Sqrt(longueur_du_troncon_dbl))
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ligne_as_string = "<line"
                ligne_as_string += " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                Writer.WriteLine(ligne_as_string)
            End If
        Next i

        ' Here the base dots are walked by row rather than by id.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            demi_largeur_du_noeud = 6
                            couleur_du_noeud = "grey"
                            ligne_as_string = "<circle"
                            ligne_as_string += " r=" & Chr(34) & CStr(demi_largeur_du_noeud) & Chr(34)
                            ligne_as_string += " cx=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage) & Chr(34)
                            ligne_as_string += " cy=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage) & Chr(34)
                            ligne_as_string += " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                            Writer.WriteLine(ligne_as_string)
                        End If
                    End If
                End If
            End If
        Next row_i_noeud

        ' Change circles are written after the base dots, so they cover them.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            ' The absolute difference is rounded to Integer. A difference of half
                            ' a unit or less rounds to 0 and is skipped below.
                            pipo_int_1 = CInt(charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1))
                            If pipo_int_1 < 0 Then
                                pipo_int_1 = -pipo_int_1
                            End If
                            If pipo_int_1 <> 0 Then
                                ' Only junctions with more than two branches in this scenario are
                                ' marked. A node on a plain two-branch route is left out even if
                                ' its load changed.
                                If nombre_de_branches_du_carrefour(noeud(row_i_noeud).id_noeud, scenario_i) > 2 Then
                                    ' Factor 350 makes change circles larger than load circles for
                                    ' the same value. For example, a change of 400 gives 20 * 350
                                    ' = 7000, which is radius 70 with coefficient 0.01.
                                    pipo_double_0 = System.Math.Sqrt(pipo_int_1)
                                    pipo_double_0 *= 350
                                    demi_largeur_du_noeud = CInt(pipo_double_0 * coeff_mult_largeur_trait_dbl(scenario_i))
                                    If demi_largeur_du_noeud < 1 Then
                                        demi_largeur_du_noeud = 1
                                    End If
                                    ' Grey never survives this step, because a nonzero rounded
                                    ' difference means the two loads differ. The circle is red
                                    ' when load rose and limegreen when it fell.
                                    couleur_du_noeud = "grey"
                                    If charge_row_noeud(row_i_noeud, scenario_i) > charge_row_noeud(row_i_noeud, 1) Then
                                        couleur_du_noeud = "red"
                                    Else
                                        couleur_du_noeud = "limegreen"
                                    End If
                                    ligne_as_string = "<circle"
                                    ligne_as_string += " r=" & Chr(34) & CStr(demi_largeur_du_noeud) & Chr(34)
                                    ligne_as_string += " cx=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage) & Chr(34)
                                    ligne_as_string += " cy=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage) & Chr(34)
                                    ligne_as_string += " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                                    Writer.WriteLine(ligne_as_string)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next row_i_noeud
        ' The label pass repeats the same filters, so each labelled node also has a change circle.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            pipo_int_1 = CInt(charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1))
                            If pipo_int_1 < 0 Then
                                pipo_int_1 = -pipo_int_1
                            End If
                            If pipo_int_1 <> 0 Then
                                If nombre_de_branches_du_carrefour(noeud(row_i_noeud).id_noeud, scenario_i) > 2 Then
                                    ' Font size is the difference's square root times 120 and the
                                    ' coefficient, truncated. A change of 400 with coefficient
                                    ' 0.01 gives 20 * 120 * 0.01 = 24px.
                                    pippox_double = System.Math.Sqrt(pipo_int_1)
                                    pippox_double *= 120
                                    demi_largeur_du_noeud = CInt(Fix(pippox_double * coeff_mult_largeur_trait_dbl(scenario_i)))
                                    taille_texte = demi_largeur_du_noeud
                                    ' The label anchor sits 40 left of and 20 below the node
                                    ' centre, taken from the shared constants.
                                    ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage - demi_largeur_trait_legende_40) & Chr(34)
                                    ligne_as_string += " y=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage + demi_largeur_4) & Chr(34)
                                    ligne_as_string += " stroke=" & Chr(34) & "grey" & Chr(34)
                                    ligne_as_string += " font-size=" & Chr(34) & CInt(taille_texte) & "px" & Chr(34) & ">"
                                    ' Percent change against scenario 1, divided by the reference
                                    ' load and truncated toward zero. A change from 2000 to 2300
                                    ' gives 15 %, and 2000 to 1690 gives -15.5, shown as -15 %.
                                    ligne_as_string += CStr(Math.Truncate(100 * ((charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1)) / charge_row_noeud(row_i_noeud, 1)))) & " %"
                                    ligne_as_string += "</text>"
                                    Writer.WriteLine(ligne_as_string)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next row_i_noeud
        ' The closing tag ends the delta map, and Close releases the file.
        ligne_as_string = "</svg>"
        Writer.WriteLine(ligne_as_string)
        Writer.Close()
    End Sub
#End Region
End Class
