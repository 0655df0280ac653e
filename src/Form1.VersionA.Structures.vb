' Declares the record types held in the form's shared arrays (nodes, links, zones, link
' categories, vehicle and trip types), plus helpers that work on those arrays and on the form.
' Calcul_angle_absolu_en_degre_des_links reads each link's start and end node display coordinates
' and stores a whole-degree heading in link_1_fixe. The other routines pick a folder, shrink the
' shared arrays, append text to the verbose window and a log buffer, and show warnings. The angle
' routine needs noeud, the node-row lookups and link_1_fixe filled for rows 1 to row_max_link
' first.
Option Explicit On
Option Strict On
Imports System
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Zone record; it keeps both a row index and an id, so the row and the identifier can differ.
    ''' </summary>
    Structure Zones
        Dim row_troncon_arrivant As Integer
        Dim row_troncon_partant As Integer
        Dim x_qgis As Integer
        Dim y_qgis As Integer
        Dim id_zone As Integer
    End Structure
    Structure Pole_d_echanges
        Dim id_pole_d_echange As Integer
        Dim x_qgis As Integer
        Dim y_qgis As Integer
    End Structure
    Structure Branche_TC
        Dim id_ligne As Integer
        Dim id_sens_allee As Integer
        Dim id_troncon_partant As Integer
        Dim id_troncon_arrivant As Integer

    End Structure
    ''' <summary>
    ''' Node record; noeud is indexed by node row, and the display coordinates here feed the link
    ''' angle calculation.
    ''' </summary>
    Structure Noeuds
        Dim noeud_existe As Boolean
        Dim wkt_noeud As String
        Dim id_noeud As Integer
        Dim x_qgis As Integer
        Dim y_qgis As Integer
        Dim x_pour_affichage As Integer
        Dim y_pour_affichage As Integer
        Dim est_une_zone As Boolean
        Dim row_zone As Integer
        Dim id_zone As Integer
        Dim est_impasse As Boolean
        Dim type_intersection As String
        Dim Nbre_de_links_partant As Integer
        Dim Nbre_de_links_arrivant As Integer
        Dim de_construction As Boolean
        Dim nbre_de_troncons As Integer

    End Structure

    Structure Types_parent_mode
        Dim row As Integer
        Dim id As Integer
        Dim name_x As String
    End Structure

    Structure Types_sub_parent_veh
        Dim row As Integer
        Dim id_row As Integer
        Dim name_as_string As String
        Dim row_parent As Integer
        Dim coeff_tv As Double
        Dim coeff_uvp As Double
        Dim parent_VL As Boolean
        Dim parent_PL As Boolean
        Dim parent_TC As Boolean
        Dim parent_MaP As Boolean
    End Structure
    Structure Types_input_trips_modes
        Dim row As Integer
        Dim name_as_string As String
        Dim la_matrice_existe As Boolean
        Dim coeff_mult_matrix As Integer
        Dim est_type_trajet_entierement_VL As Boolean
        Dim est_type_trajet_entierement_PL As Boolean
        Dim est_type_trajet_entierement_TC As Boolean
        Dim est_type_trajet_map As Boolean
        Dim est_type_trajet_combine_VL_TC As Boolean
        Dim id_row_sub_parent_1 As Integer
        Dim id_row_sub_parent_2 As Integer
    End Structure
    ''' <summary>
    ''' Fixed part of a link; link_1_fixe is indexed by link row, and the angle loop fills rows 1 to
    ''' row_max_link, so row 0 is not touched there.
    ''' </summary>
    Structure Links_part_1_fixe
        Dim row_du_link As Integer
        Dim id_qgis_link As Integer
        Dim link_wkt_troncon_str As String
        Dim row_category As Integer
        Dim capacity As Integer
        Dim cost_factor_x100_troncon_VL As Integer
        Dim cost_factor_x100_troncon_PL As Integer
        Dim cost_factor_x100_troncon_TC As Integer
        Dim vitesse_en_ms_a_vide As Double
        Dim tps_s_parcours_a_vide As Double
        Dim est_connecteur_virtuel As Boolean
        Dim id_zone_connectee As Integer
        Dim row_zone_connectee As Integer
        Dim longueur_reelle_en_m As Integer
        Dim longueur_a_vol_d_oiseau_en_m As Integer
        Dim est_autoroute_ou_denivele As Boolean
        ''' <summary>
        ''' A Byte field, so its values are limited to 0 through 255; est_arbo and priority below
        ''' are Bytes too.
        ''' </summary>
        Dim largeur_dm As Byte
        Dim est_arbo As Byte
        Dim noeud_debut_X As Double
        Dim noeud_debut_Y As Double
        Dim noeud_fin_X As Double
        Dim noeud_fin_Y As Double

        Dim nombre_de_links_sens_unique_partant As Integer

        ''' <summary>
        ''' Set by Calcul_angle_absolu_en_degre_des_links, rounded to whole degrees in the range
        ''' -180 to 180.
        ''' </summary>
        Dim angle_absolu_sens_trigo_en_deg As Integer
    End Structure
    ''' <summary>
    ''' Variable part of a link; link_2_suite is a two-dimensional array of these, as the ReDim in
    ''' Free_memory_ne_marche_pas shows.
    ''' </summary>
    Structure Links_2_suite
        Dim est_ouvert_a_la_circulation_des_veh_VL_PL As Boolean
        Dim priority As Byte
        Dim vitesse_en_ms_en_charge As Double
        Dim tps_parcours_en_charge_en_s As Double
        Dim comptages_a_utiliser As Integer
        Dim comptages_hpm As Integer
        Dim comptages_jo As Integer
        Dim comptages_hps As Integer

    End Structure
    ''' <summary>
    ''' Link category record; it carries both hourly and daily capacities and a per-mode cost factor
    ''' for VL, PL and TC.
    ''' </summary>
    Structure Categories_troncon
        Dim id As Integer
        Dim autoroute_ou_denivele As Boolean
        Dim capacity_heure As Integer
        Dim capacity_jour As Integer
        Dim priority As Byte
        Dim vitesse_en_ms_a_vide As Double
        Dim category_cost_factor_x100_VL As Integer
        Dim category_cost_factor_x100_PL As Integer
        Dim category_cost_factor_x100_TC As Integer
        Dim type_function_q_v As Integer
    End Structure

    ''' <summary>
    ''' Computes each link's heading from its start node to its end node as an angle in degrees,
    ''' counter-clockwise from the positive x axis.
    ''' </summary>
    Sub Calcul_angle_absolu_en_degre_des_links()
        For row_link_i = 1 To row_max_link
            delta_x = noeud(noeud_row_arrivee_du_row_link(row_link_i)).x_pour_affichage
            delta_x = delta_x - noeud(noeud_row_depart_du_row_link(row_link_i)).x_pour_affichage

            delta_y = noeud(noeud_row_arrivee_du_row_link(row_link_i)).y_pour_affichage
            delta_y = delta_y - noeud(noeud_row_depart_du_row_link(row_link_i)).y_pour_affichage
            ' Stays 0 when both deltas are zero, because none of the branches below apply to a
            ' zero-length link.
            angle_absolu_du_link = 0
            If delta_x = 0 Then
                If delta_y > 0 Then
                    'pi/2
                    angle_absolu_du_link = PI / 2
                End If
                If delta_y < 0 Then
                    angle_absolu_du_link = -PI / 2
                End If
            End If
            ' A horizontal link pointing left gets -PI here, which becomes -180 and is then moved
            ' to 180 by the wrap below.
            If delta_y = 0 Then
                If delta_x > 0 Then
                    angle_absolu_du_link = 0
                End If
                If delta_x < 0 Then
                    angle_absolu_du_link = -PI
                End If
            End If
            ' In each quadrant Atan works on a positive ratio and an offset is added, for example
            ' dx=1, dy=-1 gives Atan(1)-PI/2 = -PI/4, which is -45 degrees.
            If delta_x > 0 And delta_y > 0 Then
                angle_absolu_du_link = delta_y / delta_x
                angle_absolu_du_link = Atan(angle_absolu_du_link)
            End If
            If delta_x < 0 And delta_y > 0 Then
                angle_absolu_du_link = (-1 * delta_x) / delta_y
                angle_absolu_du_link = Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link + PI / 2
            End If
            If delta_x > 0 And delta_y < 0 Then
                angle_absolu_du_link = delta_x / (-1 * delta_y)
                angle_absolu_du_link = Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link - PI / 2
            End If
            ' Third quadrant, for example dx=-1, dy=-1 gives Atan(1)+PI = 5PI/4, which is 225
            ' degrees before the wrap.
            If delta_x < 0 And delta_y < 0 Then
                angle_absolu_du_link = delta_y / delta_x
                angle_absolu_du_link = Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link + PI
            End If
            angle_absolu_du_link = angle_absolu_du_link * 180 / PI
            ' Brings results into (-180, 180], so 225 becomes -135 and -180 becomes 180.
            If angle_absolu_du_link > 180 Then angle_absolu_du_link = angle_absolu_du_link - 360
            If angle_absolu_du_link <= -180 Then angle_absolu_du_link = angle_absolu_du_link + 360

            ' When y_inverses is 2 the sign is flipped, mirroring the angle about the x axis for a
            ' y axis that runs the other way.
            If y_inverses = 2 Then angle_absolu_du_link = -1 * angle_absolu_du_link

            ' CInt rounds to the nearest whole number, with halves going to the even value.
            link_1_fixe(row_link_i).angle_absolu_sens_trigo_en_deg = CInt(angle_absolu_du_link)
        Next
    End Sub
    ''' <summary>
    ''' Opens the folder picker at the current directory; the chosen path goes into
    ''' dossier_parent_identifie.
    ''' </summary>
    Sub Fenetre_Choix_Dossier_section()
        Dim dialog As New FolderBrowserDialog

        dialog.SelectedPath = (My.Computer.FileSystem.CurrentDirectory)
        Try
            dialog.RootFolder = System.Environment.SpecialFolder.Desktop
            If dialog.ShowDialog() = DialogResult.OK Then
                dossier_parent_identifie = dialog.SelectedPath
            Else
                ' Cancel and any exception both store the text "0", so callers see one value for
                ' both outcomes.
                dossier_parent_identifie = CStr(0)
            End If
        Catch
            dossier_parent_identifie = CStr(0)
        End Try
        ' Dispose is reached on every path because the Catch handles all exceptions.
        dialog.Dispose()

    End Sub
    Sub Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv()
        ' A ReDim with bounds (0, 0) leaves a single empty cell and drops the references to the
        ' previous contents.
        ReDim contenu_du_fichier_txt_csv_en_tableau(0, 0)
    End Sub
    ''' <summary>
    ''' Shrinks the shared arrays to their smallest size, mostly with an upper bound of 1, so any
    ''' code using them afterwards must ReDim them again before filling them.
    ''' </summary>
    Sub Free_memory_ne_marche_pas()
        ReDim noeud(0)
        ReDim type_input_trips_mode(0)
        ReDim sub_mode_parent_autorise_dans_la_matrice(0, 0)
        ReDim zone(0)
        ReDim categorie_troncons(0)
        ReDim link_1_fixe(0)
        ReDim link_2_suite(0 + 1, 0 + 1)
        ReDim debits_mode_veh_output_link(0 + 1, 0 + 1, 0 + 1, 0 + 1)

        ReDim debits_uvp_link(0 + 1, 0 + 1, 0 + 1)
        ReDim debits_uvp_link(0 + 1, 0 + 1, 0 + 1)
        ReDim coeff_mult_largeur_trait_dbl(0 + 1)

        ReDim somme_matrice_input_total(0 + 1, 0 + 1)
        ReDim somme_matrice_input_zones_autorisees(0 + 1, 0 + 1)
        ReDim nbre_trajets_pour_sub_parent_veh(0 + 1, 0 + 1)

        ReDim dist_totale_parcourue_en_km_par_sub_parent(0 + 1, 0 + 1)
        ReDim temps_total_trajets_par_sub_parent_en_s(0 + 1, 0 + 1)
        ReDim temps_total_trajets_par_sub_parent_en_h(0 + 1, 0 + 1)
        ReDim longueur_voies_reseau_ouvertes_au_sub_parent_en_km(0 + 1, 0 + 1)
        ReDim longueur_moy_trajet_en_m(0 + 1, 0 + 1)
        ReDim longueur_voies_reseau_en_km(0 + 1)

        ReDim longueur_bandes_reseau_en_km(0 + 1)
        ReDim IK_voie(0 + 1)
        ReDim IK_bande(0 + 1)
        ReDim dist_totale_parcourue_en_km_TV(0 + 1)
        ReDim dist_totale_parcourue_en_km_uvp(0 + 1)

        ReDim row_link_de_l_arbo(0 + 1)
        ReDim nombre_de_branches_du_carrefour(0 + 1, 0 + 1)
    End Sub
    ''' <summary>
    ''' Sends one piece of text to the verbose window, to the log buffer, or to both, with an
    ''' optional line ending.
    ''' </summary>
    Sub Affichage_verbose_log_fenetre_log_retour_ligne(mon_bool_affichage_fenetre As Boolean, mon_bool_log_file As Boolean, mon_bool_retour_ligne As Boolean, texte_a_ajouter As String)
        ' The line ending is added before either target is chosen, so the window and the log get
        ' the same text.
        If mon_bool_retour_ligne = True Then texte_a_ajouter = texte_a_ajouter & string_de_fin_de_ligne
        If mon_bool_affichage_fenetre = True Then
            texte_complet_de_la_fenetre_verbose = texte_complet_de_la_fenetre_verbose & texte_a_ajouter
            ' The whole accumulated text is assigned each time and Refresh repaints at once, so
            ' output shows up while long work runs on the UI thread.
            Me.TextBox1.Text = texte_complet_de_la_fenetre_verbose
            Me.TextBox1.Refresh()
        End If
        If mon_bool_log_file = True Then
            ' Text is only gathered in this string; no file is written here.
            texte_complet_du_fichier_log_str = texte_complet_du_fichier_log_str & texte_a_ajouter
        End If
    End Sub


    Sub Proc_warning_non_critical_without_termination(my_local_message As String)
        MsgBox("WARNING - " & my_local_message)
    End Sub
    ''' <summary>
    ''' The End statement stops the whole application once the message box is closed, so the caller
    ''' never resumes.
    ''' </summary>
    Sub Proc_warning_critical_and_termination(my_local_message As String)
        MsgBox("CRITICAL WARNING - " & my_local_message)
        End
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub


End Class


Friend NotInheritable Class Settings
End Class
