' Calibrates one origin-destination trip matrix against traffic counts at calibration points, then
' writes the result as a semicolon-separated file. Proc_de_recalage rebuilds each point's modelled
' flow from the per-OD flows in link_de_calage_flux_od and copies the chosen input matrix into
' matrices_type_veh_input_calee. It then nudges cells in two greedy phases, keeping a change only
' if no counted point ends up further from its count. Each accepted change updates the cell, the
' per-OD point flows and the point totals together, so later trials see current totals.
' Creer_fichier_matrice_redresse writes matrices_type_veh_input_calee, so it must run after both
' phases; all state is shared through Form-level fields.
Imports System.IO
Imports System.Math

Partial Public Class Form1


    Inherits System.Windows.Forms.Form




    ''' <summary>
    ''' Does nothing unless avec_recalage is set, and acts only on the matrix whose index equals
    ''' num_matrice_a_caler and which exists. It rewrites link_de_calage_flux_od and
    ''' link_de_calage_flux_tot in place, so a second call starts from flows already adjusted by the
    ''' first.
    ''' </summary>
    Public Sub Proc_de_recalage()
        If avec_recalage = False Then
            Exit Sub
        End If
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True AndAlso num_matrice_trips_i = num_matrice_a_caler Then

                ' The point totals are rebuilt from scratch below, so values left from an earlier
                ' run are cleared first.
                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                    link_de_calage_flux_tot(row_link_de_calage) = 0.0#
                Next
                For row_i_zone = 1 To row_max_zone

                    For row_j_zone = 1 To row_max_zone

                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            ' Each OD adds its flow once for every calibration point it crosses,
                            ' so 10 trips crossing three points add 30. The totals are cleared
                            ' again before the cell sums below.
                            matrices_a_caler_input_total_Origine(row_i_zone) = matrices_a_caler_input_total_Origine(row_i_zone) + link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage)
                            matrices_a_caler_input_total_Destination(row_j_zone) = matrices_a_caler_input_total_Destination(row_j_zone) + link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage)
                        Next
                    Next
                Next

                ' Each point's total is the sum, over all OD pairs, of the flow they send through
                ' it. The phases below keep this sum current incrementally instead of recomputing
                ' it.
                For row_i_zone = 1 To row_max_zone

                    For row_j_zone = 1 To row_max_zone

                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage)
                        Next
                    Next
                Next


                ' Sanity check with a tolerance of 1.0 against the assigned flow for scenario_i at
                ' index 0. With an assigned 500, a total of 501.5 warns and 500.8 passes. The
                ' warning does not stop calibration.
                For row_link_de_calage = 1 To nombre_total_de_points_de_calage

                    If link_de_calage_flux_tot(row_link_de_calage) > debits_tv_link(scenario_i, 0, row_link_du_point_de_calage(row_link_de_calage)) + 1.0# Or link_de_calage_flux_tot(row_link_de_calage) < debits_tv_link(scenario_i, 0, row_link_du_point_de_calage(row_link_de_calage)) - 1.0# Then
                        Proc_warning_non_critical_without_termination("le flux total du link " + CStr(link_1_fixe(row_link_du_point_de_calage(row_link_de_calage)).id_qgis_link) + " est " + CStr(link_de_calage_flux_tot(row_link_de_calage)) + " alors que le flux affecte est " + CStr(debits_tv_link(scenario_i, 0, row_link_du_point_de_calage(row_link_de_calage))))
                    End If
                Next

                ' The calibrated matrix starts as an exact copy of input matrix
                ' num_matrice_trips_i; this method only reads the input matrix.
                For row_i_zone = 1 To row_max_zone

                    For row_j_zone = 1 To row_max_zone
                        matrices_type_veh_input_calee(row_i_zone, row_j_zone) = matrices_type_veh_input(num_matrice_trips_i, row_i_zone, row_j_zone)
                    Next
                Next

                ' Off-diagonal cells that are zero in the input receive this minimum, which is 0.0
                ' here, so they stay at 0 and both phases skip them.
                valeur_od_min_dans_matrice_calee = 0.0#

                For row_i_zone = 1 To row_max_zone

                    For row_j_zone = 1 To row_max_zone
                        If row_i_zone <> row_j_zone Then

                            If matrices_type_veh_input(num_matrice_trips_i, row_i_zone, row_j_zone) = 0.0# Then
                                matrices_type_veh_input_calee(row_i_zone, row_j_zone) = valeur_od_min_dans_matrice_calee
                            End If
                        End If

                    Next
                Next

                For row_i_zone = 1 To row_max_zone
                    matrices_a_caler_input_total_Origine(row_i_zone) = 0.0#
                    matrices_a_caler_input_total_Destination(row_i_zone) = 0.0#
                Next

                For row_i_zone = 1 To row_max_zone

                    For row_j_zone = 1 To row_max_zone
                        ' The origin and destination totals are the cell sums of the matrix.
                        matrices_a_caler_input_total_Origine(row_i_zone) = matrices_a_caler_input_total_Origine(row_i_zone) + matrices_type_veh_input_calee(row_i_zone, row_j_zone)
                        matrices_a_caler_input_total_Destination(row_j_zone) = matrices_a_caler_input_total_Destination(row_j_zone) + matrices_type_veh_input_calee(row_i_zone, row_j_zone)
                    Next

                Next

                ' Correction ratio per point is count divided by modelled flow, for points with a
                ' positive count and a positive flow. A count of 120 against a flow of 100 gives
                ' 1.2. Points failing the test keep whatever the array already held.
                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                    If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 AndAlso link_de_calage_flux_tot(row_link_de_calage) > 0.0# Then
                        coeff_redressement_du_troncon(row_link_de_calage) = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser / link_de_calage_flux_tot(row_link_de_calage)
                    End If

                Next

                ' Phase one runs five passes with the pass number going 5, 4, 3, 2, 1. A pass
                ' accepts an OD change only when exactly that many counted points improve, and the
                ' first pass also accepts more than five. ODs touching many points are therefore
                ' adjusted first.
                iteration_nbre_points_de_calage = 5
Boucle_recalage:
                ' Diagonal cells, and cells that are not positive when reached, are left unchanged
                ' by both phases.
                For i = 1 To row_max_zone

                    For j = 1 To row_max_zone
                        If i <> j Then
                            If matrices_type_veh_input_calee(i, j) > 0.0# Then

                                ' Each cell gets two trial moves. Config 1 lowers it by its square
                                ' root; config 2 raises it by the square root of its value at that
                                ' moment. For a cell of 100, config 1 uses coefficient -0.1 (100
                                ' to 90). If that is accepted, config 2 uses sqrt(90) ≈ 9.49,
                                ' coefficient ≈ +0.105, giving about 99.49.
                                config_de_retouche = 1

Deuxieme_config_de_calcul_de_retouche:

                                valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(i, j))
                                If config_de_retouche = 1 Then coeff_d_augmentation_de_l_OD_1 = -1.0# * valeur_a_troquer / matrices_type_veh_input_calee(i, j)

                                If config_de_retouche = 2 Then coeff_d_augmentation_de_l_OD_1 = valeur_a_troquer / matrices_type_veh_input_calee(i, j)

                                nbre_pts_de_calage_concernes_par_l_OD_1 = 0
                                somme_des_ecarts_au_carre_avant = 0.0#
                                somme_des_ecarts_au_carre_apres = 0.0#

                                tous_pts_de_calage_ameliore = True

                                nbre_pts_de_calage_ameliores = 0

                                ' Only points with a positive count and a positive modelled flow
                                ' that this OD crosses are judged. A trial shifts a point's total
                                ' by coefficient × the OD's flow there and compares squared gaps
                                ' to the count. A tie counts as improved, since only a strictly
                                ' larger gap fails.
                                For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                    If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 AndAlso link_de_calage_flux_tot(row_link_de_calage) > 0.0# Then
                                        If link_de_calage_flux_od(i, j, row_link_de_calage) > 0 Then
                                            nbre_pts_de_calage_concernes_par_l_OD_1 = nbre_pts_de_calage_concernes_par_l_OD_1 + 1
                                            ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                            somme_des_ecarts_au_carre_avant = somme_des_ecarts_au_carre_avant + ecart_avant * ecart_avant
                                            pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                            ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2
                                            somme_des_ecarts_au_carre_apres = somme_des_ecarts_au_carre_apres + ecart_apres * ecart_apres
                                            If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                tous_pts_de_calage_ameliore = False
                                            Else
                                                nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                            End If
                                        End If
                                    End If
                                Next

                                ' If the OD crosses no judged point, both divisions are 0/0 on
                                ' Doubles and give NaN rather than raising an exception.
                                somme_des_ecarts_au_carre_avant = somme_des_ecarts_au_carre_avant / nbre_pts_de_calage_concernes_par_l_OD_1
                                somme_des_ecarts_au_carre_apres = somme_des_ecarts_au_carre_apres / nbre_pts_de_calage_concernes_par_l_OD_1


                                ' And binds tighter than Or, so the test reads: no point worse,
                                ' and either the improved count equals the pass number or it is
                                ' pass 5 with more than five improved. An OD whose three counted
                                ' points all improve is accepted only in pass 3. An OD crossing no
                                ' judged point is not accepted in any pass.
                                If tous_pts_de_calage_ameliore = True AndAlso (nbre_pts_de_calage_ameliores = iteration_nbre_points_de_calage Or iteration_nbre_points_de_calage = 5 And nbre_pts_de_calage_ameliores > 5) Then
                                    ' Applying the move scales the cell by (1 + coefficient). For
                                    ' each judged point the OD crosses, it adds coefficient × OD
                                    ' flow to the point total and scales that OD flow by the same
                                    ' factor, so the total stays equal to the sum of the OD flows.
                                    matrices_type_veh_input_calee(i, j) = matrices_type_veh_input_calee(i, j) * (1.0# + coeff_d_augmentation_de_l_OD_1)

                                    For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                        If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 AndAlso link_de_calage_flux_tot(row_link_de_calage) > 0.0# Then
                                            If link_de_calage_flux_od(i, j, row_link_de_calage) > 0 Then
                                                link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                link_de_calage_flux_od(i, j, row_link_de_calage) = link_de_calage_flux_od(i, j, row_link_de_calage) * (1.0# + coeff_d_augmentation_de_l_OD_1)
                                            End If
                                        End If
                                    Next
                                End If

                                config_de_retouche = config_de_retouche + 1

                                ' Jumps back to run the trial body once more with config 2 for the
                                ' same cell; a cell changed by config 1 is retested from its new
                                ' value.
                                If config_de_retouche <= 2 Then
                                    GoTo Deuxieme_config_de_calcul_de_retouche
                                End If

                            End If

                        End If

                    Next

                Next


                ' After each full sweep the required number of improved points drops by one.
                ' Sweeps repeat until pass 1 is done.
                iteration_nbre_points_de_calage = iteration_nbre_points_de_calage - 1


                If iteration_nbre_points_de_calage >= 1 Then

                    GoTo Boucle_recalage

                End If

' Phase two tests transfers between pairs of positive off-diagonal cells (i,j) and (k,l) that
' share neither origin nor destination. (i,j) gains and (k,l) loses the same amount, the smaller
' of their square roots, so the matrix total is unchanged. For cells 100 and 25 the amount is 5:
' coefficients 0.05 and 0.2, test values 105 and 20.
Deuxieme_phase_de_recalage:
                For i = 1 To row_max_zone

                    For j = 1 To row_max_zone
                        If i <> j Then
                            If matrices_type_veh_input_calee(i, j) > 0.0# Then

                                For k = 1 To row_max_zone

                                    For l = 1 To row_max_zone

                                        If k <> l Then
                                            If matrices_type_veh_input_calee(k, l) > 0.0# Then

                                                If i <> k Then

                                                    If j <> l Then

                                                        valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(i, j))

                                                        If Math.Sqrt(matrices_type_veh_input_calee(k, l)) < valeur_a_troquer Then
                                                            valeur_a_troquer = Math.Sqrt(matrices_type_veh_input_calee(k, l))
                                                        End If


                                                        coeff_d_augmentation_de_l_OD_1 = valeur_a_troquer / matrices_type_veh_input_calee(i, j)
                                                        coeff_d_augmentation_de_l_OD_2 = valeur_a_troquer / matrices_type_veh_input_calee(k, l)


                                                        nbre_pts_de_calage_concernes_par_l_OD_1 = 0
                                                        nbre_pts_de_calage_concernes_par_l_OD_2 = 0
                                                        tous_pts_de_calage_ameliore = True
                                                        nbre_pts_de_calage_ameliores = 0

                                                        ' These equal cell + amount and cell − amount; they
                                                        ' are stored only if the transfer passes the test
                                                        ' below.
                                                        matrices_type_veh_input_calee_de_test_OD_1 = matrices_type_veh_input_calee(i, j) * (1.0# + valeur_a_troquer / matrices_type_veh_input_calee(i, j))
                                                        matrices_type_veh_input_calee_de_test_OD_2 = matrices_type_veh_input_calee(k, l) * (1.0# - valeur_a_troquer / matrices_type_veh_input_calee(k, l))



                                                        ' Each judged point falls into one of three cases:
                                                        ' crossed only by (i,j), only by (k,l), or by both.
                                                        ' Points crossed by neither are ignored because
                                                        ' their totals would not move.
                                                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                                            If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 AndAlso link_de_calage_flux_tot(row_link_de_calage) > 0.0# Then



                                                                If link_de_calage_flux_od(i, j, row_link_de_calage) > 0.0# And link_de_calage_flux_od(k, l, row_link_de_calage) = 0.0# Then

                                                                    nbre_pts_de_calage_concernes_par_l_OD_1 = nbre_pts_de_calage_concernes_par_l_OD_1 + 1

                                                                    ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                                    pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)

                                                                    ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2

                                                                    If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                                        tous_pts_de_calage_ameliore = False
                                                                    Else
                                                                        nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                                    End If

                                                                End If

                                                                If link_de_calage_flux_od(i, j, row_link_de_calage) = 0.0# And link_de_calage_flux_od(k, l, row_link_de_calage) > 0.0# Then


                                                                    nbre_pts_de_calage_concernes_par_l_OD_2 = nbre_pts_de_calage_concernes_par_l_OD_2 + 1


                                                                    ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                                    pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)

                                                                    ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2

                                                                    If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                                        tous_pts_de_calage_ameliore = False

                                                                    Else

                                                                        nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                                    End If


                                                                End If

                                                                If link_de_calage_flux_od(i, j, row_link_de_calage) > 0.0# And link_de_calage_flux_od(k, l, row_link_de_calage) > 0.0# Then

                                                                    nbre_pts_de_calage_concernes_par_l_OD_1 = nbre_pts_de_calage_concernes_par_l_OD_1 + 1

                                                                    ecart_avant = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - link_de_calage_flux_tot(row_link_de_calage)
                                                                    pipotage_double_2 = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)

                                                                    pipotage_double_2 = pipotage_double_2 - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)

                                                                    ecart_apres = link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser - pipotage_double_2

                                                                    If ecart_apres * ecart_apres > ecart_avant * ecart_avant Then
                                                                        tous_pts_de_calage_ameliore = False
                                                                    Else
                                                                        nbre_pts_de_calage_ameliores = nbre_pts_de_calage_ameliores + 1
                                                                    End If

                                                                End If

                                                            End If
                                                        Next


                                                        ' The transfer is kept only if no judged point gets
                                                        ' worse and at least three improve.
                                                        If tous_pts_de_calage_ameliore = True And nbre_pts_de_calage_ameliores > 2 Then
                                                            matrices_type_veh_input_calee(i, j) = matrices_type_veh_input_calee_de_test_OD_1
                                                            matrices_type_veh_input_calee(k, l) = matrices_type_veh_input_calee_de_test_OD_2

                                                            ' The updates repeat the three cases in the same
                                                            ' order. This is consistent for each point. After
                                                            ' case one, the (i,j) flow stays positive and the
                                                            ' (k,l) flow stays zero, so neither later case
                                                            ' fires. After case two, the (i,j) flow is still
                                                            ' zero, so case three cannot fire.
                                                            For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                                                                If link_2_suite(1, row_link_du_point_de_calage(row_link_de_calage)).comptages_a_utiliser > 0 AndAlso link_de_calage_flux_tot(row_link_de_calage) > 0.0# Then

                                                                    If link_de_calage_flux_od(i, j, row_link_de_calage) > 0.0# And link_de_calage_flux_od(k, l, row_link_de_calage) = 0.0# Then
                                                                        link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                                        link_de_calage_flux_od(i, j, row_link_de_calage) = link_de_calage_flux_od(i, j, row_link_de_calage) * (1.0# + coeff_d_augmentation_de_l_OD_1)
                                                                    End If

                                                                    If link_de_calage_flux_od(i, j, row_link_de_calage) = 0.0# And link_de_calage_flux_od(k, l, row_link_de_calage) > 0.0# Then
                                                                        link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)
                                                                        link_de_calage_flux_od(k, l, row_link_de_calage) = link_de_calage_flux_od(k, l, row_link_de_calage) * (1.0# - coeff_d_augmentation_de_l_OD_2)
                                                                    End If

                                                                    If link_de_calage_flux_od(i, j, row_link_de_calage) > 0.0# And link_de_calage_flux_od(k, l, row_link_de_calage) > 0.0# Then
                                                                        link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) + coeff_d_augmentation_de_l_OD_1 * link_de_calage_flux_od(i, j, row_link_de_calage)
                                                                        link_de_calage_flux_tot(row_link_de_calage) = link_de_calage_flux_tot(row_link_de_calage) - coeff_d_augmentation_de_l_OD_2 * link_de_calage_flux_od(k, l, row_link_de_calage)

                                                                        link_de_calage_flux_od(i, j, row_link_de_calage) = link_de_calage_flux_od(i, j, row_link_de_calage) * (1.0# + coeff_d_augmentation_de_l_OD_1)
                                                                        link_de_calage_flux_od(k, l, row_link_de_calage) = link_de_calage_flux_od(k, l, row_link_de_calage) * (1.0# - coeff_d_augmentation_de_l_OD_2)
                                                                    End If

                                                                End If

                                                            Next
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If

                                    Next

                                Next

                            End If

                        End If

                    Next

                Next

                ' Builds the output name from the root folder, prefix, scenario horizon name, mode
                ' name, period and csv extension. It runs once per calibrated matrix, after both
                ' phases.
                Creer_fichier_matrice_redresse(dossier_racine_output_matrices_calees + "\" + prefixe_nom_fichier_matrice + nom_horizon_mat_as_string(scenario_i) + "_" + type_input_trips_mode(num_matrice_trips_i).name_as_string + "_" + periode_hpm_hps_jo_as_string + extension_csv)


            End If

        Next

    End Sub


    ''' <summary>
    ''' Writes matrices_type_veh_input_calee as a semicolon-separated table limited to zones flagged
    ''' in zone_existe_row_ne_sert_a_rien_faire_par_scenario. Any existing file with that name is
    ''' deleted first.
    ''' </summary>
    Public Sub Creer_fichier_matrice_redresse(ByVal fichier As String)
        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If

        Dim writer As New System.IO.StreamWriter(fichier)

        ' The first line is the literal 0.
        ligne_as_string = "0"

        writer.WriteLine(ligne_as_string)

        ' The header starts with two semicolons, and each kept zone appends a semicolon and its
        ' node id. With zone ids 7 and 9 it reads ";;;7;9", so ids begin in the fourth field.
        ligne_as_string = ";;"


        For i = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(i) = True Then
                ligne_as_string = ligne_as_string + ";" + CStr(noeud_id_de_la_zone_row_zone(i))
            End If
        Next

        writer.WriteLine(ligne_as_string)

        ligne_as_string = ""

        writer.WriteLine(ligne_as_string)

        For row_zone_depart = 1 To row_max_zone

            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                ' Each row starts with a semicolon, the origin id and a semicolon, and each kept
                ' destination appends a semicolon and its value. Origin 7 with values 0 and 12
                ' gives ";7;;0;12", so values also begin in the fourth field, under the header
                ' ids.
                ligne_as_string = ";" + CStr(noeud_id_de_la_zone_row_zone(row_zone_depart)) + ";"


                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True Then
                        ' CInt rounds halves to even (2.5 becomes 2, 3.5 becomes 4), so fractional
                        ' calibrated values are written as whole numbers. Values outside the Int32
                        ' range raise OverflowException.
                        ligne_as_string = ligne_as_string + ";" + CStr(CInt(matrices_type_veh_input_calee(row_zone_depart, row_zone_arrivee)))
                    End If
                Next

                writer.WriteLine(ligne_as_string)

            End If

        Next

        ' Close flushes the buffered lines and releases the file.
        writer.Close()
    End Sub


End Class
