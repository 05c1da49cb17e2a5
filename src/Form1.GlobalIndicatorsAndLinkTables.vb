' Computes per-scenario network indicators from the trip matrices and the assigned link flows, and
' writes semicolon-separated CSV files that put each link's WKT geometry and id next to its flows,
' load, travel time, speed or count comparison. Flows are read from arrays indexed by scenario, by
' an arbo slot (0 for the whole-link results, 1 to nombre_d_arbo for the per-arbo results) and by
' link row. Every method except the multi-scenario CSV reads the shared scenario_i, so the caller
' must set it first. The multi-scenario CSV loops over scenario_i itself and leaves it changed.
' The shared scratch variables ligne_as_string, pipotage_double_4 and pipo_int_2 are overwritten
' by every writer.
Imports System.IO

Partial Public Class Form1
    Inherits Form



    ''' <summary>
    ''' Fills the trip, distance, time and network-length indicators of the current scenario_i; the
    ''' sums are only as current as the link flows and travel times already stored for that
    ''' scenario.
    ''' </summary>
    Public Sub Calcul_indicateurs_globaux_base_a_corriger()

        ' Clears the per-sub-parent trip counts so the matrix sums below start from zero for this
        ' scenario.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            nbre_trajets_de_la_matrice_pour_type_veh_output(type_sub_parent_i, scenario_i) = 0
        Next

        ' Sums every origin-destination cell of every input matrix that exists, so several input
        ' matrices can feed the same sub-parent mode row.
        For i = 1 To row_max_zone
            For j = 1 To row_max_zone
                For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                    If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True Then
                        ' Each matrix is credited to the sub-parent row given by its
                        ' id_row_sub_parent_1.
                        nbre_trajets_de_la_matrice_pour_type_veh_output(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1, scenario_i) += matrices_type_veh_input(num_matrice_trips_i, i, j)
                        ' The all-traffic total is added to, not reset here, and takes VL-only and
                        ' combined VL/TC matrices as well as the PL-only ones below.
                        If type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = True Or type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = True Then
                            nbre_trajets_de_la_matrice_tv(scenario_i) = nbre_trajets_de_la_matrice_tv(scenario_i) + matrices_type_veh_input(num_matrice_trips_i, i, j)
                        End If
                        If type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_PL = True Then
                            nbre_trajets_de_la_matrice_tv(scenario_i) = nbre_trajets_de_la_matrice_tv(scenario_i) + matrices_type_veh_input(num_matrice_trips_i, i, j)
                        End If
                    End If
                Next
            Next
        Next

        ' Resets the totals that the link loop accumulates; modes with no trips keep these zeros
        ' as their averages.
        longueur_voies_reseau_en_m(scenario_i) = 0
        longueur_bandes_reseau_en_m(scenario_i) = 0
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            metres_totaux_parcourus(type_sub_parent_i, scenario_i) = 0
            temps_total_trajets_en_h(type_sub_parent_i, scenario_i) = 0
            temps_total_trajets_en_s(type_sub_parent_i, scenario_i) = 0
            temps_moy_d_un_trajet_en_min(type_sub_parent_i, scenario_i) = 0
            longueur_moy_trajet_en_m(type_sub_parent_i, scenario_i) = 0
        Next
        dist_totale_parcourue_en_km_TV(scenario_i) = 0

        ' Only links open to VL/PL traffic that do not connect a zone contribute, so zone
        ' connectors add neither time, distance nor network length.
        For row_link_i = 1 To row_max_link
            If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                If link_1_fixe(row_link_i).connecte_une_zone = False Then
                    If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                            ' Vehicle-seconds: loaded travel time on the link times that mode's
                            ' flow in arbo slot 0; for example 30 s with 400 vehicles adds 12,000
                            ' s.
                            temps_total_trajets_en_s(type_sub_parent_i, scenario_i) = temps_total_trajets_en_s(type_sub_parent_i, scenario_i) + link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                            ' Vehicle-metres: real link length times the same flow, giving the
                            ' distance travelled by that mode on the link.
                            metres_totaux_parcourus(type_sub_parent_i, scenario_i) = metres_totaux_parcourus(type_sub_parent_i, scenario_i) + link_1_fixe(row_link_i).longueur_reelle_en_m * debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                        Next
                        ' Network length counts each qualifying link once, whatever the number of
                        ' modes.
                        longueur_voies_reseau_en_m(scenario_i) = longueur_voies_reseau_en_m(scenario_i) + link_1_fixe(row_link_i).longueur_reelle_en_m
                    End If
                End If
            End If
        Next

        ' Uses sub-parent mode 1 only; for example 1,234,567 m becomes 1235 km after Math.Round.
        dist_totale_parcourue_en_km_TV(scenario_i) = Math.Round(metres_totaux_parcourus(1, scenario_i) / 1000)

        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            ' CInt rounds half to even, so 5400 s (1.5 h) gives 2 h and 9000 s (2.5 h) also gives
            ' 2 h.
            temps_total_trajets_en_h(type_sub_parent_i, scenario_i) = CInt(temps_total_trajets_en_s(type_sub_parent_i, scenario_i) / 3600)
            ' Averages are only computed when the mode has trips; otherwise they stay at the zero
            ' set above, avoiding a division by zero.
            If nbre_trajets_de_la_matrice_pour_type_veh_output(type_sub_parent_i, scenario_i) > 0 Then
                ' Mean trip time in minutes: 36,000 vehicle-seconds over 100 trips gives 36,000 /
                ' 6,000 = 6 min.
                temps_moy_d_un_trajet_en_min(type_sub_parent_i, scenario_i) = (temps_total_trajets_en_s(type_sub_parent_i, scenario_i) / (nbre_trajets_de_la_matrice_pour_type_veh_output(type_sub_parent_i, scenario_i) * 60))
                longueur_moy_trajet_en_m(type_sub_parent_i, scenario_i) = metres_totaux_parcourus(type_sub_parent_i, scenario_i) / nbre_trajets_de_la_matrice_pour_type_veh_output(type_sub_parent_i, scenario_i)
            End If
        Next

        ' Vehicle-metres of mode 1 per metre of network: 5,000,000 over 10,000 m gives 500. When
        ' the length is zero the previous IK value is kept.
        If longueur_voies_reseau_en_m(scenario_i) > 0 Then IK_voie(scenario_i) = CInt(metres_totaux_parcourus(1, scenario_i) / longueur_voies_reseau_en_m(scenario_i))
        If longueur_bandes_reseau_en_m(scenario_i) > 0 Then IK_bande(scenario_i) = CInt(metres_totaux_parcourus(1, scenario_i) / longueur_bandes_reseau_en_m(scenario_i))

    End Sub
    ''' <summary>
    ''' Replaces the file with one that holds a single empty line, whatever the scenario state.
    ''' </summary>
    Public Sub Fichier_duree_1_scenario_ne_sert_pas(ByVal fichier As String)

        If IO.File.Exists(fichier) Then
            IO.File.Delete(fichier)
        End If
        Dim ecriture As New IO.StreamWriter(fichier)
        ecriture.WriteLine("")

        ecriture.Close()

    End Sub
    ''' <summary>
    ''' Writes one CSV covering every scenario side by side, four columns per scenario for each
    ''' link, using the arbo 0 results.
    ''' </summary>
    Public Sub Fichier_unique_csv_troncons_resultats_colonnes_debits_charge_tps_vitesses(ByVal fichier As String)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim ecriture As New StreamWriter(fichier)
        ' Header starts with geometry and link id; the values are separated by semicolons.
        ligne_as_string = "WKT;row"

        ' Loops over the shared scenario_i, so after the call it holds nbre_de_scenarios + 1 and
        ' any later per-scenario method needs it set again.
        For scenario_i = 1 To nbre_de_scenarios
            ' Column suffix is the scenario number, network name and horizon, for example
            ' Debit_2_<network>_<horizon>, so each scenario's columns get a distinct header.
            entete_de_colonne = "_" & scenario_i & "_" & reseau_nom(scenario_i) & "_" & nom_horizon_mat_as_string(scenario_i)

            ligne_as_string = ligne_as_string & ";Debit" & entete_de_colonne
            ligne_as_string = ligne_as_string & ";Ch" & entete_de_colonne
            ligne_as_string = ligne_as_string & ";Tps_s" & entete_de_colonne
            ligne_as_string = ligne_as_string & ";Vit_kmh" & entete_de_colonne
        Next scenario_i

        ecriture.WriteLine(ligne_as_string)

        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
            For scenario_i = 1 To nbre_de_scenarios
                ' Flow in uvp rounded with CInt; zero or negative flow gives an empty cell instead
                ' of 0.
                If debits_uvp_link(scenario_i, 0, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_uvp_link(scenario_i, 0, i)) Else ligne_as_string = ligne_as_string & ";" & ""

                ' Load in percent of capacity for non-connector links: 900 uvp on a 1200 capacity
                ' link gives 75. Connectors and links with no positive capacity get 0, written as
                ' 0 rather than left empty.
                If link_1_fixe(i).connecte_une_zone = False Then
                    pipotage_double_4 = debits_uvp_link(scenario_i, 0, i)
                    pipotage_double_4 = pipotage_double_4 * 100
                    If link_1_fixe(i).capacity > 0 Then
                        pipotage_double_4 = pipotage_double_4 / link_1_fixe(i).capacity
                    Else
                        pipotage_double_4 = 0
                    End If
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)
                ' Loaded travel time in seconds, 0 for zone connectors.
                If link_1_fixe(i).connecte_une_zone = False Then
                    pipotage_double_4 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)

                ' Loaded speed converted from m/s to km/h by the factor 3.6: 13.89 m/s gives 50.
                If link_1_fixe(i).connecte_une_zone = False Then
                    pipotage_double_4 = link_2_suite(scenario_i, i).vitesse_en_ms_en_charge
                    pipotage_double_4 = pipotage_double_4 * 3.6
                Else
                    pipotage_double_4 = 0
                End If
                ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4)

            Next scenario_i

            ecriture.WriteLine(ligne_as_string)
        Next i

        ecriture.Close()
    End Sub
    ''' <summary>
    ''' Writes, for the current scenario_i, each link's TV flow, its VL and PL flows and the gap
    ''' between the model and the traffic count.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_troncons_comptages(ByVal fichier As String)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim ecriture As New StreamWriter(fichier)
        ligne_as_string = "WKT;row"

        ligne_as_string = ligne_as_string & ";Debit_TV"
        ligne_as_string = ligne_as_string & ";Debit_VL"
        ligne_as_string = ligne_as_string & ";Debit_PL"
        ligne_as_string = ligne_as_string & ";comptages"
        ligne_as_string = ligne_as_string & ";comp_minus"
        ligne_as_string = ligne_as_string & ";comp_plus"

        ecriture.WriteLine(ligne_as_string)

        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
            If debits_tv_link(scenario_i, 0, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_tv_link(scenario_i, 0, i)) Else ligne_as_string = ligne_as_string & ";" & ""

            ' Adds one column for every sub-parent mode flagged parent_VL, then one for every mode
            ' flagged parent_PL, so the rows match the single Debit_VL and Debit_PL headers only
            ' when exactly one mode carries each flag.
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = True Then
                    If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i)) Else ligne_as_string = ligne_as_string & ";" & ""
                End If
            Next

            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL = True Then
                    If debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, i)) Else ligne_as_string = ligne_as_string & ";" & ""
                End If
            Next


            ' Whether a count exists, and the comptages value written, both come from scenario 1,
            ' while the differences below use the current scenario's counts.
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_a_utiliser Else ligne_as_string = ligne_as_string & ";" & ""

            ' comp_minus holds the amount by which the model exceeds the count: count 1000 with TV
            ' flow 1200 gives 200, while a model below the count leaves it empty. Without a count,
            ' neither gap column is appended and the row ends after the comptages field.
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                pipotage_double_4 = link_2_suite(scenario_i, i).comptages_a_utiliser
                pipotage_double_4 = pipotage_double_4 - debits_tv_link(scenario_i, 0, i)
                If pipotage_double_4 < 0 Then
                    pipotage_double_4 = pipotage_double_4 * -1
                    ligne_as_string = ligne_as_string & ";" & Math.Round(pipotage_double_4)
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
            End If

            ' comp_plus holds the amount by which the count exceeds the model: count 1000 with TV
            ' flow 800 gives 200, while a model at or above the count leaves it empty.
            If link_2_suite(1, i).comptages_a_utiliser > 0 Then
                pipotage_double_4 = link_2_suite(scenario_i, i).comptages_a_utiliser
                pipotage_double_4 = pipotage_double_4 - debits_tv_link(scenario_i, 0, i)
                If pipotage_double_4 > 0 Then
                    ligne_as_string = ligne_as_string & ";" & Math.Round(pipotage_double_4)
                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
            End If

            ecriture.WriteLine(ligne_as_string)
        Next i

        ecriture.Close()

    End Sub
    ''' <summary>
    ''' Writes, for the current scenario_i, the TV and uvp flows, the totals per vehicle class, each
    ''' sub-parent mode's flow, the load and the truck share.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(ByVal fichier As String)

        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim ecriture As New StreamWriter(fichier)
        ligne_as_string = "WKT;row"
        ligne_as_string = ligne_as_string & ";Flow_TV_all"
        ligne_as_string = ligne_as_string & ";Flow_uvp_pce"
        ligne_as_string = ligne_as_string & ";Class_car"
        ligne_as_string = ligne_as_string & ";Class_truck"
        ligne_as_string = ligne_as_string & ";Class_bus"
        ligne_as_string = ligne_as_string & ";Class_ped"

        ' One Mat_ column per sub-parent mode, named after it, in index order; the row loop at 283
        ' writes them in the same order.
        For submode_base_bis = 1 To nbr_of_sub_parent_modes
            ligne_as_string = ligne_as_string & ";Mat_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string
        Next

        ligne_as_string = ligne_as_string & ";Charge_uvp_pce"
        ligne_as_string = ligne_as_string & ";pc_truck"

        ecriture.WriteLine(ligne_as_string)

        For row_link_i = 1 To row_max_link
            ligne_as_string = link_1_fixe(row_link_i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(row_link_i).id_qgis_link

            If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_tv_link(scenario_i, 0, row_link_i)) Else ligne_as_string = ligne_as_string & ";" & ""

            If debits_uvp_link(scenario_i, 0, row_link_i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_uvp_link(scenario_i, 0, row_link_i)) Else ligne_as_string = ligne_as_string & ";" & ""


            ' Class totals add the CInt-rounded positive flow of each mode carrying the flag, so
            ' rounding happens per mode: two modes at 0.4 each give 0 and an empty cell.
            pipo_int_2 = 0
            For submode_base_bis = 1 To nbr_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(submode_base_bis).parent_VL = True Then
                    If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                        pipo_int_2 = pipo_int_2 + CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                    End If
                End If
            Next
            If pipo_int_2 > 0 Then ligne_as_string = ligne_as_string & ";" & pipo_int_2 Else ligne_as_string = ligne_as_string & ";" & ""


            pipo_int_2 = 0
            For submode_base_bis = 1 To nbr_of_sub_parent_modes
                If type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL = True Then
                    If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                        pipo_int_2 = pipo_int_2 + CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                    End If
                End If
            Next
            If pipo_int_2 > 0 Then ligne_as_string = ligne_as_string & ";" & pipo_int_2 Else ligne_as_string = ligne_as_string & ";" & ""



            pipo_int_2 = 0
            For submode_base_bis = 1 To nbr_of_sub_parent_modes
                ' Same class total for modes flagged parent_TC, written under Class_bus.
                If type_sub_parent_link_autorization_veh(submode_base_bis).parent_TC = True Then
                    If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                        pipo_int_2 = pipo_int_2 + CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                    End If
                End If
            Next
            If pipo_int_2 > 0 Then ligne_as_string = ligne_as_string & ";" & pipo_int_2 Else ligne_as_string = ligne_as_string & ";" & ""

            pipo_int_2 = 0
            For submode_base_bis = 1 To nbr_of_sub_parent_modes
                ' Same class total for modes flagged parent_MaP, written under Class_ped.
                If type_sub_parent_link_autorization_veh(submode_base_bis).parent_MaP = True Then
                    If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                        pipo_int_2 = pipo_int_2 + CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                    End If
                End If
            Next
            If pipo_int_2 > 0 Then ligne_as_string = ligne_as_string & ";" & pipo_int_2 Else ligne_as_string = ligne_as_string & ";" & ""


            For submode_base_bis = 1 To nbr_of_sub_parent_modes
                If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i)) Else ligne_as_string = ligne_as_string & ";" & ""
            Next


            ' Load is uvp flow times 100 over capacity; unlike the multi-scenario file, a load of
            ' 0 (connectors, no capacity, no flow) is left empty here.
            If Not link_1_fixe(row_link_i).connecte_une_zone Then
                'charge en uvp/pce
                pipotage_double_4 = debits_uvp_link(scenario_i, 0, row_link_i)
                pipotage_double_4 = pipotage_double_4 * 100
                If link_1_fixe(row_link_i).capacity > 0 Then
                    pipotage_double_4 = pipotage_double_4 / link_1_fixe(row_link_i).capacity
                Else
                    pipotage_double_4 = 0
                End If
            Else
                pipotage_double_4 = 0
            End If


            If pipotage_double_4 > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4) Else ligne_as_string = ligne_as_string & ";" & ""


            ' Truck share is the PL class total over TV flow in percent, with a " %" suffix so the
            ' column is text: 150 trucks in 1000 vehicles gives "15 %". A positive PL total with
            ' no positive TV flow is written as "100 %", and connectors stay empty.
            If Not link_1_fixe(row_link_i).connecte_une_zone Then
                'pc_truck
                pipo_int_2 = 0
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    If type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL = True Then
                        If debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i) > 0 Then
                            pipo_int_2 = pipo_int_2 + CInt(debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, row_link_i))
                        End If
                    End If
                Next

                If pipo_int_2 > 0 Then
                    pipotage_double_4 = pipo_int_2
                    pipotage_double_4 = pipotage_double_4 * 100
                    If debits_tv_link(scenario_i, 0, row_link_i) > 0 Then
                        pipotage_double_4 = pipotage_double_4 / debits_tv_link(scenario_i, 0, row_link_i)
                        ligne_as_string = ligne_as_string & ";" & CInt(pipotage_double_4) & " %"
                    Else
                        ligne_as_string = ligne_as_string & ";" & "100 %"
                    End If

                Else
                    ligne_as_string = ligne_as_string & ";" & ""
                End If
            Else
                ligne_as_string = ligne_as_string & ";" & ""
            End If


            ecriture.WriteLine(ligne_as_string)
        Next row_link_i

        ecriture.Close()
    End Sub
    ''' <summary>
    ''' Writes, for the current scenario_i, each link's loaded speed twice (as a number and as a
    ''' text label ending in km/h) followed by its TV and uvp flows.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_troncons_resultats_vitesses(ByVal fichier As String)
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim ecriture As New StreamWriter(fichier)
        ligne_as_string = "WKT;row"

        ligne_as_string = ligne_as_string & ";vitesse"

        ligne_as_string = ligne_as_string & ";v_km_h"

        ligne_as_string = ligne_as_string & ";Debit_TV"
        ligne_as_string = ligne_as_string & ";Debit_uvp"

        ecriture.WriteLine(ligne_as_string)

        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link

            ' Speed is only written for non-connector links open to VL/PL traffic; 25 m/s gives 90
            ' and "90km/h". Other links get two empty cells so the flow columns stay aligned.
            If Not link_1_fixe(i).connecte_une_zone And link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ligne_as_string = ligne_as_string & ";" & CInt(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6)
                ligne_as_string = ligne_as_string & ";" & CInt(link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6) & "km/h"

            Else
                ligne_as_string = ligne_as_string & ";" & ""
                ligne_as_string = ligne_as_string & ";" & ""
            End If


            If debits_tv_link(scenario_i, 0, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_tv_link(scenario_i, 0, i)) Else ligne_as_string = ligne_as_string & ";" & ""
            If debits_uvp_link(scenario_i, 0, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_uvp_link(scenario_i, 0, i)) Else ligne_as_string = ligne_as_string & ";" & ""

            ecriture.WriteLine(ligne_as_string)
        Next i


        ecriture.Close()

    End Sub
    ''' <summary>
    ''' Writes the flows of one vehicle type for one arbo slot, keeping only links that carry some
    ''' flow in that slot.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_troncons_arbo_TV_VL_PL_si_non_nul(ByVal fichier As String, arbo As Integer, mon_type_de_veh As Integer)

        If IO.File.Exists(fichier) Then
            IO.File.Delete(fichier)
        End If

        'ecriture
        If debits_tv_link(scenario_i, arbo, row_link_de_l_arbo(arbo)) > 0 Then
            Dim ecriture As New IO.StreamWriter(fichier)
            ligne_as_string = "WKT;row"
            ligne_as_string = ligne_as_string & ";Debit"
            ecriture.WriteLine(ligne_as_string)

            For i = 1 To row_max_link
                ' The filter looks at sub-parent modes 1 and 2, TV and uvp whatever
                ' mon_type_de_veh is, so a listed link can have an empty Debit when the requested
                ' mode carries no flow there; the first dimension must allow index 2.
                If debits_mode_veh_output_link(1, scenario_i, arbo, i) > 0 Or debits_mode_veh_output_link(2, scenario_i, arbo, i) > 0 Or debits_tv_link(scenario_i, arbo, i) > 0 Or debits_uvp_link(scenario_i, arbo, i) > 0 Then
                    ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
                    ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
                    If debits_mode_veh_output_link(mon_type_de_veh, scenario_i, arbo, i) > 0 Then ligne_as_string = ligne_as_string & ";" & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, arbo, i)) Else ligne_as_string = ligne_as_string & ";" & ""

                    ecriture.WriteLine(ligne_as_string)
                End If

            Next i


            ecriture.Close()
        End If
    End Sub
    ''' <summary>
    ''' Writes a square table of nombre_d_arbo rows and columns: the cell in row i, column j is the
    ''' requested mode's flow in arbo slot i on the link of arbo j.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_matrice_symetrique_arbo_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If IO.File.Exists(fichier) Then
            IO.File.Delete(fichier)
        End If

        'ecriture
        Dim ecriture As New IO.StreamWriter(fichier)
        ligne_as_string = "Link"

        For row_arbo_i = 1 To nombre_d_arbo
            ' Header and row labels use row_du_link of each arbo link, in arbo order, so the rows
            ' and columns refer to the same links.
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
        Next row_arbo_i

        ecriture.WriteLine(ligne_as_string)

        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string = link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
            For row_arbo_j = 1 To nombre_d_arbo
                ' Every cell is written with CInt, so zero flows appear as 0 rather than as empty
                ' cells.
                ligne_as_string = ligne_as_string & ";" & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))
            Next row_arbo_j

            ecriture.WriteLine(ligne_as_string)
        Next row_arbo_i


        ecriture.Close()

    End Sub
    ''' <summary>
    ''' Same arbo-by-arbo table as the square matrix, with WKT geometry first so it can be mapped,
    ''' arb_ prefixed column names and empty cells for zero flows.
    ''' </summary>
    Public Sub Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_TV_VL_PL(ByVal fichier As String, ByVal mon_type_de_veh As Integer)

        If IO.File.Exists(fichier) Then
            IO.File.Delete(fichier)
        End If

        'ecriture
        Dim ecriture As New IO.StreamWriter(fichier)
        ligne_as_string = "WKT;Link"

        For row_arbo_i = 1 To nombre_d_arbo
            ligne_as_string = ligne_as_string & ";arb_" & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
        Next row_arbo_i

        ecriture.WriteLine(ligne_as_string)

        For row_arbo_i = 1 To nombre_d_arbo
            ' The geometry is taken from the link whose index is the arbo link's row_du_link, so
            ' this relies on row_du_link being a valid index into link_1_fixe.
            ligne_as_string = link_1_fixe(link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).row_du_link
            For row_arbo_j = 1 To nombre_d_arbo
                ligne_as_string = ligne_as_string & ";"
                ' The rounded value is tested, so a flow of 0.4 leaves the cell empty while 0.6 is
                ' written as 1.
                If CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j))) > 0 Then ligne_as_string = ligne_as_string & CInt(debits_mode_veh_output_link(mon_type_de_veh, scenario_i, row_arbo_i, row_link_de_l_arbo(row_arbo_j)))
            Next row_arbo_j

            ecriture.WriteLine(ligne_as_string)
        Next row_arbo_i


        ecriture.Close()

    End Sub
End Class
