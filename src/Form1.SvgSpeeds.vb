Option Strict On
Option Explicit On
Imports System.Math
Imports System.IO


Partial Public Class Form1
    Inherits Form


#Region "                  ..............Déclaration des variables partagées "


    '..........Indices pour scanner les lignes de tableaux ou dans les structures

    '..........Pour lire les temps de simu


    '...... id utilisé notamment pour la définition des couleurs des noeuds de la matrices des liens


    '.......Le coefficient unique de taille des traits, fixé interactivent le 22/10/2013



    ''''''


    'et pour créer le réseau de liens
    '''''''''''''''''''''''''''''''''''''''''''''''''''


    '..........Zone présente ou absente


    '...................De 1 à num_id_noeud_max

    '.....Pour dessin svg

#End Region

    '..........Déclaration et dimensionnement DEs structure pour contenir TOUS LES DETAILS des Nodes, Zones, Liens et Mode de déplâcements


    '''Dessins de Grids par module methodes et organisations
    '''
    ''
    '''''
    '''''Normalisation des type d'intersection
#Region "             .....................Dessin_svg_du_reseau_avec_vitesses_a_vide_des_troncons "

    ''' <summary>
    ''' Writes one SVG map for scenario scenario_i, with colour and label taken from each link's
    ''' empty-network speed. scenario_i must be a valid index into coeff_mult_largeur_trait_dbl and
    ''' into the first dimension of link_2_suite. The shared loop and drawing fields are left
    ''' holding the last values used.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_avec_vitesses_a_vide_des_troncons(fichier As String)

        ' Per-scenario width coefficient. scenario_i must already be set.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        '''Ouverture en écriture et vidage
        Dim fw As New StreamWriter(fichier)
        Try

        ' Elements are written in paint order: link strokes, speed labels, node squares, node
        ' numbers, zone labels. In SVG later elements cover earlier ones, so moving a block
        ' changes what stays visible.
        En_tete_du_fichier_svg_inkscape(fw, fichier)


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''Liens'''''''''''


        '''''''Dessin des traits normaux''''''''''''''''''''''''''''''''

        For i = 1 To row_max_link_dont_connecteurs

            If link_1_fixe(i).est_connecteur_virtuel = False Then

                pippox_double = (link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl)


            Else   'Si connecteur
                pippox_double = 20

            End If


            ' Half the stroke width is capacity times the scenario coefficient, truncated and at
            ' least 1. The stroke-width written below is twice it. Example: capacity 1.5 with
            ' coefficient 4 gives 6, a 12 px stroke. Connectors always get 20, a 40 px stroke.
            demi_largeur_trait_dbl = Truncate(pippox_double)

            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If


            couleur_trait = "gainsboro"
            ' Metres per second times 3.6 is km/h, and CInt rounds to nearest with halves to even.
            ' Example: 13.9 m/s gives 50.04, which is shown as 50 and coloured orange.
            pipo_int_1 = CInt(link_1_fixe(i).vitesse_en_ms_a_vide * 3.6)

            ' Closed links and connectors keep gainsboro whatever their speed. Bands are 10 km/h
            ' wide up to 80, then 80 to 99, 100 to 119, and 120 and up.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso link_1_fixe(i).est_connecteur_virtuel = False Then


                If pipo_int_1 < 10 Then
                    couleur_trait = "black"
                ElseIf pipo_int_1 < 20 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 < 30 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 < 40 Then
                    couleur_trait = "tomato" '''30 a 39
                ElseIf pipo_int_1 < 50 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 < 60 Then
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
                    couleur_trait = "palegreen" '''Plus de 120
                End If

            End If

            ' Each end row is turned into its node id and looked up again through
            ' row_noeud_du_id_noeud, so that table must map every link end id to a row with
            ' display coordinates.
            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            'la position du point de la node reste le centre de tous les traits arrivant a la meme node
            'Vecteur orthogonle VO de x=-y2+y1  et y=-x1+x2
            'sa longueur = sqrt(x*2+y*2)
            decalage_x = -EndY + StartY
            ' This perpendicular flips sign when start and end swap, so the two directions of a
            ' two-way link are pushed to opposite sides of the node-to-node axis instead of
            ' overlapping. Example: (0,0) to (100,0) with half-width 4 gives (0,100), scaled to
            ' (0,5). The reverse link gets (0,-5), so the two 8 px strokes sit 10 px apart with a
            ' 2 px gap.
            decalage_y = -StartX + EndX


            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

            ' Needs distinct display coordinates for the two end nodes. With zero length this
            ' division gives NaN, and the CInt calls further down throw OverflowException.
            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= (demi_largeur_trait_dbl + 1)

            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= (demi_largeur_trait_dbl + 1)

            StartX += decalage_x
            EndX += decalage_x

            StartY += decalage_y
            EndY += decalage_y


            ligne_as_string = "<line"

            ligne_as_string = ligne_as_string & " x1=""" & CInt(StartX) & """ y1=""" & CInt(StartY) & """"

            ligne_as_string = ligne_as_string & " x2=""" & CInt(EndX) & """ y2=""" & CInt(EndY) & """"

            ' Butt caps stop the stroke exactly at the shifted end points, with no extension past
            ' them.
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"

            'Format  de la ligne <line x1="200" y1="50" x2="300" y2="250" fill="none" stroke="#EA6464" stroke-width="30" stroke-dasharray="none"/>
            fw.WriteLine(ligne_as_string)

        Next


        'Pour les vitesses on réinitialise taille_texte car ell' a été modifiée dans l'écriture des parcours 
        taille_texte = 60


        For i = 1 To row_max_link_dont_connecteurs

            ' Labels only open links with a positive empty speed. Connectors are not excluded
            ' here, so an open connector gets a label too.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso link_1_fixe(i).vitesse_en_ms_a_vide > 0 Then

                If link_1_fixe(i).est_connecteur_virtuel = False Then


                    pippox_double = (link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl)


                Else   'Si connecteur
                    pippox_double = 20

                End If

                demi_largeur_trait_dbl = Truncate(pippox_double)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1.0
                End If

                pipo_int_2 = CInt(link_1_fixe(i).vitesse_en_ms_a_vide * 3.6)


                StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
                StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
                EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
                EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

                ' Label anchor starts at the midpoint of the unshifted link.
                coord_x = StartX + EndX
                coord_x /= 2
                coord_y = StartY + EndY
                coord_y /= 2


                decalage_x = -EndY + StartY
                decalage_y = -StartX + EndX

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

                'Réutilisée pour ecrire la vitesse de circulation sur le troncon
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= (demi_largeur_trait_dbl + 1)

                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= (demi_largeur_trait_dbl + 1)

                'On décale encore path rapport au premier cas
                coord_x = Truncate(coord_x + (2 * decalage_x))
                ' Twice the stroke offset puts the label past the drawn stroke, on the same side
                ' as its own link. Example: midpoint (50,0) with offset (0,5) gives (50,10).
                coord_y = Truncate(coord_y + (2 * decalage_y))

                ligne_as_string = "<text x=""" & CInt(coord_x) & """ y=""" & CInt(coord_y) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"

                ligne_as_string &= pipo_int_2

                ligne_as_string &= "</text>"

                fw.WriteLine(ligne_as_string)

            End If

        Next

        ''''''''''################################################################
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''Noeuds


        For id = 1 To num_id_noeud_max
            ' Loops over every id up to num_id_noeud_max, so row_noeud_du_id_noeud needs an entry
            ' for each of them. Unused ids are skipped through noeud_existe.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                ' Default for any type not matched below. The checks run in order and the zone
                ' check comes last, so a zone node is always a 24 px fuchsia square whatever its
                ' intersection type.
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"  'rien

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

                'Voir si rien et Sinon
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If

                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ' x and y are shifted by the half-width so the square is centred on the node.
                ' Example: a zone at x 110 gives x 98 and width 24.
                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                'NC410 = <rect width="20" height="20" x="110" y="170" fill="yellow"/>  dansle sens x puis y
                fw.WriteLine(ligne_as_string)
            End If
        Next


        'Les numéros des node apres pour ne pas être masqués
        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                ' The number sits 10 right of and 20 below the node centre. The font size comes from
                ' taille_texte_numero_noeud, which this method never sets.
                ligne_as_string = "<text x=""" & CInt(Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10) & """ y=""" & CInt(Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ' id is the node id, not its row.
                ligne_as_string &= id
                ligne_as_string &= "</text>"

                fw.WriteLine(ligne_as_string)

            End If
        Next


        '''ECriture des Zones
        taille_texte = 50  ''''Utilisé également plus loin, optimisé

        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then

                ' Zone rows whose node id is zero or less get no label. The label is offset 50
                ' right and 20 down, and its font size is also 50.
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=""" & CInt(Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50) & """ y=""" & CInt(Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & CInt(taille_texte) & "px"">"

                    ligne_as_string &= "Zone " & CType(j, String)
                    ligne_as_string &= "</text>"

                    'cette fois sans le '$' car c'est du svg

                    fw.WriteLine(ligne_as_string)

                End If
            End If
        Next

        '''''à la toute fin du fichier
        ligne_as_string = "</svg>"
        ' Only closing tag of the file, so every element must be written before it.
        fw.WriteLine(ligne_as_string)


        Finally
            fw.Close()
        End Try

    End Sub

    '__________________________________________________________________________________

#End Region


    '_______________________________________________________________________________________________
#Region "         .........................................Dessin_svg_du_reseau_avec_vitesses_en_charge_des_troncons"


    ''' <summary>
    ''' Same drawing as the empty-network map, but colour and label come from
    ''' vitesse_en_ms_en_charge for scenario scenario_i. A link gets a label only when that loaded
    ''' speed is above zero.
    ''' </summary>
    Public Sub Dessin_svg_du_reseau_avec_vitesses_en_charge_des_troncons(fichier As String)

        ' Per-scenario width coefficient. scenario_i must already be set.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        '''Ouverture en écriture et vidage
        Dim fw As New StreamWriter(fichier)
        Try

        ' Same paint order as the empty-network map, so node squares and labels stay on top of the
        ' strokes.
        En_tete_du_fichier_svg_inkscape(fw, fichier)


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''Liens'''''''''


        '''''''Dessin des traits normaux''''''''''''''''''''''''''''''''

        For i = 1 To row_max_link_dont_connecteurs

            If link_1_fixe(i).est_connecteur_virtuel = False Then

                pippox_double = (link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl)


            Else   'Si connecteur
                pippox_double = 20

            End If


            ' Half the stroke width, built as in the empty-network map: truncated, at least 1, and
            ' 20 for connectors.
            demi_largeur_trait_dbl = Truncate(pippox_double)

            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If


            couleur_trait = "gainsboro"
            ' Colour comes from the loaded speed of this scenario, not the empty speed. It is
            ' converted to km/h and rounded by CInt.
            pipo_int_1 = CInt(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6)

            ' Closed links and connectors stay gainsboro. The bands are the same as in the
            ' empty-network map.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso link_1_fixe(i).est_connecteur_virtuel = False Then


                If pipo_int_1 < 10 Then
                    couleur_trait = "black"
                ElseIf pipo_int_1 < 20 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 < 30 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 < 40 Then
                    couleur_trait = "tomato" '''30 a 39
                ElseIf pipo_int_1 < 50 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 < 60 Then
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
                    couleur_trait = "palegreen" '''Plus de 120
                End If

            End If

            StartX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).x_pour_affichage
            StartY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_depart_du_row_link(i)).id_noeud)).y_pour_affichage
            EndX = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).x_pour_affichage
            EndY = Nodes(row_noeud_du_id_noeud(Nodes(noeud_row_arrivee_du_row_link(i)).id_noeud)).y_pour_affichage

            'la position du point de la node reste le centre de tous les traits arrivant a la meme node
            'Vecteur orthogonle VO de x=-y2+y1  et y=-x1+x2
            'sa longueur = sqrt(x*2+y*2)
            decalage_x = -EndY + StartY
            decalage_y = -StartX + EndX


            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)

            ' Same zero-length precondition as in the empty-network map: the two end nodes must
            ' not share display coordinates.
            decalage_x /= longueur_du_troncon_dbl
            decalage_x *= (demi_largeur_trait_dbl + 1)

            decalage_y /= longueur_du_troncon_dbl
            decalage_y *= (demi_largeur_trait_dbl + 1)

            StartX += decalage_x
            EndX += decalage_x

            StartY += decalage_y
            EndY += decalage_y


            ligne_as_string = "<line"

            ligne_as_string = ligne_as_string & " x1=""" & CInt(StartX) & """ y1=""" & CInt(StartY) & """"

            ligne_as_string = ligne_as_string & " x2=""" & CInt(EndX) & """ y2=""" & CInt(EndY) & """"

            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"

            'Format  de la ligne <line x1="200" y1="50" x2="300" y2="250" fill="none" stroke="#EA6464" stroke-width="30" stroke-dasharray="none"/>
            fw.WriteLine(ligne_as_string)

        Next


        'Pour les vitesses on réinitialise taille_texte car ell' a été modifiée dans l'écriture des parcours 
        taille_texte = 60


        For i = 1 To row_max_link_dont_connecteurs

            ' Labels only open links with a positive loaded speed, connectors included.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso link_2_suite(scenario_i, i).vitesse_en_ms_en_charge > 0 Then

                If link_1_fixe(i).est_connecteur_virtuel = False Then


                    pippox_double = (link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl)


                Else   'Si connecteur
                    pippox_double = 20

                End If

                demi_largeur_trait_dbl = Truncate(pippox_double)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1.0
                End If

                pipo_int_1 = CInt(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6)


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

                'Réutilisée pour ecrire la vitesse de circulation sur le troncon
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= (demi_largeur_trait_dbl + 1)

                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= (demi_largeur_trait_dbl + 1)

                'On décale encore path rapport au premier cas
                coord_x = Truncate(coord_x + (2 * decalage_x))
                ' Twice the stroke offset puts the label past the stroke, on the side of its own
                ' direction.
                coord_y = Truncate(coord_y + (2 * decalage_y))

                ligne_as_string = "<text x=""" & CInt(coord_x) & """ y=""" & CInt(coord_y) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"

                ligne_as_string &= pipo_int_1

                ligne_as_string &= "</text>"

                fw.WriteLine(ligne_as_string)

            End If

        Next

        ''''''''''################################################################
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''Noeuds


        For id = 1 To num_id_noeud_max
            ' Same id loop as the empty-network map. Every id up to num_id_noeud_max must map to a
            ' row.
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                ' Default for unmatched types. The zone check comes last and overrides the type.
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"  'rien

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

                'Voir si rien et Sinon
                If Nodes(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If

                If Nodes(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If

                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                'NC410 = <rect width="20" height="20" x="110" y="170" fill="yellow"/>  dansle sens x puis y
                fw.WriteLine(ligne_as_string)
            End If
        Next


        'Les numéros des node apres pour ne pas être masqués
        For id = 1 To num_id_noeud_max
            If Nodes(row_noeud_du_id_noeud(id)).noeud_existe = True Then

                ligne_as_string = "<text x=""" & CInt(Nodes(row_noeud_du_id_noeud(id)).x_pour_affichage + 10) & """ y=""" & CInt(Nodes(row_noeud_du_id_noeud(id)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string &= id
                ligne_as_string &= "</text>"

                fw.WriteLine(ligne_as_string)

            End If
        Next


        '''ECriture des Zones
        taille_texte = 50  ''''Utilisé également plus loin, optimisé

        For j = 1 To row_max_zone
            If zone_existe_row(j) = True Then

                ' Zone rows without a positive node id are skipped.
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)

                    ligne_as_string = "<text x=""" & CInt(Nodes(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50) & """ y=""" & CInt(Nodes(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & CInt(taille_texte) & "px"">"

                    ligne_as_string &= "Zone " & CType(j, String)
                    ligne_as_string &= "</text>"

                    'cette fois sans le '$' car c'est du svg

                    fw.WriteLine(ligne_as_string)

                End If
            End If
        Next

        '''''à la toute fin du fichier
        ligne_as_string = "</svg>"
        ' Closing tag. All drawing must come before it.
        fw.WriteLine(ligne_as_string)


        Finally
            fw.Close()
        End Try

    End Sub

    '____________________________________________________________________________________
#End Region

End Class
