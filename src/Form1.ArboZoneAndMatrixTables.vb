' Writes semicolon-separated text files whose rows each start with a WKT geometry (a link's stored
' WKT, a zone point or an origin–destination segment), so network results can be loaded as map
' layers. Every method deletes any file at the path, builds each row in the shared field
' ligne_as_string and writes it through a StreamWriter. Loop counters, scenario_i and the zone
' entries are shared fields rather than locals. The tree exports scan all links to find the one
' touching each zone's node, store it in the zone entry, and use that link to index
' debits_mode_veh_output_link.
Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Writes one row per link, for the current scenario_i. For every arbo whose link is that link,
    ''' the row gets one field per existing zone, holding that arbo's flow for the vehicle type on
    ''' the link arriving at the zone. Zone columns line up with the header because both loops walk
    ''' zones 1 to row_max_zone with the same existence test. A link that no arbo maps to gets only
    ''' its WKT and index. A link that several arbos map to gets one full set of zone fields per
    ''' arbo, so that row is wider than the header.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_vers_zone_TV_VL_PL(fichier As String, mon_type_de_veh As Integer)
        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        ' The header is WKT, then the link index, then "zone_" plus the node id of each zone that
        ' exists in the scenario.
        ligne_as_string = "WKT;Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                ligne_as_string = ligne_as_string & ";" & "zone_" & noeud_id_de_la_zone_row_zone(row_zone_depart)
            End If
        Next
        writer.WriteLine(ligne_as_string)

        ' Links are written in row order; the second field is the row number itself, not a stored
        ' identifier.
        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & row_link_i
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True Then
                            ' Every link is scanned, and the last one whose arrival node is the
                            ' zone's node wins. If none matches, row_troncon_arrivant keeps
                            ' whatever an earlier call stored there.
                            For row_link_k = 1 To row_max_link
                                If noeud_row_arrivee_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then
                                    zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                End If
                            Next
                            ligne_as_string = ligne_as_string & ";"
                            ' Zero or negative flows leave the field empty. CInt rounds to the
                            ' nearest integer with ties to even, so 12.5 is written as 12 and 13.5
                            ' as 14.
                            If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                ligne_as_string = ligne_as_string & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant))
                            End If
                            'si egal a 0, la ligne fonctionne mais ne figure pas dans l arbo donc non ajoutee au layer
                        End If
                    Next
                End If

            Next
            writer.WriteLine(ligne_as_string)
        Next

        writer.Close()
    End Sub

    ''' <summary>
    ''' Same header and row layout as the arriving export. Here each zone field holds the arbo's
    ''' flow on the link leaving the zone, found through the link's departure node and stored in
    ''' row_troncon_partant.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_tableau_arbo_zone_vers_troncon_TV_VL_PL(fichier As String, mon_type_de_veh As Integer)
        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        ligne_as_string = "WKT;Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                ligne_as_string = ligne_as_string & ";" & "zone_" & noeud_id_de_la_zone_row_zone(row_zone_depart)
            End If
        Next
        writer.WriteLine(ligne_as_string)

        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & row_link_i
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                            For row_link_k = 1 To row_max_link
                                ' As in the arriving export, the last matching link wins. With no
                                ' match, the departing link stored earlier is reused.
                                If noeud_row_depart_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                    zone(row_zone_depart).row_troncon_partant = row_link_k
                                End If
                            Next
                            ligne_as_string = ligne_as_string & ";"
                            If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant) > 0 Then
                                ligne_as_string = ligne_as_string & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant))
                            End If
                            'si egal a 0, la ligne fonctionne mais ne figure pas dans l arbo donc non ajoutee au layer
                        End If
                    Next
                End If

            Next
            writer.WriteLine(ligne_as_string)
        Next

        writer.Close()
    End Sub


    ''' <summary>
    ''' Combines the two previous exports. Each zone field is the arbo's flow on the link leaving
    ''' the zone plus its flow on the link arriving at it, and each part is added only when
    ''' positive. The parts are rounded separately, so 10.5 leaving and 11.5 arriving give 10 + 12 =
    ''' 22.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_tableau_arbo_zone_TV_VL_PL(fichier As String, mon_type_de_veh As Integer)
        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        ligne_as_string = "WKT;Link"
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                ligne_as_string = ligne_as_string & ";" & "zone_" & noeud_id_de_la_zone_row_zone(row_zone_depart)
            End If
        Next
        writer.WriteLine(ligne_as_string)

        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & row_link_i
            For row_arbo_j = 1 To nombre_d_arbo
                If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                            ' Departure and arrival zone are the same row here, so one scan of the
                            ' links fills both the departing and the arriving link of that zone.
                            row_zone_arrivee = row_zone_depart
                            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) Then
                                For row_link_k = 1 To row_max_link
                                    If noeud_row_depart_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                        zone(row_zone_depart).row_troncon_partant = row_link_k
                                    End If
                                    If noeud_row_arrivee_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then
                                        zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                    End If
                                Next
                                ' valeur_int is reset for each zone field, so the field stays
                                ' empty when neither part is positive.
                                valeur_int = 0
                                ligne_as_string = ligne_as_string & ";"
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant) > 0 Then
                                    valeur_int = CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_depart).row_troncon_partant))
                                End If
                                If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant) > 0 Then
                                    valeur_int = valeur_int + CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, zone(row_zone_arrivee).row_troncon_arrivant))
                                End If
                                If valeur_int > 0 Then
                                    ligne_as_string = ligne_as_string & valeur_int
                                End If
                            End If
                        End If
                    Next
                End If

            Next
            writer.WriteLine(ligne_as_string)
        Next

        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes a Debit layer for a single zone, in which only links carrying a positive value for
    ''' that zone get a row. The zone parameter is a row number that hides the zone array, so the
    ''' array is reached through Me.zone.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(fichier As String, zone As Integer, mon_type_de_veh As Integer, sens As Integer)
        'sens = 1 -> zone -> reseau
        'sens = 2 -> reseau -> zone
        'sens = 3 -> zone <-> reseau
        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        ' This test reads the departing and arriving links already stored in the zone entry by an
        ' earlier export or call, before the loop below refreshes them. If neither has positive
        ' flow at index 0 of debits_tv_link, the deleted file is not recreated.
        If debits_tv_link(scenario_i, 0, Me.zone(zone).row_troncon_partant) > 0 Or debits_tv_link(scenario_i, 0, Me.zone(zone).row_troncon_arrivant) > 0 Then
            Dim writer As New StreamWriter(fichier)
            ligne_as_string = "WKT;Link"
            ligne_as_string = ligne_as_string & ";" & "Debit"
            writer.WriteLine(ligne_as_string)

            For row_link_i = 1 To row_max_link
                ' The flag is reset per link; the row is kept only if at least one arbo on this
                ' link yields a positive value.
                il_faut_ecrire_la_ligne = False
                ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
                ligne_as_string = ligne_as_string & ";" & row_link_i
                For row_arbo_j = 1 To nombre_d_arbo
                    If row_link_de_l_arbo(row_arbo_j) = row_link_i Then
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(zone) Then
                            row_zone_depart = zone
                            row_zone_arrivee = zone
                            For row_link_k = 1 To row_max_link
                                If noeud_row_depart_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                    Me.zone(row_zone_depart).row_troncon_partant = row_link_k
                                End If
                                If noeud_row_arrivee_du_row_link(row_link_k) = noeud_row_de_la_zone_row_zone(row_zone_arrivee) Then
                                    Me.zone(row_zone_arrivee).row_troncon_arrivant = row_link_k
                                End If
                            Next
                            valeur_int = 0
                            ligne_as_string = ligne_as_string & ";"
                            ' With sens 1 the departing flow is taken whatever its sign, and with
                            ' sens 2 the arriving flow. With sens 3 each is added only when
                            ' positive, so 25.4 leaving and 10 arriving give 25 + 10 = 35.
                            If sens = 1 Or (sens = 3 AndAlso debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_depart).row_troncon_partant) > 0) Then
                                valeur_int = CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_depart).row_troncon_partant))
                            End If
                            If sens = 2 Or (sens = 3 AndAlso debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_arrivee).row_troncon_arrivant) > 0) Then
                                valeur_int = valeur_int + CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_j, Me.zone(row_zone_arrivee).row_troncon_arrivant))
                            End If
                            If valeur_int > 0 Then
                                ligne_as_string = ligne_as_string & valeur_int
                                il_faut_ecrire_la_ligne = True
                            End If
                        End If
                        'si egal a 0, la ligne fonctionne mais ne figure pas dans l arbo donc non ajoutee au layer
                    End If
                Next
                ' When several arbos map to the link, each adds one field after the Debit column
                ' (empty when not positive), so the row can be wider than the header.
                If il_faut_ecrire_la_ligne = True Then
                    writer.WriteLine(ligne_as_string)
                End If

            Next

            writer.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes one row per link that does not connect a zone and is open to VL_PL vehicles in
    ''' scenario_i or in scenario_de_comparaison_pour_delta. Each row compares the uvp flows at
    ''' index 0 of the two scenarios. Conditions that fail write an empty field, so every row keeps
    ''' the nine columns of the header.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        ligne_as_string = "WKT;row"
        ligne_as_string = ligne_as_string & ";flow_uvp_pce"
        ligne_as_string = ligne_as_string & ";Charge_uvp"
        ligne_as_string = ligne_as_string & ";D_plus"
        ligne_as_string = ligne_as_string & ";D_minus"
        ligne_as_string = ligne_as_string & ";D_blue"
        ligne_as_string = ligne_as_string & ";D_plus_pc"
        ligne_as_string = ligne_as_string & ";D_minus_pc"
        writer.WriteLine(ligne_as_string)

        For row_link_i = 1 To row_max_link
            If link_1_fixe(row_link_i).connecte_une_zone = False Then
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Or link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                    ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
                    ' The second column holds id_qgis_link, not the row number used by the tree
                    ' exports.
                    ligne_as_string = ligne_as_string & ";" & link_1_fixe(row_link_i).id_qgis_link
                    If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then
                        ligne_as_string = ligne_as_string & ";" & CInt(debits_uvp_link(scenario_i, 0, row_link_i))
                    Else
                        ligne_as_string = ligne_as_string & ";" & ""
                    End If
                    If link_1_fixe(row_link_i).connecte_une_zone = False Then
                        ' Charge is the flow as a percentage of capacity. 520 uvp on a link of
                        ' capacity 1600 gives 32.5, written as 32 because CInt rounds ties to
                        ' even. A capacity of zero or less writes 0.
                        pipotage_double_4 = debits_uvp_link(scenario_i, 0, row_link_i)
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

                    ' The difference between the two scenarios is positive when the current
                    ' scenario carries more flow. It feeds D_plus, D_minus and D_blue, and the
                    ' variable is reused below for the percentage.
                    pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                    ' D_plus needs a rise and the link open in both scenarios.
                    If pipo_double_2 > 0 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True And link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                        ligne_as_string = ligne_as_string & ";" & CInt(pipo_double_2)
                    Else
                        ligne_as_string = ligne_as_string & ";" & ""
                    End If
                    ' D_minus holds the size of a drop, but only while the link still carries flow
                    ' now, so a drop to zero stays blank.
                    If pipo_double_2 < 0 And debits_uvp_link(scenario_i, 0, row_link_i) > 0 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True And link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                        ligne_as_string = ligne_as_string & ";" & CInt(-1 * pipo_double_2)
                    Else
                        ligne_as_string = ligne_as_string & ";" & ""
                    End If
                    ' D_blue is the signed difference for a link that is open now but closed in
                    ' the comparison scenario, whatever its sign.
                    If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True And link_2_suite(scenario_de_comparaison_pour_delta, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then
                        ligne_as_string = ligne_as_string & ";" & CInt(pipo_double_2)
                    Else
                        ligne_as_string = ligne_as_string & ";" & ""
                    End If

                    ' This is the percentage change against the comparison scenario: 520 now
                    ' against 400 gives 30. With no positive comparison flow, the change counts as
                    ' 0 and both percentage columns stay blank.
                    If debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i) > 0 Then
                        pipo_double_2 = debits_uvp_link(scenario_i, 0, row_link_i) - debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i)
                        pipo_double_2 = pipo_double_2 / (debits_uvp_link(scenario_de_comparaison_pour_delta, 0, row_link_i))
                        pipo_double_2 = pipo_double_2 * 100
                    Else
                        pipo_double_2 = 0
                    End If
                    ' Only changes above 3 percent are shown, as text such as "+ 30 %", so these
                    ' columns hold labels rather than numbers.
                    If pipo_double_2 > 3 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                        ligne_as_string = ligne_as_string & ";+ " & CInt(pipo_double_2) & " %"
                    Else
                        ligne_as_string = ligne_as_string & ";" & ""
                    End If
                    ' A fall to zero gives exactly -100 and is excluded, as are falls of 3 percent
                    ' or less.
                    If pipo_double_2 < -3 And pipo_double_2 > -100 And link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                        ligne_as_string = ligne_as_string & ";- " & CInt(-1 * pipo_double_2) & " %"
                    Else
                        ligne_as_string = ligne_as_string & ";" & ""
                    End If

                    writer.WriteLine(ligne_as_string)
                End If
            End If

        Next

        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes one point per existing zone with three columns for each scenario: trips emitted (row
    ''' sum of matrice_1_du_scenario), trips attracted (column sum) and their total. Header names
    ''' join E, A or T with periode_hpm_hps_jo_as_string and the scenario's horizon name, in the
    ''' same scenario order as the row values.
    ''' </summary>
    Public Sub Fichier_unique_noeuds_zones_csv_resultats_TV_colonnes_emis_attires_total_a_verifier(fichier As String)

        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        ligne_as_string = "WKT;Id"
        ' This method drives the shared scenario_i as its loop counter, so afterwards scenario_i
        ' holds nbre_de_scenarios + 1. Any later export that reads scenario_i needs it set again.
        For scenario_i = 1 To nbre_de_scenarios
            entete_de_colonne = "E" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & entete_de_colonne
            entete_de_colonne = "A" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & entete_de_colonne
            entete_de_colonne = "T" & periode_hpm_hps_jo_as_string & "_" & nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & entete_de_colonne
        Next
        writer.WriteLine(ligne_as_string)

        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                ' CStr formats the coordinates with the current culture, so the decimal separator
                ' follows the machine's settings.
                ligne_as_string = "POINT (" & CStr(zone(row_zone_depart).x_qgis) & " " & CStr(zone(row_zone_depart).y_qgis) & ")"
                ligne_as_string = ligne_as_string & ";" & noeud_id_de_la_zone_row_zone(row_zone_depart)
                For scenario_i = 1 To nbre_de_scenarios
                    pipotage_double_1 = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) Then
                            ' The sums read matrix 1 of the scenario and count only existing
                            ' destination zones.
                            pipotage_double_1 += matrice_1_du_scenario(scenario_i, row_zone_depart, row_zone_arrivee)
                        End If
                    Next
                    ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_1)
                    pipotage_double_2 = 0
                    For row_zone_arrivee = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) Then
                            ' The attracted sum counts only existing origin zones, matching the
                            ' filter on the emitted sum.
                            pipotage_double_2 += matrice_1_du_scenario(scenario_i, row_zone_arrivee, row_zone_depart)

                        End If
                    Next
                    ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_2)
                    ' Intrazonal trips sit in both sums, so the total counts them twice. The total
                    ' is rounded from the unrounded sums, so E 10.5 and A 10.5 are written as 10
                    ' and 10 with T 21.
                    pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                    ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)
                Next
                writer.WriteLine(ligne_as_string)
            End If
        Next

        writer.Close()

    End Sub

    ''' <summary>
    ''' Writes one desire line per origin–destination pair, drawn as a two-point segment between the
    ''' zones' coordinates. Unlike the other exports, zones are not filtered by existence in the
    ''' scenario, and they are labelled by id_zone rather than by node id.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_matrices_colonne(fichier As String)
        If System.IO.File.Exists(fichier) = True Then
            ' Attempt to delete.
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        ligne_as_string = "WKT;zone_O;zone_D;flow"
        writer.WriteLine(ligne_as_string)
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                ' Zero and negative cells of matrix num_matrice_trips_i produce no row, so pairs
                ' without trips are absent from the layer.
                If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                    ligne_as_string = "MULTILINESTRING ((" & zone(row_zone_depart).x_qgis & " " & zone(row_zone_depart).y_qgis & "," & zone(row_zone_arrivee).x_qgis & " " & zone(row_zone_arrivee).y_qgis & "))"
                    ligne_as_string = ligne_as_string & ";" & zone(row_zone_depart).id_zone & ";" & zone(row_zone_arrivee).id_zone
                    If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                        ' The trip value is written unrounded and formatted with the current
                        ' culture.
                        ligne_as_string = ligne_as_string & ";" & matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    End If
                    writer.WriteLine(ligne_as_string)
                End If
            Next
        Next

        writer.Close()
    End Sub

End Class
