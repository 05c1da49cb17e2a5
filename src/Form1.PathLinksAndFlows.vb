' Marks the links of one origin–destination shortest path, then adds that pair's flow onto link
' loads, with optional loads per selected link and calibration counts. For each pair,
' Reinit_de_la_liste_des_links_du_plus_court_chemin clears the flag table
' est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O. The backward walk in
' Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O then fills it, and
' Mise_a_jour_debits_et_matrices_apres_iteration_en_cours_affectation reads it. All three take the
' current pair, matrix and scenario from shared fields (row_zone_depart, row_zone_arrivee,
' num_matrice_trips_i, scenario_i), not parameters. Redim_redressement_flux sizes the calibration
' arrays and Remise_a_zero_redressement_flux resets them, both only when avec_recalage is True.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears the flag of every link for every sub-parent mode, indices 1 upward; index 0 of either
    ''' dimension is left as it was.
    ''' </summary>
    Public Sub Reinit_de_la_liste_des_links_du_plus_court_chemin()
        For row_link_i = 1 To row_max_link
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = False
            Next type_sub_parent_i
        Next row_link_i
    End Sub


    'CCCCCCCC  AALLLL  CCCCCCCC  UUUU  UUUU  LLLL     DDDDD    UUUU  UUUU   SSSSSSS  PPPPPPP  
    'CCrrrrrr  AArrll  CCrrrrrr  UUUU  UUUU  LLLL     DDDDD    UUUU  UUUU  SSSSssSS  PPPPPPP  
    'CCCCCCCC  AAAAll  CCCCCCCC  UUUU  UUUU  LL       DDDDDD   UUUU  UUUU  SSSS      PP     PP
    ''' <summary>
    ''' Traces one origin–destination path backwards from the destination node. At each node it
    ''' takes the first incoming link whose start potential plus its cost equals the current
    ''' potential. It only ever sets flags to True, so
    ''' Reinit_de_la_liste_des_links_du_plus_court_chemin must run before each pair.
    ''' </summary>
    Public Sub Identification_des_links_du_plus_court_chemin_de_la_zone_D_a_la_zone_O()

        ' The target potential is the cheaper of two ways to end the trip. With several modes
        ' allowed, the destination node's potential under
        ' second_sub_mode_de_fin_de_trajet_possible wins only when strictly lower, which sets one
        ' transfer. A tie, or a matrix with a single mode, keeps sub_mode_de_debut_du_trajet and
        ' zero transfers.
        nombre_de_correspondance_pour_cet_O_D = 0
        If nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) > 1 Then
            'dans ce cas, il y a forcement un sub_mode_de_debut_du_trajet; via le test que j'ai fait, il y a aussi forcement un second_sub_mode_de_fin_de_trajet_possible (si on utilise la sortie sub_mode_de_debut_du_trajet
            'Dans ce cas, je fais le test en commencant par le second sub mode.
            If potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), second_sub_mode_de_fin_de_trajet_possible) < potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet) Then
                potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), second_sub_mode_de_fin_de_trajet_possible)
                nombre_de_correspondance_pour_cet_O_D = 1
            Else
                potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet)
                nombre_de_correspondance_pour_cet_O_D = 0
            End If
        Else
            potentiel_de_la_zone_de_destination = potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet)
            nombre_de_correspondance_pour_cet_O_D = 0
        End If

        loop_i = 0
        ' Pairs with zero or negative flow skip the walk and leave every flag False; loop_i then
        ' stays 0, so the length warning at the end cannot fire.
        If flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee) > 0 Then

            noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_de_la_zone_row_zone(row_zone_arrivee) 'on COMPTE que les flux considerees sont entrants cad qu'un arbo 0 partant des origines est lancé au debut du calcul
            potentiel_row_noeud_en_cours_int = potentiel_de_la_zone_de_destination

            origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False

            ' One pass per sub-mode used. With no transfer there is a single pass on the start
            ' sub-mode. With one transfer, the first pass walks back from the destination on the
            ' end sub-mode, and the second continues on the start sub-mode from wherever the first
            ' stopped, since the current node and potential carry over between passes.
            For passe_du_sub_mode = 1 To nombre_de_correspondance_pour_cet_O_D + 1
                If nombre_de_correspondance_pour_cet_O_D = 0 Then
                    If passe_du_sub_mode = 1 Then
                        type_sub_parent_i = sub_mode_de_debut_du_trajet
                    Else
                    End If
                Else
                    If passe_du_sub_mode = 1 Then
                        type_sub_parent_i = second_sub_mode_de_fin_de_trajet_possible
                    Else
                    End If
                    If passe_du_sub_mode = 2 Then
                        type_sub_parent_i = sub_mode_de_debut_du_trajet
                    Else
                    End If
                End If

                ' If the first pass already reached the origin, the second pass does nothing.
                If origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False Then
                    If passe_du_sub_mode = 2 Then
                        ' At a car–transit transfer node, when the current potential equals the
                        ' start sub-mode potential plus
                        ' cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie, the walk
                        ' drops to that lower potential so links of the start sub-mode can match.
                        ' Example: start potential 40, transfer cost 5, current 45 gives 40.
                        If type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC AndAlso noeud_est_correspondance_VP_TC_ou_TC_VP(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, scenario_i) Then
                            'Ici, le noeud etudie est une correspondance. DOnc on prend en compte le potentiel AVANT correspondance, soit VP ) - VPcorr 
                            potentiel_avant_correspondance_int = potentiel_du_row_noeud_depuis_O(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, sub_mode_de_debut_du_trajet)
                            If potentiel_row_noeud_en_cours_int = potentiel_avant_correspondance_int + cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie Then
                                potentiel_row_noeud_en_cours_int = potentiel_avant_correspondance_int
                            End If
                        End If
                    End If
                    loop_i = 0 'c'est un compteur de securite au cas où je ne trouve pas de noeud en provenance du debut. Normalement, on devrait compter au plus row_max_noeud sauts
                    ' Each outer step moves at most one node toward the origin. It stops when the
                    ' origin node is reached, when a node yields no matching link, or after
                    ' nb_max_loop steps.
                    Do
                        loop_i = loop_i + 1
                        aucun_link_ajoute_bool = True
                        If origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = False Then
                            loop_j = 0
                            link_arrivant_a_ce_noeud_ajoute_bool = False
                            ' Incoming links are scanned in stored order and the first match wins,
                            ' so when shortest paths tie only one of them is flagged.
                            Do
                                loop_j = loop_j + 1
                                nbre_de_troncons_arrivant_au_noeud_en_cours = nbre_de_troncons_arrivant_au_row_noeud(noeud_row_en_cours_du_chemin_en_partant_de_la_fin)
                                ' A node with no incoming link logs a warning; loop_j is then 1,
                                ' which already reaches the count 0, so the scan ends with nothing
                                ' added and the walk stops.
                                If nbre_de_troncons_arrivant_au_noeud_en_cours = 0 Then
                                    Proc_warning_non_critical_without_termination("jkhgdfjhgdqfjkgqsjkdfhg")
                                Else
                                    row_troncon_en_cours = row_troncons_arrivants_au_row_noeud(noeud_row_en_cours_du_chemin_en_partant_de_la_fin, loop_j)
                                    If link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) = True Then
                                        potentiel_debut_int = potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_troncon_en_cours), type_sub_parent_i)
                                        ' Only strictly cheaper start nodes qualify. This excludes
                                        ' zero-cost links, and because the potential strictly
                                        ' falls at each step, no node can be visited twice.
                                        If potentiel_debut_int < potentiel_row_noeud_en_cours_int Then
                                            cout_troncon_int = cout_generalise_troncon_uvp(row_troncon_en_cours)
                                            ' Transit sub-modes on links closed to cars and trucks
                                            ' use the dedicated-transit cost instead of the uvp
                                            ' cost. The equality test below only matches when this
                                            ' cost is the one that produced the potentials.
                                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = True And link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then
                                                cout_troncon_int = cout_generalise_troncon_TC_site_propre(row_troncon_en_cours)
                                            Else
                                            End If
                                            ' Exact equality identifies a tree link: start
                                            ' potential 30 plus cost 20 matches a node at 50, and
                                            ' the walk moves to the start node at 30.
                                            If potentiel_debut_int + cout_troncon_int = potentiel_row_noeud_en_cours_int Then
                                                noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_depart_du_row_link(row_troncon_en_cours)
                                                potentiel_row_noeud_en_cours_int = potentiel_debut_int
                                                ' Flags are only ever set to True here and are
                                                ' indexed by link and sub-mode, so one path can mark
                                                ' links under two different sub-modes.
                                                est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_troncon_en_cours, type_sub_parent_i) = True
                                                aucun_link_ajoute_bool = False
                                                link_arrivant_a_ce_noeud_ajoute_bool = True

                                                ' Arrival at the origin zone's node ends both loops
                                                ' and any remaining pass.
                                                If noeud_row_en_cours_du_chemin_en_partant_de_la_fin = noeud_row_de_la_zone_row_zone(row_zone_depart) Then
                                                    origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = True
                                                Else
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            Loop Until link_arrivant_a_ce_noeud_ajoute_bool = True Or loop_j >= nbre_de_troncons_arrivant_au_noeud_en_cours

                        End If

                    Loop Until origine_chemin_atteinte_en_remontant_de_la_zone_arrivee = True Or aucun_link_ajoute_bool = True Or loop_i > nb_max_loop
                End If
            Next passe_du_sub_mode
        Else
        End If

        ' loop_i holds the step count of the last pass only. It is compared with
        ' longueur_max_chemin_parametre, a separate limit from the nb_max_loop bound on the walk.
        If loop_i > longueur_max_chemin_parametre Then
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Length max of path (" & longueur_max_chemin_parametre & ") a ete atteinte beetwen the zones " & noeud_id_de_la_zone_row_zone(row_zone_depart) & " et " & noeud_id_de_la_zone_row_zone(row_zone_arrivee) & " (row " & row_zone_depart & " et " & row_zone_arrivee & ") pour type veh " & num_matrice_trips_i)
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")
        End If

    End Sub

    'RRRRRRRR   EEEEE   DDDD    IIIIIiii  MM      MM
    'RRrrrrrr   EEEEE   DDDDD    IIiiiiii  MMMM  MMMM
    'RRRRRRRR   EEE      DDDDD     IIIIIi    MMMMMMMM
    'RRrrrrrr   EEE      DDDDD          ii   MMMMMMMM
    'RR    RR   EEEEE    DDDDDD   iiiiiiii   MM MM MM
    'RR    RR   EEEEE    DDDDDD   IIIIIIII   MM MM MM


    Public Sub Redim_redressement_flux()
        If avec_recalage = True Then
            ' ReDim without Preserve discards old contents. Sizes follow row_max_zone,
            ' row_max_link and nombre_total_de_points_de_calage, so this has to run again after
            ' any of them changes and before Remise_a_zero_redressement_flux.
            ReDim link_de_calage_flux_od(row_max_zone, row_max_zone, nombre_total_de_points_de_calage)
            ReDim link_de_calage_flux_tot(nombre_total_de_points_de_calage)
            ReDim matrices_a_caler_input_total_Origine(row_max_zone)
            ReDim matrices_a_caler_input_total_Destination(row_max_zone)
            ReDim matrices_type_veh_input_calee(row_max_zone, row_max_zone)

            ReDim coeff_redressement_du_troncon(row_max_link)
        Else
        End If
    End Sub
    Public Sub Remise_a_zero_redressement_flux()

        ' Resets calibration accumulators to 0 and coefficients to 1, indices 1 upward; with
        ' avec_recalage False nothing is touched.
        If avec_recalage = True Then
            For row_i_zone = 1 To row_max_zone
                matrices_a_caler_input_total_Origine(row_i_zone) = 0
                matrices_a_caler_input_total_Destination(row_i_zone) = 0
            Next row_i_zone

            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    matrices_type_veh_input_calee(row_i_zone, row_j_zone) = 0
                Next row_j_zone
            Next row_i_zone

            ' This triple loop is the costly part: 100 zones and 10 calibration points give 100
            ' 000 cells to clear.
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                        link_de_calage_flux_od(row_i_zone, row_j_zone, row_link_de_calage) = 0
                    Next row_link_de_calage
                Next row_j_zone
            Next row_i_zone

            For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                link_de_calage_flux_tot(row_link_de_calage) = 0
            Next row_link_de_calage

            ' Coefficients restart at 1, not 0, so they begin as a neutral factor.
            For row_link_i = 1 To row_max_link
                coeff_redressement_du_troncon(row_link_i) = 1
            Next row_link_i

        Else
        End If


    End Sub

    'MMMM    MMMM   AAAA    JJJJ     DDDDD    UUUU  UUUU    TTTTTTTTTT  
    'mMMMm  mMMMm  AAAAA   jJJJJ     DDDDDD   UUUU  UUUU    TTTTTTTTTT  
    'MMmMMMMmMMMM  AAAAAA  jjJJJ     DDDDDD   UUUU  UUUU        TTT      
    'MMmMMMMmMMMM  AAAAAAA   jJJJ    DDDDDD   UUUU  UUUU        TTT      
    'MM  MMMM  MM  AA   AA   jJJJ    DDDDDD   UUUU  UUUU        TTT      
    'MM  MMMM  MM  AA   AA    jJJJJ   DDDDD    UUUUuuuu         TTT      
    'MM  MMMM  MM  AA   AA     JjJJ    DDDDDDDDDUUUUuuuu         TTT      

    Public Sub Mise_a_jour_debits_et_matrices_apres_iteration_en_cours_affectation()

        ' For each link flagged under an allowed sub-mode, slot 0 gets the pair's flow. The tv and
        ' uvp loads are scaled by that sub-mode's coeff_tv and coeff_uvp, and the per-mode load is
        ' unscaled; for example, flow 100 with coeff_uvp 2 adds 200 uvp. A link flagged under two
        ' sub-modes receives the flow once per sub-mode.
        For row_link_i = 1 To row_max_link
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes

                ' Flags of sub-modes not allowed in this matrix are ignored, even if set.
                If sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True Then
                    If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = True Then

                        debits_tv_link(scenario_i, 0, row_link_i) = debits_tv_link(scenario_i, 0, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                        debits_uvp_link(scenario_i, 0, row_link_i) = debits_uvp_link(scenario_i, 0, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)

                    Else
                    End If
                End If
            Next type_sub_parent_i

            ' Per-arbo slots: the pair's flow goes into slot row_arbo_i on this link only if that
            ' arbo's link row_link_de_l_arbo is also on this path under the same sub-mode. Each
            ' slot therefore collects the load of the paths that pass through its selected link.
            If creer_les_fichiers_arbo_0_1_2 > 0 Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes

                    If sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True Then
                        If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_i, type_sub_parent_i) = True Then

                            For row_arbo_i = 1 To nombre_d_arbo
                                If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_de_l_arbo(row_arbo_i), type_sub_parent_i) = True Then

                                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = debits_tv_link(scenario_i, row_arbo_i, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = debits_uvp_link(scenario_i, row_arbo_i, row_link_i) + type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp * flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                                    debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)

                                Else
                                End If
                            Next row_arbo_i
                        Else
                        End If
                    End If
                Next type_sub_parent_i
            End If
        Next row_link_i

        ' Calibration counts apply only to the matrix num_matrice_a_caler. Each calibration point
        ' whose link is on the path adds the pair's unscaled flow to link_de_calage_flux_od for
        ' this pair, once per allowed sub-mode under which that link is flagged.
        If avec_recalage = True Then
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes

                If sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True Then
                    If num_matrice_trips_i = num_matrice_a_caler Then
                        For row_link_de_calage = 1 To nombre_total_de_points_de_calage
                            If est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_link_du_point_de_calage(row_link_de_calage), type_sub_parent_i) Then
                                link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_link_de_calage) = link_de_calage_flux_od(row_zone_depart, row_zone_arrivee, row_link_de_calage) + flux_a_affecter_input_veh(row_zone_depart, row_zone_arrivee)
                            Else
                            End If
                        Next row_link_de_calage
                    Else
                    End If
                Else
                End If
            Next type_sub_parent_i
        Else
        End If

    End Sub

End Class
