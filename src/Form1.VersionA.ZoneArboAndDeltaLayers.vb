' Writes the model's network, zone and result tables as semicolon-separated text files for loading
' as GIS layers. Each routine first deletes any file at the given path. Most routines then open a
' StreamWriter, write a header line whose first column is WKT geometry, write one line per link,
' zone or zone pair, and close the writer. The routines share form-level state rather than
' parameters. ligne_as_string is the buffer for each line, scenario_i selects the scenario for
' most reads, and the zones' departing and arriving link rows feed the zone-level exports. Two
' routines loop on scenario_i themselves and leave it one past the last scenario, so any caller
' that still needs it must set it again.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Partial Public Class Form1
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exports, for one zone and vehicle type, each link that carries part of that zone's tree
    ''' flows. sens picks the direction: 1 reads the departing link, 2 the arriving link, and 3 adds
    ''' both. A link matched by several tree entries gets one extra field per matching entry. Its
    ''' line is written only when at least one of those fields is positive. The scenario is whatever
    ''' scenario_i the caller set.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(ByVal fichier As String, ByVal zone As Integer, ByVal mon_type_de_veh As Integer, ByVal sens As Integer)
        ' Deleting first means no stale file from an earlier run is left behind when the guard
        ' below skips writing.
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        ' The guard reads the departing and arriving link rows as stored before the scan further
        ' down refreshes them. When neither carries positive total flow, no file is created at
        ' all.
        If debits_tv_link(scenario_i, 0, Me.zone(zone).row_troncon_partant) > 0 Or debits_tv_link(scenario_i, 0, Me.zone(zone).row_troncon_arrivant) > 0 Then
            Dim sw1 As New System.IO.StreamWriter(fichier)
            ligne_as_string = "WKT;Link"
            ligne_as_string = ligne_as_string & ";Debit"
            sw1.WriteLine(ligne_as_string)
            For row_link_i = 1 To row_max_link
                il_faut_ecrire_la_ligne = False
                ' The line is built for every link but only reaches the file if
                ' il_faut_ecrire_la_ligne is set by a positive value below.
                ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
                ligne_as_string = ligne_as_string & ";" & row_link_i
                ' The tree entries are scanned for each link, and only entries whose link row
                ' equals this link contribute a field.
                For row_arbo_j = 1 To nombre_d_arbo
                    If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                        If zone_existe_row(zone) Then
                            row_zone_depart = zone
                            row_zone_arrivee = zone
                            ' Finds the zone's departing and arriving link by scanning every link
                            ' for one that starts or ends at the zone's node. With several matches
                            ' the last row wins, and with none the previously stored row is kept.
                            For row_link_k = 1 To row_max_link
                                If noeud_row_depart_du_row_link(row_link_k) = Me.noeud_row_de_la_zone_row_zone(row_zone_depart) Then Me.zone(row_zone_depart).row_troncon_partant = row_link_k
                                If noeud_row_arrivee_du_row_link(row_link_k) = Me.noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then Me.zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                            Next

                            valeur_int = 0
                            ' A separator is added for each matching tree entry even when its
                            ' value stays zero, which leaves that entry's Debit field empty.
                            ligne_as_string = ligne_as_string & ";"
                            If sens = 1 Or sens = 3 Then
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_depart).row_troncon_partant) > 0 Then
                                    ' CInt rounds to the nearest integer, with halves going to
                                    ' even. For example, with sens 3, a departing flow of 12.4 and
                                    ' an arriving flow of 7.6 give 12 + 8 = 20.
                                    valeur_int = CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_depart).row_troncon_partant))
                                End If
                            End If
                            If sens = 2 Or sens = 3 Then

                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                    valeur_int = valeur_int + CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_arrivee).row_troncon_arrivant))
                                End If
                            End If
                            ' A zero or negative sum leaves the field empty and does not mark the
                            ' line for writing.
                            If valeur_int > 0 Then
                                ligne_as_string = ligne_as_string & valeur_int
                                il_faut_ecrire_la_ligne = True
                            End If
                        End If
                    End If
                Next
                If il_faut_ecrire_la_ligne Then sw1.WriteLine(ligne_as_string)
            Next
            sw1.Close()
        End If
    End Sub
    ''' <summary>
    ''' Writes one point per existing zone. For each scenario it adds emitted, attracted and total
    ''' trips in columns named E, A and T, each followed by the period and horizon names. The sums
    ''' come from the first vehicle slot of matrices_type_veh_input, which does not depend on
    ''' scenario_i, so every scenario group holds the same sums. The scenario loops leave scenario_i
    ''' at nbre_de_scenarios + 1.
    ''' </summary>
    Sub Fichier_unique_noeuds_zones_csv_resultats_TV_colonnes_emis_attires_total_a_verifier(ByVal fichier As String)
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim sw1 As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT;Id"
        For scenario_i = 1 To nbre_de_scenarios
            pipo_string = "E" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & pipo_string
            pipo_string = "A" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & pipo_string
            pipo_string = "T" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & pipo_string

        Next
        sw1.WriteLine(ligne_as_string)
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row(row_zone_depart) Then
                ' The point geometry is the zone's node WKT, found by going from the zone's node
                ' id to the node row.
                ligne_as_string = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).wkt_noeud
                ligne_as_string = ligne_as_string & ";" & noeud_id_de_la_zone_row_zone(row_zone_depart)
                For scenario_i = 1 To nbre_de_scenarios
                    pipotage_double_1 = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row(row_zone_arrivee) Then
                            ' Emitted trips are the row sum over existing destination zones,
                            ' including the zone itself.
                            pipotage_double_1 = pipotage_double_1 + matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)
                        End If
                    Next
                    ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_1)
                    pipotage_double_2 = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row(row_zone_arrivee) Then
                            ' Attracted trips are the column sum over existing origin zones.
                            pipotage_double_2 = pipotage_double_2 + matrices_type_veh_input(1, row_zone_arrivee, row_zone_depart)
                        End If
                    Next
                    ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_2)
                    ' The total adds the unrounded sums before CInt. For example, 2.5 and 2.5
                    ' print as 2 and 2 while the total prints as 5.
                    pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                    ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)
                Next
                sw1.WriteLine(ligne_as_string)
            End If
        Next
        sw1.Close()
    End Sub

    ''' <summary>
    ''' Writes one straight line per origin-destination pair with positive trips in matrix slot
    ''' num_veh_matrice_trips_i, drawn from the origin zone's coordinates to the destination's.
    ''' Every zone row up to row_max_zone is visited without a zone_existe_row test, so only the
    ''' positive-flow test filters pairs. An intrazonal pair gives a line whose two points coincide.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_matrices_colonne(ByVal fichier As String)
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim sw1 As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT;zone_O;zone_D;flow"
        sw1.WriteLine(ligne_as_string)
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                If matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                    ' Coordinates and flow are concatenated using the current culture's number
                    ' format, and the flow is written unrounded.
                    ligne_as_string = "MULTILINESTRING ((" & zone(row_zone_depart).x_qgis & " " & zone(row_zone_depart).y_qgis & "," & zone(row_zone_arrivee).x_qgis & " " & zone(row_zone_arrivee).y_qgis & "))"
                    ligne_as_string = ligne_as_string & ";" & zone(row_zone_depart).id_zone & ";" & zone(row_zone_arrivee).id_zone
                    If matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then ligne_as_string = ligne_as_string & ";" & matrices_type_veh_input(num_veh_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    sw1.WriteLine(ligne_as_string)
                End If
            Next
        Next
        sw1.Close()
    End Sub

    ''' <summary>
    ''' Writes one point per existing zone. Emitted is the flow on the zone's departing link,
    ''' attracted is the flow on its arriving link, and total is their sum, for TV, uvp and each
    ''' sub-parent mode at index 0 of the middle dimension. It depends on scenario_i and on the
    ''' zones' departing and arriving link rows already being set.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(ByVal fichier As String)
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim sw1 As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT;Id"
        ligne_as_string = ligne_as_string & ";Emis_TV;Attir_TV;Tot_TV"
        ligne_as_string = ligne_as_string & ";Emis_uvp;Attir_uvp;Tot_uvp"
        ligne_as_string = ligne_as_string & ";Emis_VL;Attir_VL;Tot_VL"
        ligne_as_string = ligne_as_string & ";Emis_PL;Attir_PL;Tot_PL"
        ligne_as_string = ligne_as_string & ";Emis_TC;Attir_TC;Tot_TC"
        For submode_base_bis = 1 To nbr_of_sub_parent_modes
            ligne_as_string = ligne_as_string & ";Emis_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
            ligne_as_string = ligne_as_string & ";Atti_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
            ligne_as_string = ligne_as_string & ";Tot_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
        Next
        sw1.WriteLine(ligne_as_string)
        For row_i_zone = 1 To row_max_zone
            If zone_existe_row(row_i_zone) Then
                ligne_as_string = "POINT (" & zone(row_i_zone).x_qgis & " " & zone(row_i_zone).y_qgis & ")"
                ligne_as_string = ligne_as_string & ";" & noeud_id_de_la_zone_row_zone(row_i_zone)
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                ' The CInt > 0 test blanks any value that rounds to zero. For example, 0.4 gives
                ' an empty field while 0.6 is written as 1.
                If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"

                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"

                ' The total is rounded after adding, so it can differ by one from the sum of the
                ' two printed fields.
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"

                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"

                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"

                ' Nine empty fields stand in for the VL, PL and TC groups of three header columns
                ' each, which keeps the sub-mode values under their own headers.
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ligne_as_string = ligne_as_string & ";"
                ' Each sub-parent mode repeats the departing, arriving and sum pattern in the
                ' order of its three header columns.
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                    If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(piko_double) Else ligne_as_string = ligne_as_string & ";"
                Next
                sw1.WriteLine(ligne_as_string)

            End If
        Next
        sw1.Close()
    End Sub

    ''' <summary>
    ''' Compares, per link and in uvp, scenario_i against scenario_de_comparaison_pour_delta. Rows
    ''' are kept for non-virtual links open to VL/PL traffic in at least one of the two scenarios.
    ''' The columns give the base flow, the base load, raw gains and losses, new-link flows, and
    ''' thresholded text labels in units and in percent.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(ByVal fichier As String)
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim sw1 As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT;row"
        ligne_as_string = ligne_as_string & ";flow_uvp_pce"
        ligne_as_string = ligne_as_string & ";Charge_uvp"
        ligne_as_string = ligne_as_string & ";D_plus"
        ligne_as_string = ligne_as_string & ";D_minus"
        ligne_as_string = ligne_as_string & ";D_blue"
        ligne_as_string = ligne_as_string & ";D_plus_str"
        ligne_as_string = ligne_as_string & ";D_minus_str"
        ligne_as_string = ligne_as_string & ";D_plus_pc"
        ligne_as_string = ligne_as_string & ";D_minus_pc"
        sw1.WriteLine(ligne_as_string)
        For row_link_i = 1 To row_max_link
            If link_1_fixe(row_link_i).est_connecteur_virtuel = False AndAlso (link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Or link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL) Then
                ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(row_link_i).id_qgis_link
                ' flow_uvp_pce is the comparison scenario's flow, left empty when it is not
                ' positive.
                If debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)) Else ligne_as_string = ligne_as_string & ";"
                If link_1_fixe(row_link_i).est_connecteur_virtuel = False Then
                    ' Charge_uvp is the comparison flow as a percentage of capacity. For example,
                    ' 900 uvp on a capacity of 1800 gives 50. A capacity of zero or less gives 0.
                    pipotage_double_4 = debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                    pipotage_double_4 *= 100
                    If link_1_fixe(row_link_i).capacity > 0 Then
                        pipotage_double_4 /= link_1_fixe(row_link_i).capacity
                    Else
                        pipotage_double_4 = 0
                    End If
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)
                ' The difference is current minus comparison, so it is positive for gains.
                pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                ' D_plus holds gains only on links open in both scenarios.
                If pipo_double_2 > 0 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True And link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then ligne_as_string = ligne_as_string & ";" & CInt(pipo_double_2) Else ligne_as_string = ligne_as_string & ";"
                ' D_minus holds the size of a loss only while the current flow is still positive
                ' and the link is open in both scenarios, so a link whose flow falls to zero stays
                ' empty.
                If pipo_double_2 < 0 And debits_uvp_link(scenario_i, 0, row_link_i) > 0 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True And link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then ligne_as_string = ligne_as_string & ";" & CInt(-1 * pipo_double_2) Else ligne_as_string = ligne_as_string & ";"
                ' D_blue holds the signed difference on links open now but closed in the
                ' comparison scenario.
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True And link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then ligne_as_string = ligne_as_string & ";" & CInt(pipo_double_2) Else ligne_as_string = ligne_as_string & ";"
                ' The labelled columns consider only links whose comparison flow exceeds
                ' seuil_affichage_des_variations_en_debit_min. Below it, the difference is forced
                ' to 0 and both fields stay empty. Both sides of the Or test the same value.
                If debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Or debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Then
                    pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                Else
                    pipo_double_2 = 0
                End If
                ' Labels are written as "+ n" or "- n" and only for links open in the current
                ' scenario.
                If pipo_double_2 > 0 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then ligne_as_string = ligne_as_string & ";" & "+ " & CInt(pipo_double_2) Else ligne_as_string = ligne_as_string & ";"
                If pipo_double_2 < 0 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then ligne_as_string = ligne_as_string & ";" & "- " & CInt(-1 * pipo_double_2) Else ligne_as_string = ligne_as_string & ";"
                If debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Or debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > seuil_affichage_des_variations_en_debit_min Then
                    ' The percentage is relative to the comparison flow. For example, 400 rising
                    ' to 460 gives 15, written as "+ 15 %" when
                    ' seuil_affichage_des_variations_en_pc is 10.
                    pipo_double_2 = (debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i))
                    pipo_double_2 /= debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                    pipo_double_2 *= 100
                Else
                    pipo_double_2 = 0
                End If
                If pipo_double_2 > seuil_affichage_des_variations_en_pc And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then ligne_as_string = ligne_as_string & ";" & "+ " & CInt(pipo_double_2) & " %" Else ligne_as_string = ligne_as_string & ";"
                ' A loss must fall below the negative threshold and stay above -100, so a link
                ' that loses all its flow gets no percentage label.
                If pipo_double_2 < -1 * seuil_affichage_des_variations_en_pc And pipo_double_2 > -100 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then ligne_as_string = ligne_as_string & ";" & "- " & CInt(-1 * pipo_double_2) & " %" Else ligne_as_string = ligne_as_string & ";"
                sw1.WriteLine(ligne_as_string)
            End If
        Next
        sw1.Close()
    End Sub

    ''' <summary>
    ''' Writes the whole accumulated log text with a single WriteLine; any line breaks inside the
    ''' text pass through unchanged.
    ''' </summary>
    Sub Fichier_qgis_log(ByVal fichier As String)
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim sw1 As New System.IO.StreamWriter(fichier)
        ligne_as_string = texte_complet_du_fichier_log_str
        sw1.WriteLine(ligne_as_string)
        sw1.Close()
    End Sub

    ''' <summary>
    ''' Describes the network with one row per link and no filter, so virtual connectors are
    ''' included. Each row holds the link's geometry, end nodes, length, category attributes, cost
    ''' factors, count data and per-scenario mode access.
    ''' </summary>
    Sub Fichier_qgis_reseau(ByVal fichier As String)
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        Dim sw1 As New System.IO.StreamWriter(fichier)
        ligne_as_string = "WKT"
        ligne_as_string = ligne_as_string & ";Row_qgis"
        ligne_as_string = ligne_as_string & ";Noeud_A"
        ligne_as_string = ligne_as_string & ";Noeud_B"
        ligne_as_string = ligne_as_string & ";Longueur"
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

        ' Adds one R_ column per scenario network. This loop, and the one in the rows, overwrites
        ' scenario_i and leaves it one past the last scenario.
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";R_" & reseau_nom(scenario_i)
        Next
        sw1.WriteLine(ligne_as_string)
        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
            ligne_as_string = ligne_as_string & ";" & noeud_id_depart_du_row_link(i)
            ligne_as_string = ligne_as_string & ";" & noeud_id_arrivee_du_row_link(i)
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).longueur_reelle_en_m
            ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).id
            ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).capacity_heure
            ' Converts the free-flow speed from m/s to km/h and truncates it. For example, 13.9
            ' m/s gives 50.04, written as 50.
            ligne_as_string = ligne_as_string & ";" & Math.Truncate(categorie_troncons(link_1_fixe(i).row_category).vitesse_en_ms_a_vide * 3.6)
            ' Cost factors are stored ×100, and the neutral value 100 is left empty, so only
            ' modified links show a factor.
            If link_1_fixe(i).cost_factor_x100_troncon_VL <> 100 Then ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_VL Else ligne_as_string = ligne_as_string & ";"
            If link_1_fixe(i).cost_factor_x100_troncon_PL <> 100 Then ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_PL Else ligne_as_string = ligne_as_string & ";"
            If link_1_fixe(i).cost_factor_x100_troncon_TC <> 100 Then ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_TC Else ligne_as_string = ligne_as_string & ";"
            If link_1_fixe(i).est_arbo > 0 Then ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).est_arbo Else ligne_as_string = ligne_as_string & ";"
            ' Counts come from scenario 1 only. Each is followed by an empty perso column to match
            ' the header.
            If link_2_suite(1, i).comptages_hpm > 0 Then ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hpm Else ligne_as_string = ligne_as_string & ";"
            ligne_as_string = ligne_as_string & ";"
            If link_2_suite(1, i).comptages_hps > 0 Then ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hps Else ligne_as_string = ligne_as_string & ";"
            ligne_as_string = ligne_as_string & ";"
            If link_2_suite(1, i).comptages_jo > 0 Then ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_jo Else ligne_as_string = ligne_as_string & ";"
            ligne_as_string = ligne_as_string & ";"
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";"
                ' The R_ field concatenates the indices of the sub-parent modes open on the link.
                ' For example, modes 1 and 3 give "13", and a link open to none gives an empty
                ' field.
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, i, type_sub_parent_i) = True Then ligne_as_string = ligne_as_string & type_sub_parent_i Else ligne_as_string = ligne_as_string & ""
                Next

            Next

            sw1.WriteLine(ligne_as_string)
        Next
        sw1.Close()
    End Sub

End Class
