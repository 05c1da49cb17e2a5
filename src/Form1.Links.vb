' Loads the network links CSV into per-link and per-scenario arrays, adds two connector links per
' zone, and builds the node graph from the end coordinates of each link's WKT.
' Charge_le_fichier_troncons works in a fixed order. It first checks the rows and counts the real
' links, then sizes and resets the shared arrays and writes connector rows into the in-memory
' table. Next it reads every link row into link_1_fixe and scenario 1 of link_2_suite, assigns
' scenario 1 to the other scenarios and decodes per-scenario access. Zones take node rows 1 to
' row_max_zone, and network nodes found by matching end coordinates follow them. Each link ID is
' then mapped to its start and end node rows before lengths, gap warnings and calibration links
' are derived.
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Needs the zone, category, interchange pole and scenario tables filled beforehand, since it
    ''' reads zone(), row_de_la_id_category, categorie_troncons, zone_ouverte_au_mode and the
    ''' nearest-node functions. On return the link, node and per-ID lookup tables are sized and
    ''' filled, and contenu_du_fichier_txt_csv_en_tableau holds the file rows followed by the
    ''' connector rows, now with their WKT.
    ''' </summary>
    Sub Charge_le_fichier_troncons()


        ' The path is plain concatenation with no separator added, so each folder piece must
        ' already end with one. The name is kept without extension because extension_csv is added
        ' at each use, and the table loader below takes the bare name.
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & repertoire_donnees_reseau_csv & file_name_reseau_csv

        ' A missing file goes to the critical warning routine before any parsing. Everything after
        ' this assumes the table was filled from this file.
        If System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) = False Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        ' The section header and the file path go to the log first, so every warning raised below
        ' appears under the file it refers to.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "----------- (NETWORK) LINKS --------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' Row 1 is the header, since every scan starts at row 2. The nbre_max_troncons + 5 rows
        ' leave the room that the connector rows written below also use.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbre_max_troncons + 5, nombre_de_colonnes_max_des_fichiers_csv, nom_du_fichier_csv_sans_l_extension)

        ' Every buffered row after the header is scanned here, not only the rows counted later. A
        ' WKT cell containing EMPTY anywhere in the loaded range is therefore rejected before
        ' counting starts.
        For ligne_en_cours = 2 To (nbre_max_troncons + 5 - 1)
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt)) Then
                If (contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt).Contains("EMPTY")) Then
                    Proc_warning_critical_and_termination("La ligne " & ligne_en_cours & " du fichier contient un troncon EMPTY")
                End If
            End If
        Next ligne_en_cours
        ' Both counters are rebuilt by the Do loop below: the number of real, non-connector links
        ' and the largest positive link ID seen among them.
        row_max_des_links_hors_connecteurs = 0
        id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv = 0

        ' nombre_d_arbo counts the rows whose arbo column holds 1. It may be replaced after the
        ' loop, depending on creer_les_fichiers_arbo_0_1_2.
        nombre_d_arbo = 0
        i = 0

        ' i counts data rows and ligne_en_cours = i + 1 skips the header. A row with an empty
        ' category cell is passed over with no checks. The loop stops after nbre_max_troncons
        ' rows, when the real-link count reaches nbre_max_troncons, or when pipo_int_1 is zero or
        ' less. pipo_int_1 is only set from a parsed ID, so a row skipped for an empty category
        ' leaves it at the previous row's value.
        Do
            i = i + 1
            ligne_en_cours = i + 1
            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_category))) Then
                ' A row that has a category must also carry WKT coordinates and a link ID. Each
                ' missing piece is a critical warning that names the file line.
                If (contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt) = "") Then    '    =============================== pas de coordonnees to verif
                    Proc_warning_critical_and_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " ne contient pas de coordonnees WKT")
                Else
                    If contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis) = "" Then    '    =============================== pas de ID de link to verif
                        Proc_warning_critical_and_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " ne contient pas d ID de link")
                    Else
                        ' The ID must pass the strictly positive integer test before CInt is
                        ' applied further down, so text is reported rather than converted.
                        If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis)) = False Then
                            Proc_warning_critical_and_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " contient un ID of the link is not an integer")
                        Else
                            If (CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis)) < 0) Then
                                Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " contient un ID de link negatif")
                            Else
                                ' pipo_int_1 holds this row's ID and is also the value read by the
                                ' loop's exit test. Example: IDs 4, 9 and 7 on the first three
                                ' rows give a real-link count of 3 and a maximum ID of 9.
                                pipo_int_1 = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis))
                                If pipo_int_1 > 0 Then
                                    row_max_des_links_hors_connecteurs = row_max_des_links_hors_connecteurs + 1
                                    If pipo_int_1 > id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv Then
                                        id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv = pipo_int_1
                                    End If
                                End If
                            End If
                        End If
                    End If   ' ID du link vide

                    '    =============================== autres champs warning
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo)
                    ' The arbo column is optional. Empty means not arbo, 1 adds one to
                    ' nombre_d_arbo, and any other value, numeric or not, is a critical warning.
                    If (Cell_pas_vide(cell_string)) Then
                        If (Cell_est_integer_strictement_positif(cell_string) = False) Then
                            Proc_warning_critical_and_termination("The line " & ligne_en_cours & " column arbo of the network file " & nom_du_fichier_csv_sans_l_extension & " is not numeric")
                        Else
                            If (CInt(cell_string) = 1) Then
                                nombre_d_arbo = nombre_d_arbo + 1
                            Else
                                Proc_warning_critical_and_termination("The value in the line " & ligne_en_cours & " column arbo of network file " & nom_du_fichier_csv_sans_l_extension & " is not 1 or nothing")
                            End If ' Que vaut le link
                        End If  'test numerique
                    End If   'line 10
                End If   ' la colonne avec wkt 1
            End If   ' la colonne 6
        Loop Until (i >= nbre_max_troncons Or row_max_des_links_hors_connecteurs >= nbre_max_troncons Or pipo_int_1 <= 0)

        'ATTENTION row_max_link ne peut pas etre egal a nbre_max_troncons sinon debordment des tableaux (dimensionne avec nbre_max_troncons + points de calage)

        row_max_link = row_max_des_links_hors_connecteurs + nombre_de_troncons_connecteurs

        ' Link IDs are used as array indexes for the provisional node tables, so the maximum is
        ' raised to at least the real-link count. Example: three links with IDs 1, 2 and 2 give a
        ' count of 3 and a maximum of 2, which becomes 3.
        If (id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv < row_max_des_links_hors_connecteurs) Then id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv = row_max_des_links_hors_connecteurs

        ' Mode 0 keeps only arbo slot 0 in the flow arrays. Mode 2 gives one arbo slot per link
        ' row, connectors included, matching the est_arbo = 1 set on every read link below. Mode 1
        ' keeps the count taken from the arbo column.
        If creer_les_fichiers_arbo_0_1_2 = 0 Then nombre_d_arbo = 0

        If (creer_les_fichiers_arbo_0_1_2 = 2) Then nombre_d_arbo = row_max_link

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of links in the network (without connectors) : " & CStr(row_max_des_links_hors_connecteurs))
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of links and connectors : " & CStr(row_max_link) & " (autorized : " & CStr(nbre_max_troncons) & ")")

        ' ReDim without Preserve discards earlier contents, so every array sized here from
        ' row_max_link starts fresh for this file. Each array runs from index 0 to its bound, and
        ' the link loops use index 1 upward.
        ReDim link_1_fixe(row_max_link)
        ReDim link_2_suite(nbre_de_scenarios, row_max_link)

        ' Indexed by scenario, link row and sub-parent mode. Real links are filled from the
        ' network columns of the file, and connectors from the zone access flags near the end of
        ' the method.
        ReDim link_ouvert_au_sub_parent(nbre_de_scenarios, row_max_link, nbr_of_sub_parent_modes)

        ' Arbo index 0 is the base slot. Indexes 1 to nombre_d_arbo are filled from it below.
        ReDim debits_mode_veh_output_link(nbr_of_sub_parent_modes, nbre_de_scenarios, nombre_d_arbo, row_max_link)
        ReDim debits_tv_link(nbre_de_scenarios, nombre_d_arbo, row_max_link)
        ReDim debits_uvp_link(nbre_de_scenarios, nombre_d_arbo, row_max_link)

        ' These per-link working arrays are only sized here. Apart from the two cost arrays set
        ' just below, they keep ReDim defaults.
        ReDim troncon_a_utilise(row_max_link)
        ReDim Tps_parcours_en_charge_des_troncons_en_s(row_max_link)
        ReDim cout_generalise_troncon_uvp(row_max_link)
        ReDim cout_generalise_troncon_TC_site_propre(row_max_link)
        ReDim cout_generalise_troncon_marche_a_pied(row_max_link)

        ' The scenario totals and matrix bookkeeping arrays take their bounds from
        ' nbre_de_scenarios, nbr_of_sub_parent_modes and nbr_of_matrices_trips_input_utilisees as
        ' they stand when this method runs.
        ReDim coeff_mult_largeur_trait_dbl(nbre_de_scenarios)
        ReDim somme_matrice_input(nbr_of_matrices_trips_input_utilisees)
        ReDim le_fichier_matrice_existe(nbr_of_matrices_trips_input_utilisees)
        ReDim nbre_trajets_de_la_matrice_pour_type_veh_output(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim nbre_trajets_de_la_matrice_tv(nbre_de_scenarios)

        ReDim metres_totaux_parcourus(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim temps_total_trajets_en_s(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim temps_total_trajets_en_h(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim longueur_moy_trajet_en_m(nbr_of_sub_parent_modes, nbre_de_scenarios)

        ReDim longueur_voies_reseau_en_m(nbre_de_scenarios)
        ReDim longueur_bandes_reseau_en_m(nbre_de_scenarios)
        ReDim IK_voie(nbre_de_scenarios)
        ReDim IK_bande(nbre_de_scenarios)
        ReDim temps_moy_d_un_trajet_en_min(nbr_of_sub_parent_modes, nbre_de_scenarios)
        ReDim dist_totale_parcourue_en_km_TV(nbre_de_scenarios)

        ' One slot per arbo plus slot 0. It is cleared and filled only after every link has been
        ' read and its est_arbo flag set.
        ReDim row_link_de_l_arbo(nombre_d_arbo)

        ' Generalised costs for cars and for segregated transit start at cout_gen_trajet_max.
        ' Until they are computed, these links therefore compare as the most expensive choice.
        For row_link_i = 1 To row_max_link
            cout_generalise_troncon_uvp(row_link_i) = cout_gen_trajet_max
            cout_generalise_troncon_TC_site_propre(row_link_i) = cout_gen_trajet_max
        Next row_link_i

        ' Every link row, connectors included, is reset to neutral values before reading. A row
        ' whose ID cell is zero or negative is skipped by the reading loop and keeps exactly these
        ' values.
        For row_link_i = 1 To row_max_link
            link_1_fixe(row_link_i).capacity = 0
            link_1_fixe(row_link_i).row_category = 0

            link_1_fixe(row_link_i).cost_factor_x100_troncon_VL = 0
            link_1_fixe(row_link_i).cost_factor_x100_troncon_PL = 0
            link_1_fixe(row_link_i).cost_factor_x100_troncon_TC = 0

            link_1_fixe(row_link_i).link_wkt_troncon_str = ""
            link_1_fixe(row_link_i).row_du_link = 0
            link_1_fixe(row_link_i).id_qgis_link = 0
            link_1_fixe(row_link_i).connecte_une_zone = False
            link_1_fixe(row_link_i).id_zone_connectee = 0
            link_1_fixe(row_link_i).row_zone_connectee = 0
            link_1_fixe(row_link_i).longueur_reelle_en_m = 0
            link_1_fixe(row_link_i).longueur_a_vol_d_oiseau_en_m = 0

            link_1_fixe(row_link_i).est_autoroute_ou_denivele = False

            link_1_fixe(row_link_i).est_arbo = 0

            link_1_fixe(row_link_i).largeur_dm = 0

            ' The free-flow time stays at the maximum until a category with a positive speed
            ' replaces it below.
            link_1_fixe(row_link_i).tps_s_parcours_a_vide = cout_gen_trajet_max
            link_1_fixe(row_link_i).vitesse_en_ms_a_vide = 0

            link_1_fixe(row_link_i).nombre_de_links_sens_unique_partant = 0

            link_1_fixe(row_link_i).angle_absolu_sens_trigo_en_deg = 0

        Next row_link_i

        For scenario_i = 1 To nbre_de_scenarios

            For row_link_i = 1 To row_max_link

                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    link_ouvert_au_sub_parent(scenario_i, row_link_i, type_sub_parent_i) = False
                Next type_sub_parent_i

            Next row_link_i

        Next scenario_i

        ' Scenario data starts closed to VL/PL, with zero loaded speed and maximum loaded time.
        ' Access, times and priority are set after scenario 1 is assigned to the other scenarios.
        For scenario_i = 1 To nbre_de_scenarios

            For row_link_i = 1 To row_max_link
                link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = False
                link_2_suite(scenario_i, row_link_i).priority = 0
                link_2_suite(scenario_i, row_link_i).vitesse_en_ms_en_charge = 0
                link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = cout_gen_trajet_max
                link_2_suite(scenario_i, row_link_i).comptages_a_utiliser = 0
                link_2_suite(scenario_i, row_link_i).comptages_hpm = 0
                link_2_suite(scenario_i, row_link_i).comptages_jo = 0
                link_2_suite(scenario_i, row_link_i).comptages_hps = 0

            Next row_link_i

        Next scenario_i

        ' All flow slots start at zero for every scenario, arbo slot, link and mode. The later
        ' loops spread arbo slot 0 to the other slots, so every slot holds zero after this method.
        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                For row_arbo_i = 0 To nombre_d_arbo
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = 0
                    Next type_sub_parent_i
                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = 0
                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = 0
                Next row_arbo_i
            Next row_link_i
        Next scenario_i


        ' Connector IDs continue after the largest real-link ID, two per zone, so they never
        ' collide with real IDs.
        id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv

        ' Every sub-parent mode number is concatenated, for example "123" with three modes. Each
        ' connector row therefore lists every mode in every scenario's network column.
        chaine_sub_modes_autorises = ""
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            chaine_sub_modes_autorises = chaine_sub_modes_autorises & CStr(type_sub_parent_i)
        Next type_sub_parent_i

        ' Starts on the last real-link line, row_max_des_links_hors_connecteurs + 1. The
        ' increments inside the loop put zone z on lines row_max_des_links_hors_connecteurs + 2z
        ' and + 2z + 1. These same lines are rewritten with WKT once the nodes exist.
        ligne_en_cours = row_max_des_links_hors_connecteurs + 1

        For row_i_zone = 1 To row_max_zone

            ligne_en_cours = ligne_en_cours + 1

            id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_avec_les_connecteurs + 1

            ' The WKT stays blank here because the nearest network node is not known yet. The
            ' node-building loop only walks real-link rows, so these blank cells are never parsed.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis) = CStr(id_qgis_max_des_links_avec_les_connecteurs)

            ' Column 5 is the length and columns 7 to 9 are the ×100 cost factors. Column 1 is
            ' left empty, so the node-building loop below skips these rows.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_longueur) = "100"
            ' Category 10 is resolved like any other category in the reading loop. Connectors
            ' therefore take capacity, speed, motorway flag and priority from whatever category
            ' row that ID maps to, while the 100 cost factors written here override the category
            ' values.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_category) = "10"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_VL) = "100"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_PL) = "100"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_TC) = "100"

            ' The arbo and count cells are cleared. In arbo modes 0 and 1 connectors are never
            ' flagged by this column, and they never carry counts.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hpm) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_jo) = ""

            For scenario_i = 1 To nbre_de_scenarios
                ' The column for each scenario is offset by reseau_num, so two scenarios with the
                ' same reseau_num share one network column.
                contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i)) = chaine_sub_modes_autorises
            Next scenario_i

            ' The second row of the pair uses the next line and the next ID. After node building
            ' it becomes the network-to-zone connector.
            ligne_en_cours = ligne_en_cours + 1

            id_qgis_max_des_links_avec_les_connecteurs = id_qgis_max_des_links_avec_les_connecteurs + 1

            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis) = CStr(id_qgis_max_des_links_avec_les_connecteurs)

            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_longueur) = "100"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_category) = "10"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_VL) = "100"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_PL) = "100"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_TC) = "100"

            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hpm) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps) = ""
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_jo) = ""

            For scenario_i = 1 To nbre_de_scenarios
                contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i)) = chaine_sub_modes_autorises
            Next scenario_i

        Next row_i_zone

        '    lecture des links et remplissage d'une partie du tableau
        numero_de_row_ordre_du_link = 0

        ligne_en_cours = 1
        ' Link row n is read from file line n + 1, covering real links first and then the
        ' connector rows written above. A row whose ID is zero or less keeps the defaults set
        ' above.
        For numero_de_row_ordre_du_link = 1 To row_max_link
            ligne_en_cours = numero_de_row_ordre_du_link + 1
            ' Connector rows pass this test because their ID cells were written above. Only a row
            ' with an empty ID cell reaches the Else branch.
            If Cell_pas_vide((contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis))) Then
                If CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis)) > 0 Then

                    ' row_du_link records the link's own row. id_qgis_link is the key used later
                    ' to look up the link's end nodes in the per-ID tables.
                    link_1_fixe(numero_de_row_ordre_du_link).row_du_link = numero_de_row_ordre_du_link
                    link_1_fixe(numero_de_row_ordre_du_link).id_qgis_link = Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, col_id_QGis)

                    link_1_fixe(numero_de_row_ordre_du_link).link_wkt_troncon_str = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt)

                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_longueur)
                    ' A length cell that fails the valid and non-zero test falls back to the
                    ' corrected straight-line length. At this point longueur_a_vol_d_oiseau_en_m
                    ' is still 0 from the reset, so the length stays 0 until the pass after node
                    ' building recomputes it.
                    If (Cell_est_valide_et_non_nul(cell_string)) Then
                        link_1_fixe(numero_de_row_ordre_du_link).longueur_reelle_en_m = CInt(cell_string)
                    Else
                        link_1_fixe(numero_de_row_ordre_du_link).longueur_reelle_en_m = CInt(coeff_correcteur_longueur_link_a_vol_d_oiseau * link_1_fixe(numero_de_row_ordre_du_link).longueur_a_vol_d_oiseau_en_m)
                        Proc_warning_non_critical_without_termination("The line " & ligne_en_cours & " of the file " & nom_du_fichier_csv_sans_l_extension & " is not a valid data")
                    End If



                    '    =============================== discretisation par category
                    If Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, col_category) > 0 Then
                        If Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, col_category) < id_max_categories Then
                            If row_de_la_id_category(Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, col_category)) > 0 Then
                                link_1_fixe(numero_de_row_ordre_du_link).row_category = row_de_la_id_category(Function_recupere_integer_strict_positif_cell_line_col(ligne_en_cours, col_category))

                                ' Category attributes are read through row_category, so
                                ' categorie_troncons and row_de_la_id_category must already be
                                ' loaded.
                                link_1_fixe(numero_de_row_ordre_du_link).est_autoroute_ou_denivele = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).autoroute_ou_denivele

                                ' Periods 1 and 2 are the peak hours, matching the counts chosen
                                ' below, and they use hourly capacity. Period 3 and above
                                ' use daily capacity.
                                If choix_periode_jour_as_byte < 3 Then
                                    'periode heures de pointes
                                    link_1_fixe(numero_de_row_ordre_du_link).capacity = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).capacity_heure
                                Else
                                    'periode journee
                                    link_1_fixe(numero_de_row_ordre_du_link).capacity = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).capacity_jour
                                End If


                                '    =============================== discretisation par vitesse par category
                                link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).vitesse_en_ms_a_vide

                                'vitesse en m/s
                                If link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide > 0 Then

                                    ' de la categorie
                                    pipo_double_1 = link_1_fixe(numero_de_row_ordre_du_link).longueur_reelle_en_m
                                    ' Free-flow time is length divided by speed, then raised to
                                    ' the minimum. Example: 500 m at 12.5 m/s gives 40 s. A 50 m
                                    ' link at the same speed gives 4 s, which is replaced by
                                    ' tps_en_s_de_parcours_min_d_un_troncon_a_vide if that minimum
                                    ' is larger.
                                    pipo_double_1 = pipo_double_1 / link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide

                                    link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide = (pipo_double_1)

                                    If link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide < tps_en_s_de_parcours_min_d_un_troncon_a_vide Then link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide = tps_en_s_de_parcours_min_d_un_troncon_a_vide

                                Else
                                    ' A category with zero or negative speed gives the link the
                                    ' maximum cost as its time, so no division by zero occurs and
                                    ' the link ranks as the costliest.
                                    link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide = cout_gen_trajet_max
                                End If


                                ' Cost factors default to the category's ×100 values, and each
                                ' non-empty link cell overrides its own factor on its own.
                                ' Connector rows always override all three with 100.
                                link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_VL = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).category_cost_factor_x100_VL
                                link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_PL = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).category_cost_factor_x100_PL
                                link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_TC = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).category_cost_factor_x100_TC

                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_VL)) = True Then
                                    link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_VL = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_VL))
                                End If

                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_PL)) = True Then
                                    link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_PL = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_PL))
                                End If

                                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_TC)) = True Then
                                    link_1_fixe(numero_de_row_ordre_du_link).cost_factor_x100_troncon_TC = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_cost_factor_x100_TC))
                                End If

                            Else
                                Proc_warning_critical_and_termination("numero_de_row_ordre_du_link : " & numero_de_row_ordre_du_link & " - Id Link category not valid")
                            End If
                        Else
                            Proc_warning_critical_and_termination("numero_de_row_ordre_du_link : " & numero_de_row_ordre_du_link & " - Link category Valeur trop elevee")
                        End If

                    Else
                        Proc_warning_critical_and_termination("numero_de_row_ordre_du_link : " & numero_de_row_ordre_du_link & "Link category not positive")
                    End If

                    ' In arbo mode 2 every read link, connectors included, is flagged without
                    ' looking at the arbo column. Otherwise the column is checked again, and only
                    ' the value 1 flags the link.
                    If creer_les_fichiers_arbo_0_1_2 = 2 Then
                        link_1_fixe(numero_de_row_ordre_du_link).est_arbo = 1
                    Else

                        '    =============================== warnings
                        cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_arbo)
                        If (Cell_pas_vide(cell_string)) Then
                            If (Cell_est_integer_strictement_positif(cell_string) = False) Then
                                Proc_warning_critical_and_termination("The line " & ligne_en_cours & " column arbo of network file " & nom_du_fichier_csv_sans_l_extension & " is not 1 or nothing")
                            Else
                                If (CInt(cell_string) = 1) Then
                                    link_1_fixe(numero_de_row_ordre_du_link).est_arbo = 1
                                Else
                                    Proc_warning_critical_and_termination("The value in the line " & ligne_en_cours & " column arbo of network file " & nom_du_fichier_csv_sans_l_extension & " is not 1 or nothing")
                                End If
                            End If 'test numerique
                        End If   ' end if CInt

                    End If

                    '    =============================== comptages

                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hpm)
                    ' Counts are stored in scenario 1 only. The assignment loop after reading
                    ' gives every scenario the same counts.
                    If (Cell_pas_vide(cell_string)) Then link_2_suite(1, numero_de_row_ordre_du_link).comptages_hpm = CInt(cell_string)

                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_hps)
                    If (Cell_pas_vide(cell_string)) Then link_2_suite(1, numero_de_row_ordre_du_link).comptages_hps = CInt(cell_string)

                    cell_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_jo)
                    If (Cell_pas_vide(cell_string)) Then link_2_suite(1, numero_de_row_ordre_du_link).comptages_jo = CInt(cell_string)

                    ' The period chooses which count becomes comptages_a_utiliser: hpm for 1, hps
                    ' for 2 and jo for 3. When that count is zero or less, the raw cell of column
                    ' 12, 14 or 16 is used if it is not empty. Any other period value leaves
                    ' comptages_a_utiliser at 0.
                    If choix_periode_jour_as_byte = 1 Then
                        If link_2_suite(1, numero_de_row_ordre_du_link).comptages_hpm > 0 Then
                            link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = link_2_suite(1, numero_de_row_ordre_du_link).comptages_hpm
                        Else
                            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 12))) Then link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 12))
                        End If
                    End If

                    If choix_periode_jour_as_byte = 2 Then
                        If link_2_suite(1, numero_de_row_ordre_du_link).comptages_hps > 0 Then
                            link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = link_2_suite(1, numero_de_row_ordre_du_link).comptages_hps
                        Else
                            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 14))) Then link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 14))
                        End If
                    End If

                    If choix_periode_jour_as_byte = 3 Then
                        If link_2_suite(1, numero_de_row_ordre_du_link).comptages_jo > 0 Then
                            link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = link_2_suite(1, numero_de_row_ordre_du_link).comptages_jo
                        Else
                            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16))) Then link_2_suite(1, numero_de_row_ordre_du_link).comptages_a_utiliser = CInt(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, 16))
                        End If

                    End If

                End If
            Else
                Proc_warning_non_critical_without_termination(CStr(i))
            End If
        Next numero_de_row_ordre_du_link

        '******************************
        '  recopie des donnees du link pour chaque scenario
        '******************************

        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                ' The whole scenario 1 record, counts included, is assigned to each scenario. For
                ' scenario 1 the record is assigned to itself.
                link_2_suite(scenario_i, row_link_i) = link_2_suite(1, row_link_i)

                For row_arbo_i = 0 To nombre_d_arbo
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        ' Every arbo slot of every scenario takes scenario 1's slot 0 value, which
                        ' is still 0 from the reset.
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, 1, 0, row_link_i)
                    Next type_sub_parent_i
                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = debits_tv_link(1, 0, row_link_i)
                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = debits_uvp_link(1, 0, row_link_i)
                Next row_arbo_i
            Next row_link_i
        Next scenario_i

        For scenario_i = 1 To nbre_de_scenarios

            For numero_de_row_ordre_du_link = 1 To row_max_link
                ligne_en_cours = numero_de_row_ordre_du_link + 1
                ' Loaded time and speed start at the free-flow values for links with a positive
                ' speed, and the other links keep the maximum time. Priority comes from the
                ' category row, so a row that never got a category reads categorie_troncons(0).
                If link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide > 0 Then
                    link_2_suite(scenario_i, numero_de_row_ordre_du_link).tps_parcours_en_charge_en_s = link_1_fixe(numero_de_row_ordre_du_link).tps_s_parcours_a_vide
                    link_2_suite(scenario_i, numero_de_row_ordre_du_link).vitesse_en_ms_en_charge = link_1_fixe(numero_de_row_ordre_du_link).vitesse_en_ms_a_vide


                Else
                    link_2_suite(scenario_i, numero_de_row_ordre_du_link).tps_parcours_en_charge_en_s = cout_gen_trajet_max
                End If
                link_2_suite(scenario_i, numero_de_row_ordre_du_link).priority = categorie_troncons(link_1_fixe(numero_de_row_ordre_du_link).row_category).priority

            Next numero_de_row_ordre_du_link
        Next scenario_i

        ' Only real links are decoded here. Connector access is set from the zones below.
        For scenario_i = 1 To nbre_de_scenarios
            For numero_de_row_ordre_du_link = 1 To row_max_des_links_hors_connecteurs
                ligne_en_cours = numero_de_row_ordre_du_link + 1
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    ' Access is rebuilt from the cell. All modes are closed first, then each
                    ' character is converted to a number and opens the mode with that number.
                    ' Example: "13" opens modes 1 and 3 and leaves mode 2 closed. An empty cell
                    ' leaves the link closed to every mode.
                    link_ouvert_au_sub_parent(scenario_i, numero_de_row_ordre_du_link, type_sub_parent_i) = False
                Next type_sub_parent_i

                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i))) Then

                    chaine_sub_modes_de_la_cellule = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, num_colonne_du_premier_reseau_dans_fichier_reseau - 1 + reseau_num(scenario_i))

                    For compteur = 0 To (chaine_sub_modes_de_la_cellule.Length - 1)
                        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                            If CInt(chaine_sub_modes_de_la_cellule(compteur).ToString) = type_sub_parent_i Then
                                link_ouvert_au_sub_parent(scenario_i, numero_de_row_ordre_du_link, type_sub_parent_i) = True
                            End If
                        Next type_sub_parent_i
                    Next compteur

                End If

                ' A link is open to VL/PL traffic when any opened sub-parent mode has parent_VL or
                ' parent_PL set in type_sub_parent_link_autorization_veh. This loop only ever sets
                ' the flag to True.
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If link_ouvert_au_sub_parent(scenario_i, numero_de_row_ordre_du_link, type_sub_parent_i) Then
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL Then
                            link_2_suite(scenario_i, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL Then
                            link_2_suite(scenario_i, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True
                        End If
                    End If
                Next type_sub_parent_i

            Next numero_de_row_ordre_du_link
        Next scenario_i


        ' Arbo slot 0 is spread again to every arbo slot, this time per scenario instead of from
        ' scenario 1.
        For row_link_i = 1 To row_max_link
            For scenario_i = 1 To nbre_de_scenarios
                For row_arbo_i = 0 To nombre_d_arbo
                    For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                        debits_mode_veh_output_link(type_sub_parent_i, scenario_i, row_arbo_i, row_link_i) = debits_mode_veh_output_link(type_sub_parent_i, scenario_i, 0, row_link_i)
                    Next type_sub_parent_i
                    debits_tv_link(scenario_i, row_arbo_i, row_link_i) = debits_tv_link(scenario_i, 0, row_link_i)
                    debits_uvp_link(scenario_i, row_arbo_i, row_link_i) = debits_uvp_link(scenario_i, 0, row_link_i)
                Next row_arbo_i
            Next scenario_i
        Next row_link_i

        ' The slots are cleared, then filled in link order with each row flagged est_arbo = 1, so
        ' row_link_de_l_arbo(k) is the k-th flagged link. Nothing is filled when arbo mode is 0.
        For row_arbo_i = 0 To nombre_d_arbo
            row_link_de_l_arbo(row_arbo_i) = 0
        Next row_arbo_i
        row_arbo_i = 0
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            For row_link_i = 1 To row_max_link
                If link_1_fixe(row_link_i).est_arbo = 1 Then
                    row_arbo_i = row_arbo_i + 1
                    row_link_de_l_arbo(row_arbo_i) = row_link_i
                End If
            Next row_link_i
        End If


        ' Each pass with row_arbo_i > 0 clears every est_arbo flag and sets only the link stored
        ' for that arbo. When the loops end, only the link in the last slot keeps est_arbo = 1.
        ' With nombre_d_arbo = 0 the flags stay as read.
        For row_arbo_i = 0 To nombre_d_arbo
            For scenario_i = 1 To nbre_de_scenarios
                For row_link_i = 1 To row_max_link
                    If row_arbo_i > 0 Then
                        link_1_fixe(row_link_i).est_arbo = 0
                        If (row_link_de_l_arbo(row_arbo_i) = row_link_i) Then link_1_fixe(row_link_i).est_arbo = 1
                    End If
                Next row_link_i
            Next scenario_i
        Next row_arbo_i

        '    =============================== noeuds
        ReDim est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(row_max_link, nbr_of_sub_parent_modes)
        ' The provisional end-node tables are indexed by real-link ID, which is why the maximum ID
        ' was raised to at least the link count. The coordinate and ID tables are indexed by node
        ' row up to nbre_max_de_noeuds.
        ReDim provisoire_row_noeud_depart_du_link_id_qgis(id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv)
        ReDim provisoire_row_noeud_arrivee_du_link_id_qgis(id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv)
        ReDim provisoire_row_noeud_x_qgis(nbre_max_de_noeuds)
        ReDim provisoire_row_noeud_y_qgis(nbre_max_de_noeuds)
        ReDim provisoire_row_noeud_id_noeud(nbre_max_de_noeuds)

        For id_qgis_link_i = 1 To id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv
            provisoire_row_noeud_depart_du_link_id_qgis(id_qgis_link_i) = 0
            provisoire_row_noeud_arrivee_du_link_id_qgis(id_qgis_link_i) = 0
        Next id_qgis_link_i

        For row_i_noeud = 1 To nbre_max_de_noeuds
            provisoire_row_noeud_x_qgis(row_i_noeud) = 0
            provisoire_row_noeud_y_qgis(row_i_noeud) = 0
            provisoire_row_noeud_id_noeud(row_i_noeud) = 0

        Next row_i_noeud


        'ligne 1 : connexion 0 Un flag indiquant si c'est bien un link WKT qui suit avec différemment "CONNECTORS" pour un connector
        'ligne 1 : connexion 1 Un flag indiquant si c'est bien un link WKT qui suit avec différemment "CONNECTORS" pour un connector
        'ligne 2 : noeud 1 Les coordonnées x et y d'un point WKT
        'ligne 2 : noeud 2 Les coordonnées x et y d'un point WKT
        'ligne 2 : noeud ... Les coordonnées x et y d'un point WKT


        '    lecture des links et remplissage d'une partie du tableau
        '*****************************************************************
        '*****************************************************************

        For row_i_noeud = 1 To row_max_zone
            ' Zones take node rows 1 to row_max_zone with their own IDs and coordinates. The
            ' searches for existing network nodes start at row_max_zone + 1, so a link end is
            ' never merged with a zone.
            provisoire_row_noeud_x_qgis(row_i_noeud) = zone(row_i_noeud).x_qgis
            provisoire_row_noeud_y_qgis(row_i_noeud) = zone(row_i_noeud).y_qgis
            provisoire_row_noeud_id_noeud(row_i_noeud) = zone(row_i_noeud).id_zone

        Next row_i_noeud

        ' Network nodes are appended after the zones. The first network node gets the largest zone
        ' ID plus 1 and the others count up by 1 from the ID in the previous row. For example, if
        ' the largest zone ID is 120, the first network node ID is 121.
        row_i_en_cours_noeud = row_max_zone + 0
        id_noeud = 0

        'ATTENTION NOUVELLE DIFFERENCE PAR RAPPORT A LA VERSION OPEN OFFICE SPEED LIMIT
        'ICI LE CONNECTOR N AVAIT PAS DE LINK ID MALGRE LA DEFINITION DE CES ROWS DANS LE FICHIER network_input.csv


        For row_link_i = 1 To row_max_des_links_hors_connecteurs  ' ============ on commence a la PREMIERE ROW qui suit 
            ligne_en_cours = row_link_i + 1
            ' Only rows with both a category and WKT become nodes. Connector rows lie beyond
            ' row_max_des_links_hors_connecteurs and are not visited.
            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_category)) AndAlso Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt))) Then

                coordonnees_du_troncon_en_cours_as_string = contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt)                  ' la chaine contenant les coord a couper en morceaux

                'triche car format specifique enregistre par GVSig
                coordonnees_du_troncon_en_cours_as_string = Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(coordonnees_du_troncon_en_cours_as_string)

                'enleve les decimales s'il y en a
                coordonnees_du_troncon_en_cours_as_string = Supprime_les_decimales_de_la_coordonnee_en_chaine(coordonnees_du_troncon_en_cours_as_string)

                'Pour un morceau de link, coordonnees_du_troncon_en_cours_as_string = "1321501.2 7364845.2,1321524.5 7364942.0,1321537.5 7365035.0,1321599.9 7364939.8,1321630.5 7364939.0,1321559.9 7364929.8,1321584.9 7364956.1,1321618.7 7364967.6"
                coord_du_link_X1 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(0, coordonnees_du_troncon_en_cours_as_string.IndexOf(Chr(32), 0)))
                ' X1 is the text before the first space, and the string is then cut after that
                ' space so the next token can be read as Y1. With decimals removed, coordinates
                ' are whole numbers, and end points are matched below by exact equality.
                coordonnees_du_troncon_en_cours_as_string = coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.IndexOf(Chr(32), 0) + 1)
                'coordonnees_du_troncon_en_cours_as_string = "7364845.2,1321524.5 7364942.0,1321537.5 7365035.0,1321599.9 7364939.8,1321630.5 7364939.0,1321559.9 7364929.8,1321584.9 7364956.1,1321618.7 7364967.6"

                coord_du_link_Y1 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(0, coordonnees_du_troncon_en_cours_as_string.IndexOf(Chr(32), 0)))
                coordonnees_du_troncon_en_cours_as_string = coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.IndexOf(Chr(32), 0) + 1)
                'coordonnees_du_troncon_en_cours_as_string = "1321524.5 7364942.0,1321537.5 7365035.0,1321599.9 7364939.8,1321630.5 7364939.0,1321559.9 7364929.8,1321584.9 7364956.1,1321618.7 7364967.6"

                coord_du_link_Y2 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.LastIndexOf(Chr(32)) + 1))
                ' Y2 is the text after the last space and is then cut off, leaving X2 as the last
                ' token of what remains. When only a short remainder is left, it is converted
                ' whole as X2 without searching for another space.
                coordonnees_du_troncon_en_cours_as_string = coordonnees_du_troncon_en_cours_as_string.Substring(0, coordonnees_du_troncon_en_cours_as_string.LastIndexOf(Chr(32)))
                'coordonnees_du_troncon_en_cours_as_string = "1321524.5 7364942.0,1321537.5 7365035.0,1321599.9 7364939.8,1321630.5 7364939.0,1321559.9 7364929.8,1321584.9 7364956.1,1321618.7 7364967.6"


                If coordonnees_du_troncon_en_cours_as_string.Length > 12 Then

                    '1321524.5 7364942.0,1321537.5 7365035.0,1321599.9 7364939.8,1321630.5 7364939.0,1321559.9 7364929.8,1321584.9 7364956.1,1321618.7 7364967.6
                    coord_du_link_X2 = CInt(coordonnees_du_troncon_en_cours_as_string.Substring(coordonnees_du_troncon_en_cours_as_string.LastIndexOf(Chr(32)) + 1))
                Else
                    '1657621.78 7398815.33,1657684.29 7398860.0
                    coord_du_link_X2 = CInt(coordonnees_du_troncon_en_cours_as_string)
                End If

                ' The first link always creates its start node. It creates an end node only when
                ' its two ends differ, so a closed first link arrives at its start node.
                If row_link_i = 1 Then
                    row_i_en_cours_noeud = row_i_en_cours_noeud + 1
                    provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X1
                    provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y1

                    provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = id_max_zone + 1
                    ' The lookup is keyed by the link's ID, not its row. Two links sharing an ID
                    ' write to the same slot, and the later one wins.
                    provisoire_row_noeud_depart_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud

                    '  pas de doublon si A=B et C=D
                    If coord_du_link_X1 <> coord_du_link_X2 Or coord_du_link_Y1 <> coord_du_link_Y2 Then
                        row_i_en_cours_noeud = row_i_en_cours_noeud + 1
                        provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X2
                        provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y2

                        provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                        provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud

                    Else
                        provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                    End If

                End If

                If row_link_i > 1 Then
                    nouveau_noeud_a_creer = True
                    ' The search covers every network node created so far and does not stop at the
                    ' first match. Each search is linear, so node building grows with the product
                    ' of links and nodes.
                    For row_i_noeud = (row_max_zone + 1) To row_i_en_cours_noeud
                        If (coord_du_link_X1 = provisoire_row_noeud_x_qgis(row_i_noeud) And coord_du_link_Y1 = provisoire_row_noeud_y_qgis(row_i_noeud)) Then
                            nouveau_noeud_a_creer = False
                            provisoire_row_noeud_depart_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_noeud
                        End If
                    Next row_i_noeud

                    ' No network node has these coordinates, so a new row is added with the
                    ' previous row's ID plus 1, and the link's start points to it.
                    If nouveau_noeud_a_creer = True Then

                        row_i_en_cours_noeud = row_i_en_cours_noeud + 1
                        provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X1
                        provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y1

                        provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                        provisoire_row_noeud_depart_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                    End If


                    ' The end point is searched after the start may have been added. A closed link
                    ' whose ends coincide therefore finds the node just created and starts and
                    ' ends at the same node.
                    nouveau_noeud_a_creer = True
                    For row_i_noeud = row_max_zone + 1 To row_i_en_cours_noeud
                        If (coord_du_link_X2 = provisoire_row_noeud_x_qgis(row_i_noeud) And coord_du_link_Y2 = provisoire_row_noeud_y_qgis(row_i_noeud)) Then
                            nouveau_noeud_a_creer = False
                            provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_noeud
                        End If
                    Next row_i_noeud

                    If nouveau_noeud_a_creer = True Then
                        row_i_en_cours_noeud = row_i_en_cours_noeud + 1
                        provisoire_row_noeud_x_qgis(row_i_en_cours_noeud) = coord_du_link_X2
                        provisoire_row_noeud_y_qgis(row_i_en_cours_noeud) = coord_du_link_Y2
                        provisoire_row_noeud_id_noeud(row_i_en_cours_noeud) = provisoire_row_noeud_id_noeud(row_i_en_cours_noeud - 1) + 1
                        provisoire_row_noeud_arrivee_du_link_id_qgis(link_1_fixe(row_link_i).id_qgis_link) = row_i_en_cours_noeud
                    End If

                End If

            End If ' le link est WKT ou connecteur

        Next row_link_i

        ' The last node row used gives the node count, zones included.
        row_max_noeud = row_i_en_cours_noeud

        ReDim noeud(row_max_noeud)

        ReDim potentiel_du_row_noeud_depuis_O(row_max_noeud, nbr_of_sub_parent_modes)
        ReDim noeud_a_deja_ete_atteint(row_max_noeud)
        ReDim noeud_deja_atteint(row_max_noeud)
        ReDim cout_tps_pour_isochrone_atteinte_du_row_noeud(row_max_noeud)
        ReDim charge_row_noeud(row_max_noeud, nbre_de_scenarios)
        ReDim noeud_row_xx_atteint(row_max_noeud)
        ' These two tables are indexed by link ID and sized up to the largest connector ID,
        ' because connector ends are written into them in the zone loop.
        ReDim noeud_row_depart_du_id_link(id_qgis_max_des_links_avec_les_connecteurs)
        ReDim noeud_row_arrivee_du_id_link(id_qgis_max_des_links_avec_les_connecteurs)
        ReDim noeud_est_correspondance_VP_TC_ou_TC_VP(row_max_noeud, nbre_de_scenarios)
        ReDim noeud_est_correspondance_TC_TC(row_max_noeud, nbre_de_scenarios)

        ' ReDim already supplies default values. This loop sets the same neutral values explicitly
        ' for rows 1 upward, while row 0 keeps only its defaults, with ID and coordinates of 0.
        For row_i_noeud = 1 To row_max_noeud
            noeud(row_i_noeud).noeud_existe = False
            noeud(row_i_noeud).wkt_noeud = ""
            noeud(row_i_noeud).id_noeud = 0
            noeud(row_i_noeud).x_qgis = 0
            noeud(row_i_noeud).y_qgis = 0
            noeud(row_i_noeud).x_pour_affichage = 0
            noeud(row_i_noeud).y_pour_affichage = 0

            noeud(row_i_noeud).est_une_zone = False
            noeud(row_i_noeud).row_zone = 0
            noeud(row_i_noeud).id_zone = 0

            noeud(row_i_noeud).type_intersection = ""

            noeud(row_i_noeud).de_construction = False
            noeud(row_i_noeud).est_impasse = False
            noeud(row_i_noeud).nbre_de_troncons = 0
        Next row_i_noeud

        For id_qgis_link_i = 1 To id_qgis_max_des_links_avec_les_connecteurs
            noeud_row_depart_du_id_link(id_qgis_link_i) = 0
            noeud_row_arrivee_du_id_link(id_qgis_link_i) = 0
        Next id_qgis_link_i

        For row_i_noeud = 1 To row_max_noeud
            For j = 1 To nbre_de_scenarios
                charge_row_noeud(row_i_noeud, j) = 0
            Next j
        Next row_i_noeud


        For row_i_noeud = 1 To row_max_noeud
            For scenario_i = 1 To nbre_de_scenarios
                noeud_est_correspondance_VP_TC_ou_TC_VP(row_i_noeud, scenario_i) = False
                noeud_est_correspondance_TC_TC(row_i_noeud, scenario_i) = False
            Next scenario_i
        Next row_i_noeud

        ' Network nodes get the coordinates and IDs found above. Zone nodes are filled separately
        ' below.
        For row_i_noeud = row_max_zone + 1 To row_max_noeud
            noeud(row_i_noeud).id_noeud = provisoire_row_noeud_id_noeud(row_i_noeud)
            noeud(row_i_noeud).noeud_existe = True
            noeud(row_i_noeud).x_qgis = provisoire_row_noeud_x_qgis(row_i_noeud)
            noeud(row_i_noeud).y_qgis = provisoire_row_noeud_y_qgis(row_i_noeud)
            noeud(row_i_noeud).est_une_zone = False
            noeud(row_i_noeud).id_zone = 0
            noeud(row_i_noeud).row_zone = 0
        Next row_i_noeud

        ' Only real-link IDs are taken from the provisional tables. Connector IDs are filled in
        ' the zone loop further down.
        For id_qgis_link_i = 1 To id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv
            noeud_row_depart_du_id_link(id_qgis_link_i) = provisoire_row_noeud_depart_du_link_id_qgis(id_qgis_link_i)
            noeud_row_arrivee_du_id_link(id_qgis_link_i) = provisoire_row_noeud_arrivee_du_link_id_qgis(id_qgis_link_i)
        Next id_qgis_link_i

        For row_i_noeud = 1 To row_max_zone
            noeud(row_i_noeud).id_noeud = zone(row_i_noeud).id_zone
            noeud(row_i_noeud).noeud_existe = True
            noeud(row_i_noeud).x_qgis = zone(row_i_noeud).x_qgis
            noeud(row_i_noeud).y_qgis = zone(row_i_noeud).y_qgis
            noeud(row_i_noeud).est_une_zone = True
            ' remplissage des zones dans le noeud
            noeud(row_i_noeud).id_zone = noeud_id_de_la_zone_row_zone(row_i_noeud)
            noeud(row_i_noeud).row_zone = row_i_noeud

        Next row_i_noeud


        ' Connector IDs and rows are generated again in the order the rows were written, so zone z
        ' owns link rows row_max_des_links_hors_connecteurs + 2z - 1 and + 2z. Example: with a
        ' largest real ID of 350, zone 1 gets IDs 351 and 352 and zone 2 gets 353 and 354.
        id_qgis_du_link_en_cours = id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv
        row_troncon_en_cours = row_max_des_links_hors_connecteurs

        For row_i_zone = 1 To row_max_zone

            ligne_en_cours = row_max_des_links_hors_connecteurs + 2 * row_i_zone
            id_qgis_du_link_en_cours = id_qgis_du_link_en_cours + 1

            row_troncon_en_cours = row_troncon_en_cours + 1

            ' The first connector runs from the zone point to the network node nearest that zone,
            ' so it needs the node rows built above. The same WKT is written both to the table and
            ' to the link record.
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt) = "MULTILINESTRING (" & "(" & CStr(zone(row_i_zone).x_qgis) & " " & Str(zone(row_i_zone).y_qgis) & "," & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis) & " " & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis) & "))"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis) = CStr(id_qgis_du_link_en_cours)

            link_1_fixe(row_troncon_en_cours).link_wkt_troncon_str = "MULTILINESTRING (" & "(" & CStr(zone(row_i_zone).x_qgis) & " " & Str(zone(row_i_zone).y_qgis) & "," & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis) & " " & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis) & "))"

            link_1_fixe(row_troncon_en_cours).connecte_une_zone = True
            link_1_fixe(row_troncon_en_cours).id_zone_connectee = zone(row_i_zone).id_zone
            link_1_fixe(row_troncon_en_cours).row_zone_connectee = row_i_zone

            ' The start node row is the zone's own row and the end is the nearest network node.
            ' The second connector below reverses the two.
            noeud_row_depart_du_id_link(id_qgis_du_link_en_cours) = row_i_zone
            noeud_row_arrivee_du_id_link(id_qgis_du_link_en_cours) = Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)
            For scenario_i = 1 To nbre_de_scenarios
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    ' Connector access comes from the zone's per-scenario mode flags and VL/PL
                    ' flag, not from the network columns written earlier, because the decoding
                    ' loop stopped at the last real link.
                    link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) = zone_ouverte_au_mode(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee, type_sub_parent_i)
                Next type_sub_parent_i
                link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee)

            Next scenario_i

            ligne_en_cours = row_max_des_links_hors_connecteurs + 2 * row_i_zone + 1
            id_qgis_du_link_en_cours = id_qgis_du_link_en_cours + 1

            row_troncon_en_cours = row_troncon_en_cours + 1
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_reseau_wkt) = "MULTILINESTRING (" & "(" & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis) & " " & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis) & "," & CStr(zone(row_i_zone).x_qgis) & " " & CStr(zone(row_i_zone).y_qgis) & "))"
            contenu_du_fichier_txt_csv_en_tableau(ligne_en_cours, col_id_QGis) = CStr(id_qgis_du_link_en_cours)

            link_1_fixe(row_troncon_en_cours).link_wkt_troncon_str = "MULTILINESTRING (" & "(" & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).x_qgis) & " " & CStr(noeud(Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)).y_qgis) & "," & CStr(zone(row_i_zone).x_qgis) & " " & CStr(zone(row_i_zone).y_qgis) & "))"

            link_1_fixe(row_troncon_en_cours).connecte_une_zone = True
            link_1_fixe(row_troncon_en_cours).id_zone_connectee = zone(row_i_zone).id_zone
            link_1_fixe(row_troncon_en_cours).row_zone_connectee = row_i_zone

            noeud_row_depart_du_id_link(id_qgis_du_link_en_cours) = Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(row_i_zone)
            noeud_row_arrivee_du_id_link(id_qgis_du_link_en_cours) = row_i_zone

            For scenario_i = 1 To nbre_de_scenarios
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    link_ouvert_au_sub_parent(scenario_i, row_troncon_en_cours, type_sub_parent_i) = zone_ouverte_au_mode(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee, type_sub_parent_i)
                Next type_sub_parent_i
                link_2_suite(scenario_i, row_troncon_en_cours).est_ouvert_a_la_circulation_des_veh_VL_PL = zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(scenario_i, link_1_fixe(row_troncon_en_cours).row_zone_connectee)

            Next scenario_i
        Next row_i_zone

        ' Each interchange pole marks its nearest network node for each scenario. Poles that share
        ' a nearest node overwrite one another, and the last one read wins.
        For row_i_pole_correspondance = 1 To row_max_pole_correspondance
            For scenario_i = 1 To nbre_de_scenarios
                noeud_est_correspondance_VP_TC_ou_TC_VP(Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance(row_i_pole_correspondance), scenario_i) = point_de_correspondance_a_utiliser_dans_scenario(row_i_pole_correspondance, scenario_i)
            Next scenario_i
        Next row_i_pole_correspondance


        ' The largest node ID over zones and network nodes sets the size of the tables indexed by
        ' node ID.
        num_id_noeud_max = 0
        For row_i_noeud = 1 To row_max_noeud
            If num_id_noeud_max < noeud(row_i_noeud).id_noeud Then num_id_noeud_max = noeud(row_i_noeud).id_noeud
        Next row_i_noeud

        ReDim nombre_de_branches_du_carrefour(num_id_noeud_max, nbre_de_scenarios)

        ReDim row_noeud_du_id_noeud(num_id_noeud_max)
        ReDim noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(num_id_noeud_max)

        For id = 1 To num_id_noeud_max
            row_noeud_du_id_noeud(id) = 0
        Next id

        ' Each node ID maps to its row. If two rows share an ID, the later row overwrites the
        ' earlier one.
        For row_i_noeud = 1 To row_max_noeud
            row_noeud_du_id_noeud(noeud(row_i_noeud).id_noeud) = row_i_noeud
        Next row_i_noeud


        ReDim noeud_id_depart_du_row_link(row_max_link)
        ReDim noeud_id_arrivee_du_row_link(row_max_link)
        ReDim noeud_row_depart_du_row_link(row_max_link)
        ReDim noeud_row_arrivee_du_row_link(row_max_link)

        For row_link_i = 1 To row_max_link
            noeud_id_depart_du_row_link(row_link_i) = 0
            noeud_id_arrivee_du_row_link(row_link_i) = 0

            noeud_row_depart_du_row_link(row_link_i) = 0
            noeud_row_arrivee_du_row_link(row_link_i) = 0
        Next row_link_i

        For row_link_i = 1 To row_max_link
            ' A link end that never received a node maps to node row 0. The checks below report
            ' such links but do not reject them.
            noeud_id_depart_du_row_link(row_link_i) = noeud(noeud_row_depart_du_id_link(link_1_fixe(row_link_i).id_qgis_link)).id_noeud
            noeud_id_arrivee_du_row_link(row_link_i) = noeud(noeud_row_arrivee_du_id_link(link_1_fixe(row_link_i).id_qgis_link)).id_noeud
            '**************************
            noeud_row_depart_du_row_link(row_link_i) = noeud_row_depart_du_id_link(link_1_fixe(row_link_i).id_qgis_link)
            noeud_row_arrivee_du_row_link(row_link_i) = noeud_row_arrivee_du_id_link(link_1_fixe(row_link_i).id_qgis_link)
        Next row_link_i


        'on remplit le tableau des coordonnees X,Y du debut et fin des links
        For row_link_i = 1 To row_max_link
            ' End coordinates are read through the node rows, so a link with an unmapped end takes
            ' row 0's default coordinates of 0.
            link_1_fixe(row_link_i).noeud_debut_X = noeud(noeud_row_depart_du_row_link(row_link_i)).x_qgis
            link_1_fixe(row_link_i).noeud_debut_Y = noeud(noeud_row_depart_du_row_link(row_link_i)).y_qgis
            link_1_fixe(row_link_i).noeud_fin_X = noeud(noeud_row_arrivee_du_row_link(row_link_i)).x_qgis
            link_1_fixe(row_link_i).noeud_fin_Y = noeud(noeud_row_arrivee_du_row_link(row_link_i)).y_qgis
        Next row_link_i


        ' Unmapped ends are only logged. The start test uses the node ID and the end test uses the
        ' node row.
        For row_link_i = 1 To row_max_link
            If noeud_id_depart_du_row_link(row_link_i) = 0 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "noeud_id_depart_du_row_link(" & CStr(row_link_i) & ") = 0")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - depart id_row_qgis_link : " & CStr(link_1_fixe(row_link_i).id_qgis_link))

            End If
            If noeud_row_arrivee_du_row_link(row_link_i) = 0 Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "noeud_row_arrivee_du_row_link(" & CStr(row_link_i) & ") = 0")
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - arrivee id_row_qgis_link : " & CStr(link_1_fixe(row_link_i).id_qgis_link))

            End If
        Next row_link_i

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " ------------- NODES ------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Number of nodes in the network (Links ends - Without zones) : " & CStr(row_max_noeud - row_max_zone) & " (autorised : " & CStr(nbre_max_de_noeuds) & ")")

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " - Id node max : " & CStr(num_id_noeud_max) & " (autorised : " & CStr(num_id_noeud_max_limite) & ")")

        ' Display coordinates are computed only here, after every node row has its map
        ' coordinates.
        Calcul_coordonnees_des_noeuds_pour_affichage_svg()

        For row_link_i = 1 To row_max_link
            link_1_fixe(row_link_i).longueur_a_vol_d_oiseau_en_m = Fonction_distance_en_m_entre_deux_row_noeuds(noeud_row_depart_du_row_link(row_link_i), noeud_row_arrivee_du_row_link(row_link_i))
            ' A link without a valid length cell takes the corrected straight-line length, and its
            ' free-flow time follows from it as for the other links.
            If link_1_fixe(row_link_i).longueur_reelle_en_m = 0 Then
                ' Example: a straight-line length of 250 m with a correction coefficient of 1.2
                ' gives 300 m. At 12.5 m/s that is 24 s, raised to the minimum if smaller, and
                ' every scenario's loaded time takes the new value.
                link_1_fixe(row_link_i).longueur_reelle_en_m = CInt(coeff_correcteur_longueur_link_a_vol_d_oiseau * link_1_fixe(row_link_i).longueur_a_vol_d_oiseau_en_m)
                If link_1_fixe(row_link_i).vitesse_en_ms_a_vide > 0 Then
                    link_1_fixe(row_link_i).tps_s_parcours_a_vide = Math.Max(link_1_fixe(row_link_i).longueur_reelle_en_m / link_1_fixe(row_link_i).vitesse_en_ms_a_vide, tps_en_s_de_parcours_min_d_un_troncon_a_vide)
                    For scenario_i = 1 To nbre_de_scenarios
                        link_2_suite(scenario_i, row_link_i).tps_parcours_en_charge_en_s = link_1_fixe(row_link_i).tps_s_parcours_a_vide
                    Next scenario_i
                End If
            End If
        Next row_link_i

        'donc on ne verifie pas si les links seraient connectes par un proc generique
        For row_link_i = 1 To row_max_link
            ' Every link start is compared with every link end, so this check grows with the
            ' square of row_max_link.
            For row_link_k = 1 To row_max_link
                ' il faut tester que le noeud de k est different de celui ou on est car il sera a la distance 0 et donc trop petit forcement
                If noeud_row_depart_du_row_link(row_link_i) <> noeud_row_arrivee_du_row_link(row_link_k) Then
                    pipotage_double_1 = noeud(noeud_row_arrivee_du_row_link(row_link_k)).x_qgis - noeud(noeud_row_depart_du_row_link(row_link_i)).x_qgis
                    pipotage_double_1 = pipotage_double_1 * pipotage_double_1
                    pipotage_double_2 = noeud(noeud_row_arrivee_du_row_link(row_link_k)).y_qgis - noeud(noeud_row_depart_du_row_link(row_link_i)).y_qgis
                    pipotage_double_2 = pipotage_double_2 * pipotage_double_2
                    pipotage_double_4 = pipotage_double_1 + pipotage_double_2
                    pipotage_double_4 = Math.Sqrt(pipotage_double_4)

                    ' Only a gap above 0 and below distance_min_entre_2_noeuds_en_metre is logged.
                    ' Example: a start at (1000, 2000) and an end at (1003, 2004) are 5 m apart
                    ' and are reported when the minimum exceeds 5.
                    If pipotage_double_4 > 0 And pipotage_double_4 < distance_min_entre_2_noeuds_en_metre Then
                        ' ATTENTION il peut y avoir un pb car on ne verifie pas le depart/depart
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "WARNING - Links ends not connected - Less than " & CStr(distance_min_entre_2_noeuds_en_metre) & " meters gap - Links row  " & CStr(link_1_fixe(row_link_i).id_qgis_link) & " and " & CStr(link_1_fixe(row_link_k).id_qgis_link))

                    End If
                End If
            Next row_link_k
        Next row_link_i


        ' ETAPE 2 on recale les arbos en fonction des calages
        ' car on a pas besoin de tous les segments de links

        ' ETAPE 1 on etablit le longueur reelle uniquement utile pour faire une egalite entre les arbos
        nombre_de_points_de_calage = 0
        ' Calibration links are those whose scenario 1 comptages_a_utiliser is positive. They are
        ' counted first and then listed in link order, so the array is sized exactly. Without
        ' recalage it has only slot 0.
        nombre_total_de_points_de_calage = 0

        If avec_recalage Then
            nombre_total_de_points_de_calage = 0
            For row_link_i = 1 To row_max_link
                If link_2_suite(1, row_link_i).comptages_a_utiliser > 0 Then
                    nombre_total_de_points_de_calage = nombre_total_de_points_de_calage + 1
                End If
            Next row_link_i
            ReDim row_link_du_point_de_calage(nombre_total_de_points_de_calage)
            row_link_de_calage = 0
            For row_link_i = 1 To row_max_link
                If link_2_suite(1, row_link_i).comptages_a_utiliser > 0 Then
                    row_link_de_calage = row_link_de_calage + 1
                    row_link_du_point_de_calage(row_link_de_calage) = row_link_i
                End If
            Next row_link_i
        Else
            ReDim row_link_du_point_de_calage(0)
        End If

        ' The provisional node tables are shrunk to a single slot once their contents have been
        ' moved into noeud and the per-ID tables.
        ReDim provisoire_row_noeud_depart_du_link_id_qgis(0)
        ReDim provisoire_row_noeud_arrivee_du_link_id_qgis(0)
        ReDim provisoire_row_noeud_x_qgis(0)
        ReDim provisoire_row_noeud_y_qgis(0)
        ReDim provisoire_row_noeud_id_noeud(0)

    End Sub
End Class
