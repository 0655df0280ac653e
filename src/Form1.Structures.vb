' Declares plain value-type records held by the form, with public fields and no behaviour, plus
' one routine that turns each node's x_qgis/y_qgis into shifted display coordinates and a network
' frame. The routine takes no parameters and works through shared form fields instead. It needs
' Nodes and row_max_noeud set beforehand and reads y_inverses, decalage_origine_x_en_m,
' decalage_origine_y_en_m and marge_des_graphes_en_metre. It writes noeud_x/y_min/max,
' amplitude_x/y_reseau and the cadre_reseau fields. Its steps depend on one another and run in a
' fixed order: copy, optional y flip, bounds, shift, then frame.
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Assigning one of these Structures copies every field, so changing the copy leaves the
    ''' original untouched.
    ''' </summary>
    Public Structure Categories_troncon
        Public id As Integer
        Public id_curve As Integer
        Public capacity_heure As Integer
        Public capacity_jour As Integer
        Public priority As Byte
        Public vitesse_en_ms_a_vide As Double
        Public category_cost_factor_x100_VL As Integer
        Public category_cost_factor_x100_PL As Integer
        Public category_cost_factor_x100_TC As Integer
        Public type_function_q_v As Integer
    End Structure

    Public Structure Links_1_sommet
        Public x As Integer
        Public y As Integer
    End Structure

    Public Structure Links_2_suite
        Public est_ouvert_a_la_circulation_des_veh_VL_PL As Boolean
        Public priority As Byte
        Public vitesse_en_ms_en_charge As Double
        Public tps_parcours_en_charge_en_s As Double
        Public comptages_a_utiliser As Integer
        Public comptages_hpm_reel As Integer
        Public comptages_hps_reel As Integer
        Public comptages_jo_reel As Integer
        Public comptages_hpm_est As Integer
        Public comptages_hps_est As Integer
        Public comptages_jo_est As Integer
    End Structure

    Public Structure Links_part_1_fixe
        Public row_du_link As Integer
        Public id_link As Integer
        Public link_wkt_troncon_str_sans_data As String
        Public row_category As Integer
        Public capacity As Integer
        Public cost_factor_x100_troncon_VL As Integer
        Public cost_factor_x100_troncon_PL As Integer
        Public cost_factor_x100_troncon_TC As Integer
        Public vitesse_en_ms_a_vide As Double
        Public tps_s_parcours_a_vide As Double
        Public est_connecteur_virtuel As Boolean
        Public id_zone_connectee As Integer
        Public row_zone_connectee As Integer
        Public longueur_en_m As Integer
        Public id_curve As Integer
        Public est_arbo As Byte

        Public debut_X As Integer
        Public debut_Y As Integer
        Public fin_X As Integer
        Public fin_Y As Integer

        Public nombre_de_links_sens_unique_partant As Integer
        Public angle_absolu_sens_trigo_en_deg As Integer
        Public string_coord_geojson As String
        Public vertices_count As Integer
    End Structure

    ''' <summary>
    ''' There is no constructor, so a fresh Node has noeud_existe False, numeric fields at 0 and
    ''' strings at Nothing. The routine below treats a row as a node only when noeud_existe is True.
    ''' </summary>
    Public Structure Node
        Public noeud_existe As Boolean
        Public wkt_noeud As String
        Public id_noeud As Integer
        Public x_qgis As Integer
        Public y_qgis As Integer

        Public x_pour_affichage As Integer
        Public y_pour_affichage As Integer
        Public est_une_zone As Boolean

        Public row_zone As Integer
        Public id_zone As Integer
        'zone
        Public est_impasse As Boolean
        Public type_intersection As String
        Public Nbre_de_links_partant As Integer
        Public Nbre_de_links_arrivant As Integer
        Public de_construction As Boolean 'Retenir que la valeur false devra être testée, car par défaut elle pourra aussi être testée à false (non initialisée)
        Public nbre_de_troncons As Integer

    End Structure

    Public Structure Pole_d_echanges
        Public id_pole_d_echange As Integer
        Public x_qgis As Integer
        Public y_qgis As Integer
    End Structure

    Public Structure Types_input_trips_modes
        Public row As Integer
        Public name_as_string As String
        Public la_matrice_existe As Boolean
        Public coeff_mult_matrix As Integer
        Public est_type_trajet_entierement_VL As Boolean
        Public est_type_trajet_entierement_PL As Boolean
        Public est_type_trajet_entierement_TC As Boolean
        Public est_type_trajet_map As Boolean
        Public est_type_trajet_combine_VL_TC As Boolean
        Public id_row_sub_parent_1 As Integer
        Public id_row_sub_parent_2 As Integer
    End Structure

    Public Structure Types_parent_mode
        Public row As Integer
        Public id As Integer
        Public name_x As String
    End Structure

    Public Structure Types_sub_parent_veh
        Public row As Integer
        Public id_row As Integer
        Public name_as_string As String
        Public row_parent As Integer
        Public coeff_tv As Double

        Public coeff_uvp As Double
        Public parent_VL As Boolean
        Public parent_PL As Boolean
        Public parent_TC As Boolean
        Public parent_MaP As Boolean
    End Structure

    Public Structure Zones
        Public row_troncon_arrivant As Integer
        Public row_troncon_partant As Integer
        Public x_qgis As Integer
        Public y_qgis As Integer
        Public id_zone As Integer
    End Structure

    Public Structure ui_cells
        Public label_a_centrer As Boolean
        Public label_bold As Boolean
        Public label_a_droite As Boolean
        Public label_largeur As Integer
        Public label_txt_a_afficher As String
        Public label_color_is_gray As Boolean

        Public est_var_dynamic_textbox As Boolean
        Public dynamic_textbox_largeur As Integer

        Public est_checkbox As Boolean
        Public checkbox_largeur As Integer

        Public est_tooltip_texte_a_afficher As String
    End Structure


    '------------------------------------------TOPOGRAPHY_AAA-----------------------------------------
    ''' <summary>
    ''' Fills x/y_pour_affichage for rows 1 to row_max_noeud and derives the network frame from
    ''' them. Row 0 is never read or written, and Nodes must hold at least row_max_noeud + 1
    ''' entries. The shared field row_i_noeud is left at row_max_noeud + 1.
    ''' </summary>
    Public Sub Calcul_coordonnees_des_noeuds_pour_affichage_svg_ne_sert_pas()

        ' Every row up to row_max_noeud is copied, including rows whose noeud_existe is False. The
        ' later steps touch only existing nodes, so those rows keep the raw copied values.
        For row_i_noeud = 1 To row_max_noeud
            Nodes(row_i_noeud).x_pour_affichage = Nodes(row_i_noeud).x_qgis
            Nodes(row_i_noeud).y_pour_affichage = Nodes(row_i_noeud).y_qgis
        Next row_i_noeud

        ' Only the value 2 negates y; any other value keeps the copied y. The bounds are computed
        ' after this step, so a y range of 100..300 becomes -300..-100 before the scan.
        If y_inverses = 2 Then
            For row_i_noeud = 1 To row_max_noeud
                If Nodes(row_i_noeud).noeud_existe Then
                    Nodes(row_i_noeud).y_pour_affichage = -1 * Nodes(row_i_noeud).y_pour_affichage
                End If
            Next row_i_noeud
        End If

        ' Seeds the bounds from an existing node so they start inside the data. The loop keeps
        ' overwriting them, so they end as the last existing node's values, which is still a valid
        ' starting point for the scan below. If no node exists, both loops skip and the bounds
        ' keep whatever values they held before the call.
        For row_i_noeud = 1 To row_max_noeud
            If Nodes(row_i_noeud).noeud_existe Then
                noeud_x_min = Nodes(row_i_noeud).x_pour_affichage
                noeud_x_max = Nodes(row_i_noeud).x_pour_affichage
                noeud_y_min = Nodes(row_i_noeud).y_pour_affichage
                noeud_y_max = Nodes(row_i_noeud).y_pour_affichage
            End If
        Next row_i_noeud
        ' Plain min/max scan over existing nodes only, run on the possibly flipped coordinates.
        For row_i_noeud = 1 To row_max_noeud
            If Nodes(row_i_noeud).noeud_existe Then
                If Nodes(row_i_noeud).x_pour_affichage < noeud_x_min Then noeud_x_min = Nodes(row_i_noeud).x_pour_affichage
                If Nodes(row_i_noeud).x_pour_affichage > noeud_x_max Then noeud_x_max = Nodes(row_i_noeud).x_pour_affichage
                If Nodes(row_i_noeud).y_pour_affichage < noeud_y_min Then noeud_y_min = Nodes(row_i_noeud).y_pour_affichage
                If Nodes(row_i_noeud).y_pour_affichage > noeud_y_max Then noeud_y_max = Nodes(row_i_noeud).y_pour_affichage
            End If
        Next row_i_noeud
        'transfo des x/y pour affichage et coordonnées de l'origine paramétrée
        For row_i_noeud = 1 To row_max_noeud
            ' Moves the minimum to offset plus margin. Example: x from 1000 to 1500,
            ' decalage_origine_x_en_m 0 and marge 50 map the node at 1000 to 50 and the node at
            ' 1500 to 550.
            If Nodes(row_i_noeud).noeud_existe Then
                Nodes(row_i_noeud).x_pour_affichage = Nodes(row_i_noeud).x_pour_affichage - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
                Nodes(row_i_noeud).y_pour_affichage = Nodes(row_i_noeud).y_pour_affichage - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
            End If
        Next row_i_noeud
        'pour que cela soit cohérent avec les coordonnées des noeuds transformées ci-dessus
        noeud_x_max = noeud_x_max - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
        ' noeud_x_max has already used the unshifted noeud_x_min, so x_min must be rewritten only
        ' now. In the example, x_max becomes 1500 - 1000 + 0 + 50 = 550, then x_min becomes 50;
        ' rewriting x_min first would give x_max = 1500 - 50 + 50 = 1500.
        noeud_x_min = noeud_x_min - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
        ' The same order holds for y: noeud_y_max is computed before noeud_y_min is reset to
        ' offset plus margin.
        noeud_y_max = noeud_y_max - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
        noeud_y_min = noeud_y_min - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
        'amplitude et cadre du réseau pour l'affichage
        amplitude_x_reseau = noeud_x_max + marge_des_graphes_en_metre
        ' A second margin is added beyond the shifted maximum, so the frame pads the far side too.
        ' In the example the x amplitude is 550 + 50 = 600, which equals offset plus margin, plus
        ' the 500 span, plus margin.
        amplitude_y_reseau = noeud_y_max + marge_des_graphes_en_metre
        ' The frame origin is fixed at 0, so the offset and the first margin lie inside the frame
        ' between 0 and the shifted minimum node.
        cadre_reseau_x1_egal_0 = 0
        cadre_reseau_x2_positif = noeud_x_max + marge_des_graphes_en_metre
        cadre_reseau_y1_egal_0 = 0
        cadre_reseau_y2_positif = noeud_y_max + marge_des_graphes_en_metre
    End Sub
End Class
