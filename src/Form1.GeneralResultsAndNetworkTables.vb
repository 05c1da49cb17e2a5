' Writes the semicolon-separated result files for QGIS and for a per-scenario summary. These are a
' point layer of zone flows, a table of general indicators, a line layer of network links and a
' dump of the log text. Each writer deletes any existing file, opens a StreamWriter, builds each
' row in the shared string ligne_as_string, writes it and then closes the writer. The zone writer
' reads the current scenario from the shared scenario_i, while the summary and link writers set
' scenario_i in their own loops. Somme_des_sub_modes and Moyenne_par_trajet_des_sub_modes also
' read scenario_i, so the summary rows rely on that loop setting it before each call.
Imports System.IO

Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Writes a WKT point and flow figures for each zone, using the flows on the zone's outgoing
    ''' link (row_troncon_partant) and incoming link (row_troncon_arrivant). It reads the scenario
    ''' already held in scenario_i and never sets it, so the caller must set it first. Columns come
    ''' in triples: emission, attraction, then total.
    ''' </summary>
    Sub Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(fichier As String)

        ' Any earlier file is removed, so the output holds only this run.
        If (File.Exists(fichier)) Then
            File.Delete(fichier)
        End If
        Dim sw As New StreamWriter(fichier)

        ' The header has 17 fixed columns (WKT, Id and five triples) plus one triple per sub-mode.
        ' Each data row must therefore append exactly 15 values after Id and 3 per sub-mode to
        ' stay under its headings.
        ligne_as_string = "WKT;Id"
        ligne_as_string = ligne_as_string + ";Emis_TV" + ";Attir_TV" + ";Tot_TV"
        ligne_as_string = ligne_as_string + ";Emis_uvp" + ";Attir_uvp" + ";Tot_uvp"
        ligne_as_string = ligne_as_string + ";Emis_VL" + ";Attir_VL" + ";Tot_VL"
        ligne_as_string = ligne_as_string + ";Emis_PL" + ";Attir_PL" + ";Tot_PL"
        ligne_as_string = ligne_as_string + ";Emis_TC" + ";Attir_TC" + ";Tot_TC"

        ' Sub-mode headings take their names from type_sub_parent_link_autorization_veh, indexed 1
        ' to nbr_of_sub_parent_modes, in the same order as the data loop below. Attraction is
        ' labelled "Atti_" here, unlike the fixed "Attir_" columns.
        For submode_base_bis = 1 To nbr_of_sub_parent_modes: ligne_as_string = ligne_as_string & ";Emis_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string : ligne_as_string = ligne_as_string & ";Atti_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string : ligne_as_string = ligne_as_string & ";Tot_" & type_sub_parent_link_autorization_veh(submode_base_bis).name_as_string : Next

        sw.WriteLine(ligne_as_string)

        ' Zones whose flag in zone_existe_row_ne_sert_a_rien_faire_par_scenario is not True get no
        ' row at all.
        For row_i_zone = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_i_zone) = True Then
                ' The coordinates go through CStr, so their decimal separator follows the current
                ' culture.
                ligne_as_string = "POINT (" & CStr(zone(row_i_zone).x_qgis) & " " & CStr(zone(row_i_zone).y_qgis) & ")"

                ligne_as_string = ligne_as_string + ";" & CStr(noeud_id_de_la_zone_row_zone(row_i_zone))

                ' Flow arrays are indexed as (scenario, 0, link row), and every flow read in this
                ' method uses 0 for the middle index.
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                ' CInt rounds to the nearest integer, with halves going to even. A result at or
                ' below zero leaves the cell empty instead of writing 0: 0.4 gives an empty cell,
                ' 2.5 gives 2 and 3.5 gives 4.
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                Else : ligne_as_string = ligne_as_string + ";" & ""
                End If
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                Else : ligne_as_string = ligne_as_string + ";" & ""
                End If
                ' The total is rounded after the two doubles are added, so it can differ from the
                ' two rounded cells before it. For example, 0.4 outgoing and 0.4 incoming give two
                ' empty cells but a total of 1.
                piko_double = debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_tv_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                Else : ligne_as_string = ligne_as_string + ";" & ""
                End If
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                Else : ligne_as_string = ligne_as_string + ";" & ""
                End If
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                Else : ligne_as_string = ligne_as_string + ";" & ""
                End If
                piko_double = debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_uvp_link(scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                If CInt(piko_double) > 0 Then
                    ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                Else : ligne_as_string = ligne_as_string + ";" & ""
                End If
                ' Nine empty cells fill the VL, PL and TC triples of the header, which this writer
                ' does not compute. They keep the sub-mode triples aligned with their headings.
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""
                ligne_as_string = ligne_as_string + ";" & ""

                ' Per sub-mode flows come from debits_mode_veh_output_link(sub-mode, scenario, 0,
                ' link), with the same rounding and blanking as the TV and uvp triples.
                For submode_base_bis = 1 To nbr_of_sub_parent_modes
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                    Else : ligne_as_string = ligne_as_string + ";" & ""
                    End If
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                    Else : ligne_as_string = ligne_as_string + ";" & ""
                    End If
                    piko_double = debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_partant) + debits_mode_veh_output_link(submode_base_bis, scenario_i, 0, zone(row_i_zone).row_troncon_arrivant)
                    If CInt(piko_double) > 0 Then
                        ligne_as_string = ligne_as_string + ";" & CStr(CInt(piko_double))
                    Else : ligne_as_string = ligne_as_string + ";" & ""
                    End If
                Next

                sw.WriteLine(ligne_as_string)

            End If
        Next
        sw.Close()

    End Sub

    ''' <summary>
    ''' Writes a table whose first column holds indicator labels, followed by one column per
    ''' scenario from 1 to nbre_de_scenarios, with blank lines between groups of rows. Every figure
    ''' goes through Math.Round, which rounds halves to even.
    ''' </summary>
    Sub Fichier_txt_csv_resultats_generaux(fichier As String)

        If (File.Exists(fichier)) Then
            File.Delete(fichier)
        End If
        Dim sw As New StreamWriter(fichier)
        ' The header starts with an empty label cell, so each scenario heading sits above its
        ' column of values.
        ligne_as_string = ""
        For scenario_i = 1 To nbre_de_scenarios
            ' Each heading joins the scenario number, network name and matrix horizon name. For
            ' example, scenario 2 with network "A" and horizon "B" gives "_sce_2_res_A_mat_B".
            entete_de_colonne = "_sce_" + CStr(scenario_i) + "_res_" + reseau_nom(scenario_i) + "_mat_" + nom_horizon_mat_as_string(scenario_i)
            ligne_as_string = ligne_as_string & ";" & entete_de_colonne
        Next
        sw.WriteLine(ligne_as_string)

        ligne_as_string = "Nombre de trajets TV"
        ' Only the TV trip row reads a per-scenario array directly; the uvp, VL and PL rows are
        ' weighted sums over sub-modes.
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(nbre_trajets_de_la_matrice_tv(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "Nombre de trajets uvp"
        For scenario_i = 1 To nbre_de_scenarios
            ' Somme_des_sub_modes takes no scenario argument and reads scenario_i instead. This
            ' loop's variable is that same shared scenario_i, which is what gives each column its
            ' own scenario's value.
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(nbre_trajets_de_la_matrice_pour_type_veh_output, "UVP")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "Nombre de trajets VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(nbre_trajets_de_la_matrice_pour_type_veh_output, "VL")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "Nombre de trajets PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(nbre_trajets_de_la_matrice_pour_type_veh_output, "PL")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ligne_as_string = "Nombre total de km parcourus TV"
        For scenario_i = 1 To nbre_de_scenarios
            ' Metre totals are divided by 1000 before rounding. So 12 345 m is written as 12, and
            ' 12 500 m is also written as 12 because halves go to even.
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(metres_totaux_parcourus, "TV") / 1000))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "Nombre total de km parcourus UVP"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(metres_totaux_parcourus, "UVP") / 1000))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "Nombre total de km parcourus VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(metres_totaux_parcourus, "VL") / 1000))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "Nombre total de km parcourus PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(metres_totaux_parcourus, "PL") / 1000))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ' Network lengths are held per scenario and written as they are, only rounded; the same
        ' two rows appear again further down.
        ligne_as_string = "longueur_voies_reseau_en_m"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(longueur_voies_reseau_en_m(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "longueur de bande du reseau (en m)"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(longueur_bandes_reseau_en_m(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)

        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ligne_as_string = "temps total de déplacement (en heure) TV"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_h, "TV")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps total de déplacement (en heure) UVP"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_h, "UVP")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps total de déplacement (en heure) VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_h, "VL")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps total de déplacement (en heure) PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_h, "PL")))
        Next
        sw.WriteLine(ligne_as_string)

        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)


        ' These are the same weighted sums as the hour rows, but taken from
        ' temps_total_trajets_en_s, the array in seconds.
        ligne_as_string = "temps total de déplacement (en seconde) TV"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_s, "TV")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps total de déplacement (en seconde) UVP"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_s, "UVP")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps total de déplacement (en seconde) VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_s, "VL")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps total de déplacement (en seconde) PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Somme_des_sub_modes(temps_total_trajets_en_s, "PL")))
        Next
        sw.WriteLine(ligne_as_string)

        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)
        ' This row reads a per-scenario array directly instead of summing over sub-modes, unlike
        ' the km rows above.
        ligne_as_string = "Distance totale parcourue (en km)"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(dist_totale_parcourue_en_km_TV(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)


        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ' The per-trip average comes out in seconds and is divided by 60. For example, a weighted
        ' TV time of 3000 s over 10 weighted trips gives 300 s, written as 5. A scenario with no
        ' trips of the type gives 0.
        ligne_as_string = "temps moy d un trajet sur le réseau (en min) TV"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "TV") / 60))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en min) UVP"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "UVP") / 60))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en min) VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "VL") / 60))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en min) PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "PL") / 60))
        Next
        sw.WriteLine(ligne_as_string)

        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ' These are the same averages as the minute rows above, without the division by 60.
        ligne_as_string = "temps moy d un trajet sur le réseau (en sec) TV"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "TV")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en sec) UVP"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "UVP")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en sec) VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "VL")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "temps moy d un trajet sur le réseau (en sec) PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(temps_total_trajets_en_s, "PL")))
        Next
        sw.WriteLine(ligne_as_string)


        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ' Average trip length in metres is metres_totaux_parcourus divided by the trips, with both
        ' weighted the same way for the vehicle type.
        ligne_as_string = "longueur_moyenne d un trajet sur le réseau (en m) TV"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(metres_totaux_parcourus, "TV")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "longueur_moyenne d un trajet sur le réseau (en m) UVP"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(metres_totaux_parcourus, "UVP")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "longueur_moyenne d un trajet sur le réseau (en m) VL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(metres_totaux_parcourus, "VL")))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "longueur_moyenne d un trajet sur le réseau (en m) PL"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(Moyenne_par_trajet_des_sub_modes(metres_totaux_parcourus, "PL")))
        Next
        sw.WriteLine(ligne_as_string)

        ligne_as_string = ""
        sw.WriteLine(ligne_as_string)

        ligne_as_string = "longueur_voies_reseau_en_m"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(longueur_voies_reseau_en_m(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "longueur_bandes_reseau_en_m"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(longueur_bandes_reseau_en_m(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)
        sw.WriteLine("")
        ' IK_voie and IK_bande are read per scenario and only rounded here.
        ligne_as_string = "IK_voie"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(IK_voie(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)
        ligne_as_string = "IK_bande"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & CStr(Math.Round(IK_bande(scenario_i)))
        Next
        sw.WriteLine(ligne_as_string)

        sw.Close()

    End Sub

    ''' <summary>
    ''' Sums a figure of scenario_i held per sub-mode, as (sub-mode, scenario), over the sub-modes:
    ''' "TV" weighs each by coeff_tv and "UVP" by coeff_uvp, as the link flows do, and "VL" and
    ''' "PL" take the sub-modes whose parent is car or truck.
    ''' </summary>
    Function Somme_des_sub_modes(valeurs As Array, type_veh As String) As Double
        ' submode_base_bis is not declared in this function, so it is shared with other members,
        ' and this loop leaves it past the last sub-mode.
        Somme_des_sub_modes = 0
        For submode_base_bis = 1 To nbr_of_sub_parent_modes
            ' The weight resets to 0 for each sub-mode. A sub-mode outside the requested parent
            ' adds nothing, and a type_veh other than the four names gives a total of 0.
            pipo_double_0 = 0
            If type_veh = "TV" Then pipo_double_0 = type_sub_parent_link_autorization_veh(submode_base_bis).coeff_tv
            If type_veh = "UVP" Then pipo_double_0 = type_sub_parent_link_autorization_veh(submode_base_bis).coeff_uvp
            If type_veh = "VL" And type_sub_parent_link_autorization_veh(submode_base_bis).parent_VL Then pipo_double_0 = 1
            If type_veh = "PL" And type_sub_parent_link_autorization_veh(submode_base_bis).parent_PL Then pipo_double_0 = 1
            ' valeurs must be two-dimensional, covering sub-modes 1 to nbr_of_sub_parent_modes on
            ' the first dimension and scenario_i on the second. For example, coeff_uvp of 1 and 2
            ' with 100 and 10 trips gives 100 × 1 + 10 × 2 = 120 for "UVP".
            Somme_des_sub_modes = Somme_des_sub_modes + pipo_double_0 * valeurs.GetValue(submode_base_bis, scenario_i)
        Next
    End Function

    ''' <summary>
    ''' The same sum divided by the sub-modes' trips, or 0 when they have none.
    ''' </summary>
    Function Moyenne_par_trajet_des_sub_modes(valeurs As Array, type_veh As String) As Double
        ' The trips are weighted with the same type_veh as the values, so the numerator and the
        ' denominator use identical weights.
        Dim trajets As Double = Somme_des_sub_modes(nbre_trajets_de_la_matrice_pour_type_veh_output, type_veh)
        Moyenne_par_trajet_des_sub_modes = 0
        ' This guard prevents a division by zero when the scenario has no trips of this type.
        If trajets > 0 Then
            Moyenne_par_trajet_des_sub_modes = Somme_des_sub_modes(valeurs, type_veh) / trajets
        End If
    End Function

    ''' <summary>
    ''' Writes texte_complet_du_fichier_log_str as the whole file content, followed by one line
    ''' break.
    ''' </summary>
    Sub Fichier_qgis_log(fichier As String)

        If (File.Exists(fichier)) Then
            File.Delete(fichier)
        End If
        Dim sw As New StreamWriter(fichier)

        ligne_as_string = texte_complet_du_fichier_log_str
        sw.WriteLine(ligne_as_string)
        sw.Close()

    End Sub

    ''' <summary>
    ''' Writes one row for each link row from 1 to row_max_link. Each row holds the WKT geometry,
    ''' fixed attributes from link_1_fixe and the category table, counts, and one column per
    ''' scenario listing the sub-modes allowed on the link.
    ''' </summary>
    Sub Fichier_qgis_reseau(fichier As String)

        If (File.Exists(fichier)) Then
            File.Delete(fichier)
        End If
        Dim sw As New StreamWriter(fichier)

        ' The header has 18 fixed columns plus one "R_" column per scenario, and each link row
        ' below appends its values in this same order.
        ligne_as_string = "WKT"
        ligne_as_string = ligne_as_string & ";" & "Row_qgis"
        ligne_as_string = ligne_as_string & ";" & "Noeud_A"
        ligne_as_string = ligne_as_string & ";" & "Noeud_B"
        ligne_as_string = ligne_as_string & ";" & "Longueur"
        ligne_as_string = ligne_as_string & ";" & "Category"
        ligne_as_string = ligne_as_string & ";" & "Capacity"
        ligne_as_string = ligne_as_string & ";" & "V_a_vide"
        ligne_as_string = ligne_as_string & ";" & "Pen_VLx100"
        ligne_as_string = ligne_as_string & ";" & "Pen_PLx100"
        ligne_as_string = ligne_as_string & ";" & "Pen_TCx100"
        ligne_as_string = ligne_as_string & ";" & "Avec_arbo"
        ligne_as_string = ligne_as_string & ";" & "TV_HPM"
        ligne_as_string = ligne_as_string & ";" & "perso1"
        ligne_as_string = ligne_as_string & ";" & "TV_HPS"
        ligne_as_string = ligne_as_string & ";" & "perso2"
        ligne_as_string = ligne_as_string & ";" & "TV_JO"
        ligne_as_string = ligne_as_string & ";" & "perso3"
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";" & "R_" & reseau_nom(scenario_i)
        Next
        sw.WriteLine(ligne_as_string)

        For i = 1 To row_max_link

            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
            ligne_as_string = ligne_as_string & ";" & noeud_id_depart_du_row_link(i)
            ligne_as_string = ligne_as_string & ";" & noeud_id_arrivee_du_row_link(i)
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).longueur_reelle_en_m
            ' Category id, capacity and speed come from categorie_troncons at the link's
            ' row_category, so links that share a category show the same three values.
            ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).id
            ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).capacity_heure
            ' Free-flow speed is held in m/s and written in km/h, truncated rather than rounded:
            ' 13.9 m/s × 3.6 = 50.04 gives 50.
            ligne_as_string = ligne_as_string & ";" & Math.Truncate(categorie_troncons(link_1_fixe(i).row_category).vitesse_en_ms_a_vide * 3.6)

            ' A cost factor of exactly 100 leaves the cell blank, so only links whose x100 factor
            ' differs from 100 show a value.
            If link_1_fixe(i).cost_factor_x100_troncon_VL <> 100 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_VL
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If
            If link_1_fixe(i).cost_factor_x100_troncon_PL <> 100 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_PL
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If
            If link_1_fixe(i).cost_factor_x100_troncon_TC <> 100 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_TC
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If

            ' The est_arbo cell and the three count cells below are blank unless their value is
            ' strictly positive.
            If link_1_fixe(i).est_arbo > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).est_arbo
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If

            ' Counts are read from link_2_suite at first index 1 for every link, whichever
            ' scenarios the later columns cover.
            If link_2_suite(1, i).comptages_hpm > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hpm
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If
            ' The perso1, perso2 and perso3 columns are always written empty.
            ligne_as_string = ligne_as_string & ";" & ""
            If link_2_suite(1, i).comptages_hps > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hps
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If
            ligne_as_string = ligne_as_string & ";" & ""
            If link_2_suite(1, i).comptages_jo > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_jo
            Else : ligne_as_string = ligne_as_string & ";" & ""
            End If
            ligne_as_string = ligne_as_string & ";" & ""


            ' Each scenario cell joins the numbers of the sub-modes open on the link with no
            ' separator. For example, sub-modes 1 and 3 open give "13", and none open gives an
            ' empty cell.
            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";"
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    ' link_ouvert_au_sub_parent is indexed as (scenario, link row, sub-mode).
                    If link_ouvert_au_sub_parent(scenario_i, i, type_sub_parent_i) Then
                        ligne_as_string = ligne_as_string & CStr(type_sub_parent_i)
                    Else
                        ligne_as_string = ligne_as_string & ""
                    End If
                Next
            Next
            sw.WriteLine(ligne_as_string)
        Next

        sw.Close()

    End Sub

End Class
