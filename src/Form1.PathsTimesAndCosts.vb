' Works out which zones can reach which other zones on a road and transit network, the loaded
' travel time of each link from its flow-to-capacity ratio, a generalized cost for each link, and
' the least generalized cost from one origin zone to every node. The procedures take no parameters
' and exchange everything through class-level state. scenario_i, num_matrice_trips_i and
' row_zone_depart select the scenario, trip matrix and origin, and arrays such as
' Tps_parcours_en_charge_des_troncons_en_s and cout_generalise_troncon_uvp carry results from one
' step to the next. Travel times must therefore be computed before generalized costs, and costs
' before node potentials. The zone reachability pass must fill existence_chemin_od before the
' flow-versus-path check reads it.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography



Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' For each VL-capable matrix and scenario, marks which ordered zone pairs are joined by a
    ''' chain of links open to VL/PL traffic, ignoring link costs, and records a sweep count for
    ''' each pair. It then logs pairs that carry flow but have no path, and the pairs with the
    ''' largest recorded count. Connectivity depends only on link openness, so the same reachability
    ''' is recomputed for each qualifying matrix, while the warnings filter on that matrix's flows.
    ''' </summary>
    Public Sub Calcul_existence_des_chemins_entre_zones_pour_VL_pour_le_moment_a_refaire()

        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees

            ' Only matrices that exist and whose trips are entirely VL or combined VL/TC are
            ' examined; PL-only or TC-only matrices leave existence_chemin_od untouched.
            If (type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True) And (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = True Or (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = True)) Then

                ' These trackers are reset for each matrix but not for each scenario, so the
                ' logged maximum covers all scenarios of the matrix.
                longueur_max_chemin_min_entre_zones_A_B = 0
                longueur_max_chemin_min_de_zone_A = 0
                longueur_max_chemin_min_vers_zone_B = 0

                For scenario_i = 1 To nbre_de_scenarios

                    For row_zone_depart = 1 To row_max_zone

                        For row_zone_arrivee = 1 To row_max_zone

                            ' Every pair starts unreachable, with a length equal to
                            ' longueur_max_chemin_parametre; pairs that are never reached,
                            ' including same-zone pairs, keep these values.
                            existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False

                            longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) = longueur_max_chemin_parametre


                        Next
                    Next
                Next

                For scenario_i = 1 To nbre_de_scenarios

                    For row_zone_depart = 1 To row_max_zone

                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then


                            ' Reached flags are cleared once per origin and then only grow, so
                            ' while destinations for the same origin are scanned, the sweeps
                            ' already done stay in effect.
                            For row_i_noeud = 1 To row_max_noeud

                                noeud_row_xx_atteint(row_i_noeud) = False

                            Next

                            ' Only the origin zone's node is seeded as reached; every other node
                            ' becomes reached through open links.
                            noeud_row_xx_atteint(noeud_row_de_la_zone_row_zone(row_zone_depart)) = True

                            For row_zone_arrivee = 1 To row_max_zone

                                If (row_zone_depart <> row_zone_arrivee) And (zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True) Then

                                    ' Each iteration is one sweep over all links that spreads the
                                    ' reached flag from the start node to the end node of each
                                    ' open link. The loop ends as soon as the destination node is
                                    ' reached, or after longueur_max_chemin_parametre + 32 sweeps.
                                    ' Within a sweep, links are taken in row order, so one sweep
                                    ' can extend the reached set by several links, and loop_i does
                                    ' not exceed the link count of the shortest chain.
                                    loop_i = 0
                                    Do

                                        loop_i = loop_i + 1

                                        ' Because flags carry over from earlier destinations, this
                                        ' destination may already be reached on entry; then no
                                        ' sweep is done and the loop ends with loop_i = 1.
                                        If noeud_row_xx_atteint(noeud_row_de_la_zone_row_zone(row_zone_arrivee)) = False Then

                                            For row_link_i = 1 To row_max_link

                                                If (link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True) Then

                                                    If (noeud_row_xx_atteint(noeud_row_depart_du_row_link(row_link_i)) = True) Then

                                                        noeud_row_xx_atteint(noeud_row_arrivee_du_row_link(row_link_i)) = True

                                                    End If

                                                End If

                                            Next row_link_i

                                        End If

                                        ' The warning fires once, on sweep
                                        ' longueur_max_chemin_parametre + 30, and only for pairs
                                        ' with positive flow in this matrix. With a parameter of
                                        ' 50 that is sweep 80, and the loop gives up two sweeps
                                        ' later, at 82.
                                        If loop_i = longueur_max_chemin_parametre + 30 And (matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0.0) Then

                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Path length (number of links) VL beetwen nodes : " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " = " & loop_i)
                                        End If

                                    Loop Until (noeud_row_xx_atteint(noeud_row_de_la_zone_row_zone(row_zone_arrivee)) = True) Or loop_i > (longueur_max_chemin_parametre + 31)

                                    ' A length is stored only when it is strictly below the
                                    ' parameter. With a parameter of 50, a pair reached on sweep 3
                                    ' stores 3, while a pair reached on sweep 50 or later keeps 50
                                    ' even though it is still flagged as existing below.
                                    If loop_i < longueur_max_chemin_parametre Then

                                        If noeud_row_xx_atteint(noeud_row_de_la_zone_row_zone(row_zone_arrivee)) = True Then

                                            longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) = loop_i

                                        End If
                                    End If

                                    ' The maximum includes failed searches, so with a parameter of
                                    ' 50 an unreachable pair reports 82 here.
                                    If loop_i > longueur_max_chemin_min_entre_zones_A_B Then
                                        longueur_max_chemin_min_entre_zones_A_B = loop_i
                                        longueur_max_chemin_min_de_zone_A = noeud_id_de_la_zone_row_zone(row_zone_depart)
                                        longueur_max_chemin_min_vers_zone_B = noeud_id_de_la_zone_row_zone(row_zone_arrivee)
                                    End If

                                    If noeud_row_xx_atteint(noeud_row_de_la_zone_row_zone(row_zone_arrivee)) = True Then

                                        existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = True

                                    End If

                                End If

                            Next row_zone_arrivee

                        End If


                    Next row_zone_depart

                Next scenario_i

                ' Logs the largest sweep count, the node ids of the zone pair that produced it,
                ' and the permitted parameter.
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Max des longueurs de chemins VL min (sans tenir compte des couts des troncons) : " & longueur_max_chemin_min_entre_zones_A_B & " troncons entre les zones " & longueur_max_chemin_min_de_zone_A & " et " & longueur_max_chemin_min_vers_zone_B & " (sur " & longueur_max_chemin_parametre & " autorisés)")

                '   This next part is supposed to detect the situation where one mit of a trip matrix has a flow, but there is no path to allow it to go anywhere.

                For scenario_i = 1 To nbre_de_scenarios

                    For row_zone_depart = 1 To row_max_zone

                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then

                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True) Then
                                    If (row_zone_depart <> row_zone_arrivee) Then
                                        ' A pair is reported only if it has no path in this
                                        ' scenario and this matrix carries a positive flow for it.
                                        If existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False Then
                                            If (matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0.0) Then

                                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Pas de chemin entre noeud/zone " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee))

                                            End If
                                        End If
                                    End If
                                End If
                            Next row_zone_arrivee

                        End If

                    Next row_zone_depart

                    ' Finds the largest stored length among pairs with flow. An unreachable pair
                    ' with flow contributes the parameter value itself, so it can set the maximum.
                    longueur_max_des_chemins_min_od_dble = 0

                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True) Then
                                    If (row_zone_depart <> row_zone_arrivee) Then
                                        ' The comparison is strict, so the first pair found with
                                        ' the largest value sets it; ties are covered by the
                                        ' listing loop below.
                                        If longueur_max_des_chemins_min_od_dble < longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                            If (matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0.0) Then
                                                longueur_max_des_chemins_min_od_dble = longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee)
                                            End If
                                        End If
                                    End If
                                End If
                            Next row_zone_arrivee
                        End If
                    Next row_zone_depart
                    ' Logs the maximum, then lists every pair with flow whose stored length equals
                    ' it, so all tied pairs appear.
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "pipouf - length_min_path_od " & longueur_max_des_chemins_min_od_dble)
                    For row_zone_depart = 1 To row_max_zone
                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True) Then
                                    If (row_zone_depart <> row_zone_arrivee) Then
                                        If longueur_max_des_chemins_min_od_dble = longueur_min_chemin_od_a_vide(scenario_i, row_zone_depart, row_zone_arrivee) Then
                                            If (matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0.0) Then
                                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "pipouf - length_min_path_od " & longueur_max_des_chemins_min_od_dble & " entre zones " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee))
                                            End If
                                        End If
                                    End If
                                End If
                            Next row_zone_arrivee
                        End If
                    Next row_zone_depart
                Next scenario_i
            End If
        Next num_matrice_trips_i
    End Sub

    ''' <summary>
    ''' Warns for every ordered zone pair, in every scenario and existing matrix, that has positive
    ''' flow but no path flagged in existence_chemin_od. Each warning gives the scenario number, the
    ''' matrix number and the flow. This check reads existence_chemin_od as filled by the
    ''' reachability procedure, and, unlike that procedure's checks, it does not test for same-zone
    ''' pairs.
    ''' </summary>
    Public Sub Recalcul_des_matrices_utiles_a_refaire()
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees

            If (type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True) Then

                For scenario_i = 1 To nbre_de_scenarios

                    For row_zone_depart = 1 To row_max_zone

                        If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                            For row_zone_arrivee = 1 To row_max_zone
                                If (zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True) Then
                                    ' Pairs are skipped unless their existence flag is False and
                                    ' the flow in this matrix is strictly positive; zero or
                                    ' negative flows never warn.
                                    If existence_chemin_od(scenario_i, row_zone_depart, row_zone_arrivee) = False Then
                                        If (matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0.0) Then
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "scenar " & scenario_i & " ")
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "veh " & num_matrice_trips_i & " ")
                                            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - flux entre noeud/zone " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " : " & matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) & " mais pas de chemin")
                                        End If
                                    End If
                                End If
                            Next row_zone_arrivee
                        End If
                    Next row_zone_depart
                Next scenario_i

            End If
        Next num_matrice_trips_i

        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees

            If (type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True) Then

                If (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = True) Then


                End If
            End If
        Next num_matrice_trips_i
    End Sub


    ''' <summary>
    ''' Sets each link's loaded travel time in seconds from its free-flow time and the scenario's
    ''' flow in passenger-car units. It uses a volume-delay curve whose shape depends on the period
    ''' of day and on whether the link category is motorway or grade-separated. scenario_i is read
    ''' from shared state, so the caller must set the scenario first.
    ''' </summary>
    Public Sub Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s()
        '   Calcul du temps de parcours avec charge du trafic sur le troncon. Affectation des débits et flux (en uvp, puis spécifiques en PL) sur les troncons.
        '   Affectation des couts des troncons pour le calcul des longeurs minmales

        For row_du_link = 1 To row_max_link

            ' Every link starts at its free-flow time, which is kept for links with no capacity,
            ' no flow, or that are closed to VL/PL.
            Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = link_1_fixe(row_du_link).tps_s_parcours_a_vide
        Next

        For row_du_link = 1 To row_max_link

            ' Periods 1 and 2 use a steeper curve with smaller offsets; any other period value
            ' takes the second set.
            If choix_periode_jour_as_byte = 1 Or choix_periode_jour_as_byte = 2 Then

                ' Motorway or grade-separated links get an exponent 0.1 lower and a larger offset,
                ' which moves the sharp rise in travel time to a higher load ratio.
                courbure_exposant = 4.8
                If categorie_troncons(link_1_fixe(row_du_link).row_category).autoroute_ou_denivele Then
                    courbure_exposant = courbure_exposant - 0.1
                    decalage = 1.55
                Else
                    decalage = 1.45
                End If
                proportionalite = 9.0
                coeff_multiplicateur = 0.2

            Else

                courbure_exposant = 4.0
                If categorie_troncons(link_1_fixe(row_du_link).row_category).autoroute_ou_denivele Then
                    courbure_exposant = courbure_exposant - 0.1
                    decalage = 1.75
                Else
                    decalage = 1.6
                End If
                proportionalite = 9.0
                coeff_multiplicateur = 0.25

            End If

            ' The curve applies only to links open to VL/PL with positive capacity and positive
            ' flow, where the flow is read at index 0 of the second dimension of debits_uvp_link.
            If link_2_suite(scenario_i, row_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                If link_1_fixe(row_du_link).capacity > 0 And debits_uvp_link(scenario_i, 0, row_du_link) > 0 Then
                    pippox_double = debits_uvp_link(scenario_i, 0, row_du_link)
                    ' With load ratio x, exponent n, offset d, proportionality p and coefficient
                    ' c, the factor is 1 + p·x^n/(d^n + x^n) + c·x, and the loaded time is the
                    ' free-flow time times that factor. For period 1 on an ordinary link at x = 1:
                    ' n = 4.8 and d = 1.45, so d^n ≈ 5.95 and the factor is 1 + 9/6.95 + 0.2 ≈
                    ' 2.49. As x grows, the middle term tends to p = 9 while the last term keeps
                    ' growing linearly.
                    charge_intermediaire_double = pippox_double / (link_1_fixe(row_du_link).capacity)
                    pippox_double = charge_intermediaire_double ^ courbure_exposant
                    pipotage_double_4 = decalage ^ courbure_exposant
                    piko_double = pipotage_double_4 + pippox_double
                    piko_double = 1 / piko_double
                    piko_double = piko_double * proportionalite
                    piko_double = piko_double * pippox_double
                    piko_double = piko_double + 1.0
                    piko_double = piko_double + coeff_multiplicateur * charge_intermediaire_double
                    pippox_double = (link_1_fixe(row_du_link).tps_s_parcours_a_vide * piko_double)

                    Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = pippox_double
                End If
            Else
                ' For links closed to VL/PL, any transit parent sub-mode allowed on the link gets
                ' the free-flow time, the same value set at the start.
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If (link_ouvert_au_sub_parent(scenario_i, row_du_link, type_sub_parent_i) = True) Then
                        If (type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True) Then
                            Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = link_1_fixe(row_du_link).tps_s_parcours_a_vide
                        End If
                    End If
                Next
            End If

            ' Times of 1 second or less are raised to exactly 1 with a non-critical warning, which
            ' keeps the later division of length by travel time away from zero.
            If Tps_parcours_en_charge_des_troncons_en_s(row_du_link) <= 1.0 Then
                Tps_parcours_en_charge_des_troncons_en_s(row_du_link) = 1.0

                Proc_warning_non_critical_without_termination("C est la merde - Troncon  " & row_du_link)

            End If


        Next

    End Sub
    ''' <summary>
    ''' Builds two generalized cost arrays for each link, for the current scenario and trip matrix:
    ''' one for road vehicles and one for transit on its own right of way. Each cost is
    ''' coeff_tps_pour_cout_generalise_trajet times the rounded loaded time plus the real length in
    ''' metres, then scaled by per-link percentage factors chosen by the matrix's trip type. It
    ''' reads Tps_parcours_en_charge_des_troncons_en_s, so the travel-time procedure must run first
    ''' for the same scenario.
    ''' </summary>
    Public Sub Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours()
        For row_link_i = 1 To row_max_link
            ' Both costs start at the default maximum; links closed to VL/PL keep this value in
            ' the road array.
            cout_generalise_troncon_uvp(row_link_i) = cout_gener_troncon_max_par_defaut
            cout_generalise_troncon_TC_site_propre(row_link_i) = cout_gener_troncon_max_par_defaut
        Next

        '   Car attention, il faut faire la boucle suivante uniquement sur les troncons accessibles au véhicule en cours d'analyse
        For row_link_j = 1 To row_max_link
            piko_double = Tps_parcours_en_charge_des_troncons_en_s(row_link_j)

            If (link_2_suite(scenario_i, row_link_j).est_ouvert_a_la_circulation_des_veh_VL_PL = True) Then

                ' Loaded times above ten million seconds are logged as critical but are still used
                ' below.
                If (piko_double > 10000000) Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "CRITICAL WARNING - 10 !!!!")
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "CRITICAL WARNING - Link : " & row_link_j & " of scenario " & scenario_i)
                End If

                ' Loaded speed in metres per second is length divided by loaded time; the time is
                ' at least 1 once the travel-time procedure has run.
                link_2_suite(scenario_i, row_link_j).vitesse_en_ms_en_charge = link_1_fixe(row_link_j).longueur_reelle_en_m / piko_double
                ' CInt rounds the time to the nearest integer, with halves going to the even
                ' neighbour, and raises OverflowException outside the Int32 range. Example: a time
                ' of 60.4 s, a coefficient of 2 and a length of 500 m give 2 × 60 + 500 = 620;
                ' with a VL factor of 120 the road cost becomes 620 × 120 / 100 = 744.
                cout_generalise_troncon_uvp(row_link_j) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(row_link_j).longueur_reelle_en_m
                cout_generalise_troncon_TC_site_propre(row_link_j) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(row_link_j).longueur_reelle_en_m

                ' The threshold, numerically one tenth of Int32.MaxValue, is tested on the
                ' unscaled cost, and the warning leaves the value unchanged.
                If cout_generalise_troncon_uvp(row_link_j) > 214748364.7 Then

                    Proc_warning_non_critical_without_termination("Attention ! Troncon : " & row_link_j & " du scenario " & scenario_i)

                End If

                If cout_generalise_troncon_TC_site_propre(row_link_j) > 214748364.7 Then

                    Proc_warning_non_critical_without_termination("Attention ! Troncon : " & row_link_j & " du scenario " & scenario_i)

                End If


                ' A combined VL/TC matrix gets the VL factor on the road cost and, below, the TC
                ' factor on the transit cost, while a PL-only matrix gets the PL factor. A matrix
                ' matching none of these flags keeps the unscaled costs.
                If (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = True Or (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = True)) Then

                    cout_generalise_troncon_uvp(row_link_j) = cout_generalise_troncon_uvp(row_link_j) * link_1_fixe(row_link_j).cost_factor_x100_troncon_VL / 100.0

                End If

                If (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_PL = True) Then

                    cout_generalise_troncon_uvp(row_link_j) = cout_generalise_troncon_uvp(row_link_j) * link_1_fixe(row_link_j).cost_factor_x100_troncon_PL / 100.0

                End If

                If (type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = True) Then

                    cout_generalise_troncon_TC_site_propre(row_link_j) = cout_generalise_troncon_TC_site_propre(row_link_j) * link_1_fixe(row_link_j).cost_factor_x100_troncon_TC / 100.0

                End If

            Else

                ' Links closed to VL/PL get only a transit cost, scaled by the TC factor whatever
                ' the trip type, and their road cost stays at the default maximum.
                cout_generalise_troncon_TC_site_propre(row_link_j) = coeff_tps_pour_cout_generalise_trajet * CInt(piko_double) + link_1_fixe(row_link_j).longueur_reelle_en_m

                cout_generalise_troncon_TC_site_propre(row_link_j) = cout_generalise_troncon_TC_site_propre(row_link_j) * link_1_fixe(row_link_j).cost_factor_x100_troncon_TC / 100.0

            End If

        Next row_link_j

    End Sub

    ''' <summary>
    ''' Computes, for origin zone row_zone_depart, the least generalized cost (potential) of
    ''' reaching each node under each sub-parent mode, for the current matrix and scenario. It picks
    ''' the sub-mode the trip starts in from the matrix's allowed modes and the origin's outgoing
    ''' link, then runs a repeated link relaxation in that mode. For combined VL/TC trips, a second
    ''' pass runs in the other mode, seeded at interchange nodes with the first-pass cost plus a
    ''' fixed transfer cost. The generalized costs of the current matrix must already be built.
    ''' </summary>
    Public Sub Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine()

        ' Affectation des couts généralisés des troncons pour déterminer les potentiels des noeuds d'accès, pour le type de véhicule en cours.
        For row_i_noeud = 1 To row_max_noeud
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                ' Every node and mode starts at cout_gen_trajet_max, which the second pass uses as
                ' the marker for a node that was not reached.
                potentiel_du_row_noeud_depuis_O(row_i_noeud, type_sub_parent_i) = cout_gen_trajet_max
            Next
        Next

        '        Now the begin of the trip
        sub_mode_de_debut_du_trajet = 0
        ' With one allowed mode, the start mode is an allowed VL parent sub-mode for a VL-only
        ' matrix, or an allowed PL parent sub-mode for a PL-only matrix, as long as the origin
        ' zone's outgoing link is open to it. If several qualify, each gets potential 0 at the
        ' origin node and the last one sets sub_mode_de_debut_du_trajet; if none qualifies, it
        ' stays 0.
        If nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) = 1 Then
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True Then
                    If (type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = True And type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = True) Then
                        If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then
                            potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                            sub_mode_de_debut_du_trajet = type_sub_parent_i
                        End If
                    End If
                    If (type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL = True And type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_PL = True) Then
                        If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then
                            potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                            sub_mode_de_debut_du_trajet = type_sub_parent_i
                        End If
                    End If
                End If
            Next type_sub_parent_i
        End If
        ' For a combined matrix with two modes, an allowed VL parent sub-mode open on the origin's
        ' outgoing link becomes the start mode; a transit parent sub-mode is tried only when no VL
        ' one was found.
        If nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) = 2 Then
            If type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True Then
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = True Then

                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then

                                potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                                sub_mode_de_debut_du_trajet = type_sub_parent_i
                            End If
                        End If
                    End If
                Next type_sub_parent_i
                '    arghh, bug on attendait que le mode VL soit déclaré dans les matrices en premier, hors ce n'était pas le cas!! 16 oct 2019
                If sub_mode_de_debut_du_trajet = 0 Then
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True Then

                            If link_ouvert_au_sub_parent(scenario_i, zone(row_zone_depart).row_troncon_partant, type_sub_parent_i) = True Then

                                potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_depart), type_sub_parent_i) = 0
                                sub_mode_de_debut_du_trajet = type_sub_parent_i
                            End If
                        End If
                    Next type_sub_parent_i
                End If
            End If
        End If
        'real end of the trip

        second_sub_mode_de_fin_de_trajet_possible = sub_mode_de_debut_du_trajet

        ' The second mode defaults to the start mode; for a combined matrix with more than one
        ' allowed mode, it becomes the last allowed sub-mode, in index order, that differs from
        ' the start mode.
        If nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) > 1 Then
            If type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC Then

                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True Then
                        If type_sub_parent_i <> sub_mode_de_debut_du_trajet Then
                            second_sub_mode_de_fin_de_trajet_possible = type_sub_parent_i
                        End If
                    End If
                Next type_sub_parent_i

            End If
        End If

        ' One pass runs for each allowed mode: pass 1 in the start mode and pass 2 in the second
        ' mode. Each pass clears the reached flags, and pass 1 reseeds only the origin node, whose
        ' potential of 0 was set above.
        For passe_du_sub_mode = 1 To nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i)
            If passe_du_sub_mode = 1 Then
                type_sub_parent_i = sub_mode_de_debut_du_trajet
            End If
            If passe_du_sub_mode = 2 Then
                type_sub_parent_i = second_sub_mode_de_fin_de_trajet_possible
            End If

            If passe_du_sub_mode = 1 Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_a_deja_ete_atteint(row_i_noeud) = False
                Next
                noeud_a_deja_ete_atteint(noeud_row_de_la_zone_row_zone(row_zone_depart)) = True
            End If
            If passe_du_sub_mode = 2 Then
                For row_i_noeud = 1 To row_max_noeud
                    noeud_a_deja_ete_atteint(row_i_noeud) = False
                Next
            End If

            ' Pass 2 of a combined trip starts from every existing interchange node reached in
            ' pass 1, at that cost plus
            ' cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie. For example, an
            ' interchange reached at 1200 with a transfer cost of 300 starts the second pass at
            ' 1500.
            If passe_du_sub_mode = 2 Then
                If type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC Then
                    For row_i_noeud = 1 To row_max_noeud
                        If noeud(row_i_noeud).noeud_existe Then
                            If noeud_est_correspondance_VP_TC_ou_TC_VP(row_i_noeud, scenario_i) Then
                                If potentiel_du_row_noeud_depuis_O(row_i_noeud, sub_mode_de_debut_du_trajet) < cout_gen_trajet_max Then
                                    potentiel_du_row_noeud_depuis_O(row_i_noeud, type_sub_parent_i) = potentiel_du_row_noeud_depuis_O(row_i_noeud, sub_mode_de_debut_du_trajet) + cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie
                                    noeud_a_deja_ete_atteint(row_i_noeud) = True
                                End If
                            End If
                        End If
                    Next row_i_noeud
                End If
            End If

            ' A link is usable in this pass if it is open to the current sub-mode and does not
            ' start at a zone node other than the origin's, so paths cannot pass through other
            ' zones. The set is rebuilt for each pass because openness depends on the sub-mode.
            For row_link_i = 1 To row_max_link
                troncon_a_utilise(row_link_i) = False
                If link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) Then
                    If noeud(noeud_row_depart_du_row_link(row_link_i)).est_une_zone = False Or noeud_row_depart_du_row_link(row_link_i) = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                        troncon_a_utilise(row_link_i) = True
                    End If
                End If
            Next row_link_i

            '   Lire tous les troncons autorisés, si le noeud depart par lequel il rentre a deja ete atteint, alors un accès est possible
            loop_i = 0
            ' Each sweep relaxes every usable link whose start node is reached. The loop stops
            ' once loop_i exceeds derniere_loop_avec_modif + 3, meaning after four sweeps in a row
            ' with no change, or once it exceeds nb_max_loop. Because derniere_loop_avec_modif
            ' starts at 1, at least five sweeps run when nb_max_loop allows. Example: if the last
            ' change happens on sweep 7, sweeps 8 to 11 change nothing and the loop ends with
            ' loop_i = 11.
            derniere_loop_avec_modif = 1
            Do
                loop_i = loop_i + 1 'to avoid infinity loops
                aucun_cout_acces_noeud_modifie = True
                For row_link_i = 1 To row_max_link
                    If troncon_a_utilise(row_link_i) = True Then
                        If noeud_a_deja_ete_atteint(noeud_row_depart_du_row_link(row_link_i)) = True Then
                            potentiel_debut_int = potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), type_sub_parent_i)
                            ' Links whose end node already costs no more than their start node are
                            ' skipped before their cost is looked up.
                            If potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) > potentiel_debut_int Then
                                cout_troncon_int = cout_generalise_troncon_uvp(row_link_i)
                                ' Transit sub-modes on links closed to VL/PL use the right-of-way
                                ' transit cost; all other cases, including transit on shared
                                ' roads, use the road cost.
                                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC And (link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = False) Then
                                    cout_troncon_int = cout_generalise_troncon_TC_site_propre(row_link_i)
                                End If
                                ' A strictly lower cost replaces the end node's potential, marks
                                ' that node reached and records that this sweep changed something,
                                ' which extends the loop.
                                If potentiel_debut_int + cout_troncon_int < potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) Then
                                    potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), type_sub_parent_i) = potentiel_debut_int + cout_troncon_int
                                    noeud_a_deja_ete_atteint(noeud_row_arrivee_du_row_link(row_link_i)) = True
                                    aucun_cout_acces_noeud_modifie = False
                                End If
                            End If
                        End If
                    End If
                Next
                ' longueur_max_chemin_atteinte and loop_max keep the largest sweep count seen
                ' across calls and are never reset here.
                If loop_i > longueur_max_chemin_atteinte Then longueur_max_chemin_atteinte = loop_i
                If aucun_cout_acces_noeud_modifie = False Then
                    derniere_loop_avec_modif = loop_i
                End If
            Loop Until loop_i > (derniere_loop_avec_modif + 3) Or loop_i > nb_max_loop
            If loop_max < loop_i Then
                loop_max = loop_i
            End If
        Next passe_du_sub_mode

    End Sub

End Class
