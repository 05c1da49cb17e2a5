' Runs a stepwise assignment that spreads each demand matrix's origin–destination trips over
' several passes, then post-processes the link flows for the current scenario_i.
' Calcul_affectation first zeroes the per-pair assigned amounts and totals each matrix. On each
' pass it refreshes loaded travel times, rebuilds costs for each matrix, picks a slice of every
' pair's remaining demand and sends it through the path and flow-update routines. Those routines
' take no arguments, so they work from shared form state. The other three routines round positive
' link flows, copy loaded travel times onto loaded links, and add link flows onto their arrival
' nodes.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Works in three stages: reset the per-pair assigned amounts, total the demand to assign, then
    ''' run passes until the pass cap or the 0.1-trip stop rule ends the loop. Results reach the
    ''' network only through the calls made for each origin–destination pair.
    ''' </summary>
    Public Sub Calcul_affectation()
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        ' Set back to 0 before any pass, so whatever raises this value during the passes starts
        ' from zero for this run.
        longueur_max_chemin_atteinte = 0

        ' TRAITEMENT INITIAL AVANT les iterations

        'Initialisation des flux déjà affectés à 0
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                    If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe Then
                        flux_deja_affecte_pour_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                    End If
                Next
            Next
        Next

        'Initialisation du flux total à affecter initial
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            ' The per-matrix totals must start at 0 because the sum below adds into them. They are
            ' then only decremented during the passes, so after each pass they hold what that
            ' matrix still has to assign.
            total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i) = 0
        Next
        ' Only zones flagged for the scenario are summed. Diagonal cells, where origin equals
        ' destination, are included, so intrazonal demand counts toward the total.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) Then
                        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                            If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe Then
                                total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i) = total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i) + matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                            End If
                        Next
                    End If
                Next
            End If
        Next

        flux_total_des_matrices_a_affecter_dble = 0
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe Then
                flux_total_des_matrices_a_affecter_dble += total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i)
            End If
        Next

        ' With no positive demand at all, no pass runs, iteration_i is not reset, and none of the
        ' termination messages are logged.
        If flux_total_des_matrices_a_affecter_dble > 0 Then
            iteration_i = 0
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Matrices n° : ")
            ' The condition sits at the bottom of the loop, so at least one pass always runs once
            ' the gate above is passed.
            Do
                flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations = 0
                iteration_i = iteration_i + 1

                ' Calcul des temps parcours en charge pour chacun des links
                Calcul_des_tps_parcours_trafic_en_charge_du_troncon_en_s()

                For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                    ' The file check applies here but not when flux_total_des_matrices_a_affecter_dble is summed. A matrix
                    ' flagged as existing but without its file can still start the passes, yet it
                    ' never adds to the stop total.
                    If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe AndAlso le_fichier_matrice_existe(num_matrice_trips_i) Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, CStr(type_input_trips_mode(num_matrice_trips_i).row))

                        ' Called once per matrix and before any origin is processed, so all
                        ' origins of this matrix are routed on the same cost values.
                        Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours()

                        For row_zone_depart = 1 To row_max_zone
                            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) Then
                                For row_zone_arrivee = 1 To row_max_zone
                                    If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) AndAlso matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                        ' Remaining demand is the full matrix value minus
                                        ' everything already assigned on earlier passes. For
                                        ' example, demand 100 with 75 already assigned leaves 25.
                                        flux_restant_a_affecter_pour_l_OD = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) - flux_deja_affecte_pour_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                                        ' Reset first so that a pair whose demand is already fully
                                        ' assigned adds nothing on this pass and is skipped by the
                                        ' path step.
                                        flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = 0
                                        If flux_restant_a_affecter_pour_l_OD > 0 Then
                                            ' Choice 1 sends the whole remaining demand at once,
                                            ' for example all 100 trips on pass 1. The cap of 2
                                            ' then normally ends the loop after pass 1 through the
                                            ' 0.1-trip rule.
                                            If choix_nombre_d_iterations = 1 Then
                                                Nbre_d_iterations_max = 2
                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                            End If
                                            ' Choice 2 takes fixed fractions of the full demand,
                                            ' not of what remains. Example with demand 100 and
                                            ' block minimum 10: pass 1 gives 50, pass 2 gives 25,
                                            ' pass 3 gives 20, and pass 4 sends the last 5 because
                                            ' 5 ≤ 10.
                                            If choix_nombre_d_iterations = 2 Then
                                                Nbre_d_iterations_max = 5
                                                ' Shared by choices 2 to 5: once the remainder is no
                                                ' larger than block_de_flux_OD_min_a_affecter, it is
                                                ' sent whole. This keeps small pairs from being
                                                ' split into tiny slices.
                                                If flux_restant_a_affecter_pour_l_OD <= block_de_flux_OD_min_a_affecter Then
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                Else
                                                    ' In each band, when the fraction of demand is not
                                                    ' above the block minimum, the whole remainder goes
                                                    ' at once. A pair with demand 15 and block 10
                                                    ' therefore finishes on pass 1 because 7.5 ≤ 10.
                                                    If iteration_i >= 1 And iteration_i < 2 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 2 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 2
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 2 And iteration_i < 3 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 4 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 4
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 3 And iteration_i < 4 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 5 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 5
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    ' From pass 4 on, slices are 1/20 of demand while
                                                    ' the remainder exceeds that; otherwise the
                                                    ' remainder is sent whole. For demand 100, a
                                                    ' remainder of 8 gets 5, then 3.
                                                    If iteration_i >= 4 Then
                                                        If flux_restant_a_affecter_pour_l_OD > matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20 Then
                                                            If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20 > block_de_flux_OD_min_a_affecter Then
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20
                                                            Else
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                            End If
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Choice 3 caps at 9 passes. Passes 1–3 send 1/4 each,
                                            ' 4–5 send 1/10, and 6–7 send 1/50, which is 99% of
                                            ' demand by pass 7 when no block rule applies.
                                            If choix_nombre_d_iterations = 3 Then
                                                Nbre_d_iterations_max = 9
                                                If flux_restant_a_affecter_pour_l_OD <= block_de_flux_OD_min_a_affecter Then
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                Else
                                                    If iteration_i >= 1 And iteration_i < 4 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 4 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 4
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 4 And iteration_i < 6 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 6 And iteration_i < 8 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    ' Tail rule for choice 3: slices of 1/100 of demand
                                                    ' while the remainder is larger than that, then the
                                                    ' remainder itself.
                                                    If iteration_i >= 8 Then
                                                        If flux_restant_a_affecter_pour_l_OD > matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 Then
                                                            If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 > block_de_flux_OD_min_a_affecter Then
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100
                                                            Else
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                            End If
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Choice 4 caps at 13 passes: 3×1/5, 2×1/10, 3×1/20,
                                            ' 2×1/50 and 1×1/100 add up to the full demand by pass
                                            ' 11, so passes 12 and 13 only handle what rounding or
                                            ' the block rule left.
                                            If choix_nombre_d_iterations = 4 Then
                                                Nbre_d_iterations_max = 13
                                                If flux_restant_a_affecter_pour_l_OD <= block_de_flux_OD_min_a_affecter Then
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                Else
                                                    If iteration_i >= 1 And iteration_i < 4 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 5 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 5
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 4 And iteration_i < 6 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 6 And iteration_i < 9 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 9 And iteration_i < 11 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 11 And iteration_i < 12 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    ' Same 1/100 tail rule as choice 3, applied from
                                                    ' pass 12.
                                                    If iteration_i >= 12 Then
                                                        If flux_restant_a_affecter_pour_l_OD > matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 Then
                                                            If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 > block_de_flux_OD_min_a_affecter Then
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100
                                                            Else
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                            End If
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Choice 5 caps at 20 passes: 7×1/10, 4×1/20, 3×1/50
                                            ' and 4×1/100 reach the full demand by pass 18. Demand
                                            ' 1000 with block 10 shows how the block rule ends
                                            ' earlier: from pass 15, 1000/100 = 10 is not above
                                            ' 10, so the remaining 40 goes on pass 15.
                                            If choix_nombre_d_iterations = 5 Then
                                                Nbre_d_iterations_max = 20
                                                If flux_restant_a_affecter_pour_l_OD <= block_de_flux_OD_min_a_affecter Then
                                                    flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                Else
                                                    If iteration_i >= 1 And iteration_i < 8 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 10
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 8 And iteration_i < 12 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 20
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 12 And iteration_i < 15 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 50
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    If iteration_i >= 15 And iteration_i < 19 Then
                                                        If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 > block_de_flux_OD_min_a_affecter Then
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                    ' Tail rule from pass 19, same as the other choices:
                                                    ' 1/100 slices while the remainder is larger,
                                                    ' otherwise the remainder.
                                                    If iteration_i >= 19 Then
                                                        If flux_restant_a_affecter_pour_l_OD > matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 Then
                                                            If matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100 > block_de_flux_OD_min_a_affecter Then
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) / 100
                                                            Else
                                                                flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                            End If
                                                        Else
                                                            flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) = flux_restant_a_affecter_pour_l_OD
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        flux_deja_affecte_pour_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) = flux_deja_affecte_pour_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    End If
                                Next

                                flux_de_la_zone_depart_a_affecter = 0
                                For row_zone_arrivee = 1 To row_max_zone
                                    If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) AndAlso matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 Then
                                        total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i) = total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i) - flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                        flux_de_la_zone_depart_a_affecter += flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    End If
                                Next

                                ' Skips the path work for an origin with nothing to send on this
                                ' pass, for example one whose pairs were all fully assigned on
                                ' earlier passes.
                                If flux_de_la_zone_depart_a_affecter > 0 Then
                                    ' Run once per origin, before the destination loop, so every
                                    ' destination of this origin is traced against the same node
                                    ' potentials built from this matrix's costs.
                                    Calcul_potentiel_noeuds_cout_atteinte_depuis_zone_Origine()
                                    For row_zone_arrivee = 1 To row_max_zone
                                        ' Excludes the diagonal, pairs without a slice on this
                                        ' pass, and destinations zone_dest_atteinte rejects. Their
                                        ' slices were already deducted above, so they leave the
                                        ' remaining totals without being loaded by this loop.
                                        If row_zone_arrivee <> row_zone_depart AndAlso zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) AndAlso matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) > 0 AndAlso flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) > 0 AndAlso zone_dest_atteinte() Then
                                            ' These three calls must run in this order for each
                                            ' destination: clear the link list, trace from
                                            ' destination back to origin, then apply this pair's
                                            ' slice using that list.
                                            Reinit_de_la_liste_des_links_du_plus_court_chemin()
                                            Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O()
                                            Mise_a_jour_debits_et_matrices_apres_iteration_en_cours_affectation()
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' Added only after all origins of this matrix are done. It therefore holds
                        ' the matrix's remaining total after this pass, not a partial sum.
                        flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations += total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(num_matrice_trips_i)
                        ' Whatever loop_max holds is written in brackets after the matrix number.
                        ' It is then set to 0 so the next matrix's value starts from zero.
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "(" & CStr(loop_max) & ")")
                        loop_max = 0
                    End If
                Next
                ' After this separator the loop repeats only while the pass count is below
                ' Nbre_d_iterations_max and more than 0.1 trips remain. The cap is written inside
                ' the per-pair code, so it comes from the choice only once some pair still had
                ' demand to assign.
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " ")
            Loop While iteration_i < Nbre_d_iterations_max And flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations > 0.1

            ' Reports how many passes ran and the remainder that the stop test last saw, which can
            ' be up to 0.1 even when reported as fully assigned.
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - " & CStr(iteration_i) & " iterations - ")
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Trips left to assign : " & CStr(flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations))
            ' When the cap and the 0.1 rule are both met on the same pass, the cap message is the
            ' one logged.
            If iteration_i = Nbre_d_iterations_max Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Termination condition : Number max of iterations reached")
            Else
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Termination condition : Trips totally assigned")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rounds the current scenario's link flows to whole numbers with Math.Round, which by default
    ''' rounds halves to the even neighbour: 2.5 gives 2, 3.5 gives 4 and 2.6 gives 3. Index 0 holds
    ''' the flows rounded first. Values already whole are unchanged, so a second call has no effect.
    ''' </summary>
    Public Sub Calcul_unique_arrondi_des_debits_affectes()
        For row_link_i = 1 To row_max_link
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                ' Only positive flows are rounded, so zero and negative entries are left exactly
                ' as stored.
                If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) > 0 Then
                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i))
                End If
            Next
            If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then
                debits_tv_link(scenario_i, 0, row_link_i) = Math.Round(debits_tv_link(scenario_i, 0, row_link_i))
            End If
            If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then
                debits_uvp_link(scenario_i, 0, row_link_i) = Math.Round(debits_uvp_link(scenario_i, 0, row_link_i))
            End If
        Next

        ' The further index range 1 to nombre_d_arbo is rounded the same way, but only when
        ' creer_les_fichiers_arbo_0_1_2 is above 0. Otherwise those entries keep their fractional
        ' values.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            For row_arbo_i = 1 To nombre_d_arbo
                If row_arbo_i > 0 Then
                    For row_link_i = 1 To row_max_link
                        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                            If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) > 0 Then
                                debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i))
                            End If
                        Next
                        If debits_tv_link(scenario_i, row_arbo_i, row_link_i) > 0 Then
                            debits_tv_link(scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_tv_link(scenario_i, row_arbo_i, row_link_i))
                        End If
                        If debits_uvp_link(scenario_i, row_arbo_i, row_link_i) > 0 Then
                            debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = Math.Round(debits_uvp_link(scenario_i, row_arbo_i, row_link_i))
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the loaded travel times from Tps_parcours_en_charge_des_troncons_en_s into the
    ''' scenario's link records. Links that fail the test keep whatever travel time they already
    ''' held.
    ''' </summary>
    Public Sub Enregistrement_des_tps_de_parcours_en_charge()
        For row_link_i = 1 To row_max_link
            ' All three must hold: the link is open to traffic, it has positive capacity, and its
            ' index-0 uvp flow for this scenario is above 0. Unused or closed links are not
            ' overwritten.
            If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso link_1_fixe(row_link_i).capacity > 0 AndAlso debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then
                link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = Tps_parcours_en_charge_des_troncons_en_s(row_link_i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds each open link's index-0 uvp flow onto the node it arrives at. Nothing here zeroes
    ''' charge_row_noeud first, so each call adds to the values already stored.
    ''' </summary>
    Public Sub Mise_a_jour_charge_des_noeuds()
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                For row_i_noeud = 1 To row_max_noeud
                    ' The whole node range is scanned for each link to find the one node whose row
                    ' equals the link's arrival node. A node not flagged as existing receives
                    ' nothing, even when it matches.
                    If noeud(row_i_noeud).noeud_existe AndAlso row_i_noeud = noeud_row_arrivee_du_row_link(i) Then
                        ' A node with several incoming open links sums their flows. For example,
                        ' inflows of 300 and 200 add 500 to its charge for this scenario.
                        charge_row_noeud(row_i_noeud, scenario_i) = charge_row_noeud(row_i_noeud, scenario_i) + debits_uvp_link(scenario_i, 0, i)
                    End If
                Next
            End If
        Next
    End Sub

End Class
