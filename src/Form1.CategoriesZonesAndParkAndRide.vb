Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Same value as the literal column 13 that the category loader reads for priority.
    ''' </summary>
    Const col_hps As Integer = 13 ' c'est en fait col_O pour les hps comme ça

    Sub Charge_le_fichier_categories_troncons()

        ' The name is kept without its extension because the fill routine takes it that way, while
        ' the existence check appends extension_csv itself.
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & column_folder_text(5) & "\" & file_name_categories_troncons

        If Not System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            ' A missing categories file is critical and ends the run before the table is filled.
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- Links categories -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' The table has nombre_de_lignes_max_des_fichiers_csv rows, so category lines beyond that
        ' bound are never read.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nombre_de_lignes_max_des_fichiers_csv, nombre_de_colonnes_max_des_fichiers_csv, nom_du_fichier_csv_sans_l_extension)

        nbre_categories = 0
        i = 0
        Do
            i = i + 1
            ligne_en_cours = i + 1
            cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
            If Cell_pas_vide(cell_string) Then
                ' A non-numeric id makes CType throw, so column 1 must hold integers or stay
                ' empty. Only the ids above 9 that the loop below stores are counted.
                id = CType(cell_string, Integer)
                If id > 9 Then
                    nbre_categories = nbre_categories + 1
                End If
            End If
        Loop While i < nbre_max_category
        row_max_category = nbre_categories

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of links categories : " & nbre_categories)

        ' Index 0 of both arrays stays unused because every loop starts at 1.
        ReDim categorie_troncons(row_max_category)
        ' The lookup is indexed by category id, so every stored id must be at most
        ' id_max_categories or the mapping loop at the end goes out of range.
        ReDim row_de_la_id_category(id_max_categories)

        ' Zero-filling gives defaults to the fields whose cells are blank, since the fill pass
        ' only writes the cells that are present.
        For row_category = 1 To row_max_category
            categorie_troncons(row_category).id = 0
            categorie_troncons(row_category).autoroute_ou_denivele = False
            categorie_troncons(row_category).capacity_heure = 0
            categorie_troncons(row_category).capacity_jour = 0
            categorie_troncons(row_category).priority = 0
            categorie_troncons(row_category).vitesse_en_ms_a_vide = 0
            categorie_troncons(row_category).category_cost_factor_x100_VL = 0
            categorie_troncons(row_category).category_cost_factor_x100_PL = 0
            categorie_troncons(row_category).category_cost_factor_x100_TC = 0
            categorie_troncons(row_category).type_function_q_v = 0
        Next

        For i = 1 To id_max_categories
            row_de_la_id_category(i) = 0
        Next

        row_category = 0

        ' Makes the same scan as the counting pass, and row_category advances only for ids above
        ' 9, so it ends equal to row_max_category.
        For i = 1 To nbre_max_category
            ligne_en_cours = i + 1
            cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
            If Cell_pas_vide(cell_string) Then
                id = CType(cell_string, Integer)
                If id > 0 Then
                    If id > 9 Then

                        row_category = row_category + 1
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 1)
                        categorie_troncons(row_category).id = CType(cell_string, Integer)

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 2)
                        If Cell_pas_vide(cell_string) Then
                            ' Only the value 1 sets the flag, and any other number leaves it
                            ' False.
                            If CType(cell_string, Integer) = 1 Then
                                categorie_troncons(row_category).autoroute_ou_denivele = True
                            End If
                        End If

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 3)
                        If Cell_pas_vide(cell_string) Then
                            ' Column 3 holds a speed in km/h, which is converted below; column 4
                            ' is not read.
                            categorie_troncons(row_category).vitesse_en_ms_a_vide = CType(cell_string, Integer)
                        End If

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 5)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).capacity_heure = CType(cell_string, Integer)
                        End If

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 6)
                        If Cell_pas_vide(cell_string) Then
                            categorie_troncons(row_category).capacity_jour = CType(cell_string, Integer)
                        End If

                        ' Multiplying by 1000/3600 turns km/h into m/s, so 90 becomes 25. A blank
                        ' speed stays 0.
                        categorie_troncons(row_category).vitesse_en_ms_a_vide = categorie_troncons(row_category).vitesse_en_ms_a_vide * (1000 / 3600)

                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 13)
                        If Cell_pas_vide(cell_string) Then
                            ' The match is exact and case-sensitive: "major" gives 2, "minor"
                            ' gives 1, and any other text keeps the priority at 0.
                            If cell_string = "major" Then
                                categorie_troncons(row_category).priority = 2
                            End If
                            If cell_string = "minor" Then
                                categorie_troncons(row_category).priority = 1   ' normal c est 1 pour minor prio
                            End If
                        End If

                        ' Cost factors are scaled by 100, and a blank cell gives 100, the neutral
                        ' factor. Columns 15, 16 and 17 hold the VL, PL and TC factors.
                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15)) Then
                            categorie_troncons(row_category).category_cost_factor_x100_VL = CType(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 15), Integer)
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_VL = 100
                        End If

                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16)) Then
                            categorie_troncons(row_category).category_cost_factor_x100_PL = CType(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16), Integer)
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_PL = 100
                        End If

                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 17)) Then
                            categorie_troncons(row_category).category_cost_factor_x100_TC = CType(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 17), Integer)
                        Else
                            categorie_troncons(row_category).category_cost_factor_x100_TC = 100
                        End If

                    End If
                End If
            End If
        Next

        ' Ids that are not in the file keep row 0. If two rows share an id, the later row wins.
        For row_category = 1 To row_max_category
            row_de_la_id_category(categorie_troncons(row_category).id) = row_category
        Next

    End Sub

    Sub Charge_le_fichier_zones_noeuds()

        ' The zone file is in the same input subfolder, column_folder_text(4), as the
        ' park-and-ride file.
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & column_folder_text(4) & "\" & file_name_zones_csv

        If Not System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- ZONES -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)


        ' Only nbre_max_de_noeuds lines are loaded, which caps the number of zones, as the last
        ' log line reports.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbre_max_de_noeuds, nombre_de_colonnes_max_des_fichiers_csv, nom_du_fichier_csv_sans_l_extension)

        row_max_zone = 0
        ' This pass only warns. A line whose WKT holds EMPTY is still counted and read if it has a
        ' zone id.
        For ligne_en_cours = 2 To nbre_max_de_noeuds
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_zone_wkt)) Then
                If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_zone_wkt).Contains("EMPTY") Then
                    Proc_warning_non_critical_without_termination("La ligne " & ligne_en_cours & " du fichier contient un noeud zone EMPTY")
                End If
            End If
        Next

        ' A zone is any line whose id cell is not empty, and this count sets the size of every
        ' zone array below.
        For ligne_en_cours = 2 To nbre_max_de_noeuds   ' on cherche tous les noeuds zones dans la colonne 2
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_zone_QGis)) Then
                row_max_zone = row_max_zone + 1
            End If
        Next

        ReDim zone(row_max_zone)
        ReDim zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_max_zone)
        ReDim noeud_id_de_la_zone_row_zone(row_max_zone)
        ReDim noeud_row_de_la_zone_row_zone(row_max_zone)

        ' These matrices are scenarios × zones × zones with inclusive bounds from 0, so 3
        ' scenarios and 1000 zones give 4×1001×1001 entries each.
        ReDim existence_chemin_od(nbre_de_scenarios, row_max_zone, row_max_zone)
        ReDim longueur_min_chemin_od_a_vide(nbre_de_scenarios, row_max_zone, row_max_zone)

        ReDim zone_ouverte_au_mode(nbre_de_scenarios, row_max_zone, nbr_of_sub_parent_modes)
        ReDim zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(nbre_de_scenarios, row_max_zone)

        ' Resets every zone row, so a zone with no WKT keeps coordinates 0,0.
        For row_i_zone = 1 To row_max_zone
            zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_i_zone) = False
            noeud_id_de_la_zone_row_zone(row_i_zone) = 0
            noeud_row_de_la_zone_row_zone(row_i_zone) = 0
            zone(row_i_zone).x_qgis = 0
            zone(row_i_zone).y_qgis = 0
            zone(row_i_zone).id_zone = 0
        Next

        ' Defaults every scenario and mode to closed; the per-zone loop below only opens some of
        ' them.
        For scenario_i = 1 To nbre_de_scenarios
            For row_i_zone = 1 To row_max_zone
                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = False
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    zone_ouverte_au_mode(scenario_i, row_i_zone, type_sub_parent_i) = False
                Next
            Next
        Next

        ' The largest id is tracked while rows are read, because it sets the size of the id-to-row
        ' lookup built after the loop.
        id_max_zone = 0

        ' Zone rows are the counted lines in turn, so a line without an id is passed over.
        ligne_en_cours = 1
        For row_i_zone = 1 To row_max_zone
            ' Moves to the next line with a non-empty id. Because the count used the same test,
            ' each zone row finds a line within the loaded table.
            Do
                ligne_en_cours = ligne_en_cours + 1
            Loop Until Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_zone_QGis))
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_zone_QGis)) Then
                ' CType throws if the id cell is not an integer.
                zone(row_i_zone).id_zone = CType(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_zone_QGis), Integer)
                noeud_id_de_la_zone_row_zone(row_i_zone) = zone(row_i_zone).id_zone
                noeud_row_de_la_zone_row_zone(row_i_zone) = row_i_zone
                If zone(row_i_zone).id_zone > id_max_zone Then
                    id_max_zone = zone(row_i_zone).id_zone
                End If
                zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_i_zone) = True

                ' Reading coordinates
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_zone_wkt)) Then
                    coordonnees_du_point_en_cours_as_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_zone_wkt)
                    coordonnees_du_point_en_cours_as_string = Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(coordonnees_du_point_en_cours_as_string)
                    coordonnees_du_point_en_cours_as_string = Supprime_les_decimales_de_la_coordonnee_en_chaine(coordonnees_du_point_en_cours_as_string)

                    ' on sort la string
                    zone(row_i_zone).x_qgis = CType(coordonnees_du_point_en_cours_as_string.Substring(0, coordonnees_du_point_en_cours_as_string.IndexOf(" "c, 0)), Integer)
                    coordonnees_du_point_en_cours_as_string = coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.IndexOf(" "c, 0) + 1)

                    ' A remainder longer than 12 characters keeps only its text after the last
                    ' space. A shorter one, such as "1845200", is parsed whole.
                    If coordonnees_du_point_en_cours_as_string.Length > 12 Then

                        ' QGIS dans Libre Office écrit
                        ' 101, 102 pour coordonnées inf à 100 001
                        ' 99223, 90923 pour coordonnées supérieures à 100 000
                        zone(row_i_zone).y_qgis = CType(coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.LastIndexOf(" "c) + 1), Integer)
                    Else
                        zone(row_i_zone).y_qgis = CType(coordonnees_du_point_en_cours_as_string, Integer)
                    End If
                    ' on a la coordonnees
                Else
                    ' A zone without WKT is only warned about, and its coordinates stay 0.
                    Proc_warning_non_critical_without_termination("Zone sans coordonnees WKT" & coordonnees_du_point_en_cours_as_string.Length & " - line " & ligne_en_cours)
                End If

                ' For each scenario, the column is num_colonne_du_premier_reseau_dans_fichier_zone
                ' - 1 + reseau_num(scenario_i): a first network column of 10 and reseau_num 3 give
                ' column 12.
                For scenario_i = 1 To nbre_de_scenarios
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        zone_ouverte_au_mode(scenario_i, row_i_zone, type_sub_parent_i) = False
                    Next
                    If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))) Then
                        chaine_sub_modes_de_la_cellule = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))

                        ' Each character is read as one mode number, so "135" opens modes 1, 3 and
                        ' 5. Digits that are 0 or above nbr_of_sub_parent_modes are ignored, and
                        ' any non-digit, such as a comma, makes CType throw.
                        For compteur = 0 To chaine_sub_modes_de_la_cellule.Length - 1
                            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                                If CType(chaine_sub_modes_de_la_cellule(compteur).ToString, Integer) = type_sub_parent_i Then
                                    zone_ouverte_au_mode(scenario_i, row_i_zone, type_sub_parent_i) = True
                                End If
                            Next
                        Next
                    End If

                    ' A zone is open to VL/PL traffic in a scenario if any of its open modes is
                    ' allowed for VL or for PL.
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        If zone_ouverte_au_mode(scenario_i, row_i_zone, type_sub_parent_i) Then
                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = True
                            End If

                            If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                                zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, row_i_zone) = True
                            End If
                        End If
                    Next

                Next

            End If
        Next

        ' Zone ids can have gaps, so ids that are not in the file map to row 0. If two zones share
        ' an id, the later row wins.
        ReDim row_zone_du_id_zone(id_max_zone)
        For id = 1 To id_max_zone
            row_zone_du_id_zone(id) = 0
        Next

        For row_i_zone = 1 To row_max_zone
            row_zone_du_id_zone(zone(row_i_zone).id_zone) = row_i_zone
        Next


        ' il y a 2 troncons connecteurs par noeud la plupart du temps
        ' il faudra ajuster ce chiffre lors de données réelles quand on verra un plantage
        nombre_de_troncons_connecteurs = 2 * row_max_zone

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of zones : " & row_max_zone)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - id_max_zone : " & id_max_zone)
        ' nbre_max_de_noeuds is the number of table lines loaded, and so the upper bound on zones.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (Number of zones autorized : " & nbre_max_de_noeuds)

    End Sub

    Sub Charge_le_fichier_noeuds_de_correspondance()

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & column_folder_text(4) & "\" & file_name_noeuds_de_correspondance_csv

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- PARK & RIDE --------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' The table is sized like the zone file, so poles beyond nbre_max_de_noeuds lines are not
        ' read.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbre_max_de_noeuds, nombre_de_colonnes_max_des_fichiers_csv, nom_du_fichier_csv_sans_l_extension)

        ' vérif des données
        row_max_pole_correspondance = 0
        ' This pass only warns about WKT cells holding EMPTY, and it does not change the count.
        For ligne_en_cours = 2 To nbre_max_de_noeuds   ' on cherche tous les poles d echanges
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_noeud_correspondance_wkt)) Then
                If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_noeud_correspondance_wkt).Contains("EMPTY") Then
                    Proc_warning_non_critical_without_termination("La ligne " & ligne_en_cours & " du fichier contient un noeud pole d echange EMPTY")
                End If
            End If
        Next


        For ligne_en_cours = 2 To nbre_max_de_noeuds   ' on cherche tous les poles de correspo dans la colonne 2
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_noeud_correspondance_QGis)) Then
                ' Only lines that pass Cell_est_integer_strictement_positif are counted, so a text
                ' or non-positive id is left out instead of stopping the run.
                If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_noeud_correspondance_QGis)) Then
                    row_max_pole_correspondance = row_max_pole_correspondance + 1
                End If
            End If
        Next

        ReDim pole_d_echange(row_max_pole_correspondance)
        ' One flag per pole and scenario, all False until a scenario cell holding 1 sets one.
        ReDim point_de_correspondance_a_utiliser_dans_scenario(row_max_pole_correspondance, nbre_de_scenarios)

        For row_i_pole_correspondance = 1 To row_max_pole_correspondance

            pole_d_echange(row_i_pole_correspondance).id_pole_d_echange = 0
            pole_d_echange(row_i_pole_correspondance).x_qgis = 0
            pole_d_echange(row_i_pole_correspondance).y_qgis = 0

            For scenario_i = 1 To nbre_de_scenarios
                point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i) = False
            Next
        Next

        id_max_pole_d_echange = 0
        ' P&R rows are the counted lines in turn, so a line without a valid id is passed over.
        ligne_en_cours = 1
        For row_i_pole_correspondance = 1 To row_max_pole_correspondance
            ' This skip test must accept the same lines as the counting pass. If they differed,
            ' rows would shift, and the loop could run past the end of the table.
            Do
                ligne_en_cours = ligne_en_cours + 1
            Loop Until Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_noeud_correspondance_QGis))
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_noeud_correspondance_QGis)) Then
                ' The id already passed the positive-integer test, so this CType only converts it.
                pole_d_echange(row_i_pole_correspondance).id_pole_d_echange = CType(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_num_noeud_correspondance_QGis), Integer)


                ' The largest id is logged at the end.
                If pole_d_echange(row_i_pole_correspondance).id_pole_d_echange > id_max_pole_d_echange Then
                    id_max_pole_d_echange = pole_d_echange(row_i_pole_correspondance).id_pole_d_echange
                End If

                ' Reading coordinates
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_noeud_correspondance_wkt)) Then
                    coordonnees_du_point_en_cours_as_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_noeud_correspondance_wkt)
                    coordonnees_du_point_en_cours_as_string = Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(coordonnees_du_point_en_cours_as_string)
                    coordonnees_du_point_en_cours_as_string = Supprime_les_decimales_de_la_coordonnee_en_chaine(coordonnees_du_point_en_cours_as_string)

                    ' on sort la string
                    pole_d_echange(row_i_pole_correspondance).x_qgis = CType(coordonnees_du_point_en_cours_as_string.Substring(0, coordonnees_du_point_en_cours_as_string.IndexOf(" "c, 0)), Integer)
                    coordonnees_du_point_en_cours_as_string = coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.IndexOf(" "c, 0) + 1)

                    If coordonnees_du_point_en_cours_as_string.Length > 12 Then

                        ' QGIS dans Libre Office écrit
                        ' 101, 102 pour coordonnées inf à 100 001
                        ' 99223, 90923 pour coordonnées supérieures à 100 000
                        pole_d_echange(row_i_pole_correspondance).y_qgis = CType(coordonnees_du_point_en_cours_as_string.Substring(coordonnees_du_point_en_cours_as_string.LastIndexOf(" "c) + 1), Integer)
                    Else
                        pole_d_echange(row_i_pole_correspondance).y_qgis = CType(coordonnees_du_point_en_cours_as_string, Integer)
                    End If
                    ' on a la coordonnees
                End If

                For scenario_i = 1 To nbre_de_scenarios
                    ' Uses the same column offset,
                    ' num_colonne_du_premier_reseau_dans_fichier_zone, as the zone file, so both
                    ' files must keep their network columns in the same place.
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i))
                    If Cell_pas_vide(cell_string) Then
                        If Cell_est_integer_strictement_positif(cell_string) Then

                            ' "1" marks the pole as used in that scenario, and another positive
                            ' integer such as "2" leaves it unused.
                            If CType(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_zone - 1 + reseau_num(scenario_i)), Integer) = 1 Then
                                point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i) = True
                            End If

                        Else
                            ' A scenario cell that is not blank and is not a positive integer,
                            ' such as "x" or "0", is critical and stops the run.
                            Proc_warning_critical_and_termination("Zone with invalid data : " & cell_string & " - line " & ligne_en_cours)
                        End If
                    End If
                Next
            End If

        Next

        ' The last log line is empty, which ends the park-and-ride block in the log.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of P&R : " & row_max_pole_correspondance)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - id_max_Park_&_Ride : " & id_max_pole_d_echange)
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "")

    End Sub

End Class
