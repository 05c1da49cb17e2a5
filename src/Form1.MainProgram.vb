' Runs one complete execution of the program: it resets the log text, starts a timer, loads
' configuration tables and network inputs, prepares derived network data, then calculates every
' scenario in turn before writing SVG drawings, QGIS CSV files and a log. The called routines
' share no arguments and work through form-level fields such as column_folder_text,
' nbre_de_scenarios, scenario_i, Numero_du_run_as_str, the date strings and the folder paths, so
' the order of calls carries the logic. Folder and file names can only be built after the CSV
' tables that fill column_folder_text are loaded. The output passes run after the calculation loop
' and read what it left behind. Six Timer readings split the runtime into loading, preparation,
' calculation, SVG and QGIS phases.
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes no arguments and returns nothing. Each stage reads fields written by earlier stages,
    ''' so moving a call earlier can leave it reading empty or stale values.
    ''' </summary>
    Public Sub Programme_principal()
        ' c'est ici que demarre le programme ....

        texte_complet_de_la_fenetre_verbose = ""
        texte_complet_du_fichier_log_str = ""
        ' The output roots built further down start from dossier_parent_identifie, so the model
        ' directory is identified before any path is composed.
        Recupere_automatiquement_le_repertoire_de_la_modelisation()
        ' Timer gives seconds since midnight as a Double. This reading is the reference for the
        ' final report: a start at 36000.4 and a QGIS end at 36125.9 print Math.Round(125.5) = 126
        ' seconds.
        la_date_epoch_1_depart_programme = Timer 'démarre le chrono en seconde

        ' The version string has to be fetched before the log line that prints it.
        Call Recupere_la_version_du_programme()
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Program version : " + version_du_programme_as_str)

        ' The directory check runs before the run number and date are taken, so both are produced
        ' only once the program's location has been checked.
        Call Verifie_que_le_prog_est_dans_le_bon_directory()
        'ATTENTION NE PAS METTRE DE Affichage_verbose_log_fenetre_log_retour_ligne ENTRE LES 2 FONCTIONS CI DESSOUS !!!
        Call Numero_du_run()
        ' The run number and the date strings appear in the banner below and in every output
        ' folder and file name, so both are needed before any of those names is built.
        Call Recupere_la_date_actuelle()

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Run number " & Numero_du_run_as_str & " du " & date_nom_fichier_avec_les_minutes)
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")


        ' The CSV loaders run before any path is composed, because folder and file names are
        ' picked out of column_folder_text by index. For example, the network data folder is entry
        ' 3 followed by a backslash.
        Call Charge_les_messages_csv()
        Call Charge_les_noms_lang_des_repertoires_csv()
        ' Calculation and scenario parameters are read here. Fields used later, such as
        ' nbre_de_scenarios, avec_recalage, creer_les_fichiers_arbo_0_1_2 and
        ' choix_nombre_d_iterations, are only read after these loaders have run.
        Call Charge_les_parametres_de_calcul_du_prog_csv()
        Call Charge_les_autres_parametres_du_prog_csv()
        Call Charge_les_parametres_des_scenarios_csv()
        Call Charge_les_parent_types_des_veh_csv() 'utilise par les fonctions Charge_les_types_trips_veh_csv et Charge_les_sub_parent_types_link_autorization_des_veh_csv
        Call Charge_les_sub_parent_types_link_autorization_des_veh_csv()
        Call Charge_les_types_trips_veh_csv()

        ' A trailing backslash is appended so that file names can be concatenated straight onto
        ' these folder paths.
        repertoire_donnees_reseau_csv = column_folder_text(3) & "\"
        repertoire_donnees_matrices_csv = column_folder_text(7) & "\"

        file_name_text_run = column_folder_text(36)
        ' QGIS output root. With parent P, entry 10 = A, entry 36 = R, run 12 and period H, it
        ' becomes P\_A\R_12_H_ followed by the date string without hours. The period string must
        ' already hold a value at this point.
        dossier_racine_output_result_qgis = dossier_parent_identifie & "\_" & column_folder_text(10) & "\" & file_name_text_run & "_" & Numero_du_run_as_str & "_" & periode_hpm_hps_jo_as_string & "_" & date_nom_fichier_sans_les_heures
        ' SVG output root. Unlike the QGIS root, it puts the period before the run number and ends
        ' with the date string that includes minutes.
        dossier_reseau_output_svg = dossier_parent_identifie & "\_" & column_folder_text(11) & "\" & column_folder_text(39) & "_" & periode_hpm_hps_jo_as_string & "_" & Numero_du_run_as_str & "_" & date_nom_fichier_avec_les_minutes
        ' The arbo SVG folder is nested inside the SVG root, so it depends on that root being
        ' built first.
        dossier_reseau_output_arbos_svg = dossier_reseau_output_svg & "\" & column_folder_text(40)
        prefixe_fichier_resultat_as_string = column_folder_text(42)

        ' These name fragments come from column_folder_text once and are reused in every
        ' per-scenario file name in all three scenario loops.
        file_name_text_scen = column_folder_text(43)
        file_name_text_res = column_folder_text(44)
        file_name_text_mat = column_folder_text(45)
        file_name_text_arbos = column_folder_text(29)
        file_name_text_zones = column_folder_text(46)
        file_name_text_columns = column_folder_text(48)

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        ' nbre_de_scenarios sets the upper bound of all three scenario loops below; at 0, none of
        ' them runs.
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of scenario(s) :                " & nbre_de_scenarios)

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        ' Only the value 2 prints the warning, and 1 the arbo of the flagged links. The arbo
        ' outputs further down are produced whenever the value is above 0.
        If creer_les_fichiers_arbo_0_1_2 = 2 Then
            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                           <<  WARNING ! All arbo  >>")
        ElseIf creer_les_fichiers_arbo_0_1_2 = 1 Then
            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                              << with arbo >>")
        Else
            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "                              << without arbo >>")
        End If

        ' The link categories are loaded on their own, before the network group, and the shared
        ' CSV string table is freed between the two batches.
        Call Charge_le_fichier_categories_troncons()

        ' Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv is called after the categories
        ' file and again after the network files, between batches of CSV loading.
        Call Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv()

        ' Zones, transfer nodes and links are loaded in this order. The per-node link counts and
        ' the network extent are computed only after the link loader, since they come after it in
        ' the sequence.
        Call Charge_le_fichier_zones_noeuds()
        Call Charge_le_fichier_noeuds_de_correspondance()
        Call Charge_le_fichier_troncons()
        Call Nombre_de_troncons_vers_et_depuis_noeuds()
        Call Calcul_de_la_dimension_brute_du_reseau()
        Call Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv()

        ' Second reading: everything up to here counts as data loading in the final report.
        la_date_epoch_2_fin_chargement_des_donnees = Timer

        ' Preparation stage. Missing link parameters are checked first, then zone connectors are
        ' derived, and only after that are the matrix and flow correction arrays sized, with zones
        ' and links already in memory.
        Call Verifications_des_valeurs_des_parametres_troncons_manquants()
        Call Calcul_troncon_connecteur_des_zones()
        Call Redim_des_matrices()
        ' The flow correction arrays are sized once here and set back to zero at the start of each
        ' scenario in the loop below.
        Call Redim_redressement_flux()

        ' The construction nodes are identified and the link angles computed once, before any
        ' scenario runs, so every scenario reuses the same network geometry.
        Call Identifie_les_noeuds_de_construction()
        Call Calcul_angle_absolu_en_degre_des_links()

        ' Third reading: the time between the second and third readings is reported as checking
        ' and building.
        la_date_epoch_3_fin_preparation_des_donnees = Timer
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        ' The calibrated matrices folder is created only when avec_recalage is True. The same flag
        ' decides whether Proc_de_recalage runs at the end of each scenario.
        If avec_recalage = True Then
            Call Cree_dossier_des_matrices_calees()
        End If

        'c'est pour éviter un gros de fichiers svg que le traitement des fichiers svg est mis en option, car sinon vue le nombre de fichiers sgv créés, Featuring Toolbox met 2 à 3 minutes à lancer un traitement
        If creer_tous_les_fichiers_svg_bool = True Then
            Call Cree_dossier_des_resultats_svg()
        End If
        ' The QGIS root is created in every run, whatever the SVG flag. The global results and
        ' matrix-columns subfolders are built from it next.
        Call Cree_dossier_des_resultats_qgis()
        dossier_qgis_resultats_globaux = dossier_racine_output_result_qgis & "\" & column_folder_text(15)
        Call Cree_directory_only_if_doesn_t_exist(dossier_qgis_resultats_globaux)
        ' The matrix-columns folder has to exist before the scenario loop, because each scenario
        ' writes its matrix column files there.
        dossier_qgis_9_matrices_columns = dossier_racine_output_result_qgis & "\" & column_folder_text(19)
        Call Cree_directory_only_if_doesn_t_exist(dossier_qgis_9_matrices_columns)

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "CALCULS ASSIGNATION")
        ' The parameter lines below go into the log so that each run's output records the settings
        ' it was calculated with.
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Time (sec) ponderation / dist (m) in generalised cost travel : " & coeff_tps_pour_cout_generalise_trajet)
        ' This is the only call here with the third flag False. Each follow-up call passes True,
        ' so the iteration count is printed on the same line: choice 3 prints "Method 3 (/5) (8
        ' iterations)". A value outside 1 to 5 adds nothing after the Method text.
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Method " & choix_nombre_d_iterations & " (/5)")
        If choix_nombre_d_iterations = 1 Then Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (1 iteration)")
        If choix_nombre_d_iterations = 2 Then Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (4 iterations)")
        If choix_nombre_d_iterations = 3 Then Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (8 iterations)")
        If choix_nombre_d_iterations = 4 Then Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (12 iterations)")
        If choix_nombre_d_iterations = 5 Then Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " (18 iterations)")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Block_de_flux_OD_min_a_affecter : " & block_de_flux_OD_min_a_affecter)


        ' Calculation loop. scenario_i is not declared in this method, so it is shared state, and
        ' the called routines index reseau_nom, nom_horizon_mat_as_string and similar arrays
        ' through it.
        For scenario_i = 1 To nbre_de_scenarios

            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "______________________________________________________")
            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "SCENARIO " & scenario_i & " : Network " & reseau_nom(scenario_i))

            ' Zeroing at the start of each scenario keeps flow corrections from one scenario out
            ' of the next.
            Call Remise_a_zero_redressement_flux()

            'cette fonction doit se trouver après Charge_le_fichier_troncons, afin de vérifier que tous les troncons du fichier trips_and_dist_and_perc.csv existent bien dans le fichier liens.csv
            Call Charge_les_matrices_du_scenario_i_en_cours()

            ' One column file is written per trips matrix slot, and only when that matrix exists
            ' for the current scenario. With prefix X, horizon H2, mode name VL, period P and
            ' columns text C, the file is X + H2_VL_P_C + the CSV extension.
            For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                If type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True Then
                    Call Fichier_qgis_par_scenario_matrices_colonne(dossier_qgis_9_matrices_columns & "\" & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_columns & extension_csv)
                End If
            Next


            ' The calculation steps follow the assignment in a fixed order. Rounding happens once,
            ' before travel times, node loads, SVG line widths and global indicators are derived,
            ' so all of these use the rounded flows.
            Call Calcul_affectation()

            Call Calcul_unique_arrondi_des_debits_affectes()

            Call Enregistrement_des_tps_de_parcours_en_charge()

            Call Mise_a_jour_charge_des_noeuds()

            ' The line-width base is computed for every scenario, even when SVG output is switched
            ' off.
            Call Calcul_base_largeur_traits_pour_svg()

            Call Calcul_indicateurs_globaux_base_a_corriger()

            'la fonction qui suit doit toujours se produire à la fin du calcul des indicateurs globaux
            If avec_recalage = True Then
                Call Proc_de_recalage()
            End If


        Next

        ' Fourth reading: the end of the scenario loop marks the end of calculation time.
        la_date_epoch_4_fin_des_calculs = Timer


        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        ' Drawing is a second pass over the scenarios and starts only after every scenario has
        ' been calculated.
        If creer_tous_les_fichiers_svg_bool = True Then
            For scenario_i = 1 To nbre_de_scenarios


                ' Shared prefix of the SVG names. For scenario 2 with result prefix F, texts S, R,
                ' M, network N2, horizon H2 and period P, it is Traf_F_S_2_R_N2_M_H2_P_.
                prefixe_1_fichiers_generaux_svg = "Traf" & "_" & prefixe_fichier_resultat_as_string & "_" & file_name_text_scen & "_" & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_"
                ' The base network drawings are produced once, named with scenario 1's prefix.
                If scenario_i = 1 Then

                    Call Dessin_du_reseau_fil_de_fer(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & column_folder_text(61) & extension_svg)

                    Call Dessin_du_reseau_avec_categories_des_noeuds_et_troncons_et_grille(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & column_folder_text(62) & extension_svg)

                    Call Dessin_du_reseau_avec_vitesses_a_vide_des_troncons(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & column_folder_text(64) & extension_svg)

                    Call Dessin_du_reseau_avec_categorie_des_troncons(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & column_folder_text(81) & extension_svg)

                    ' Drawings here and below use entries 1 and 2 of
                    ' type_sub_parent_link_autorization_veh for their names, so at least two
                    ' entries must be loaded.
                    Call Dessin_du_reseau_base_et_comptages(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(1).name_as_string & "_" & column_folder_text(74) & extension_svg)

                End If

                ' The load-dependent drawings are repeated for each scenario, each named with that
                ' scenario's prefix.
                Call Dessin_du_reseau_avec_vitesses_en_charge_des_troncons(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & column_folder_text(65) & extension_svg)
                Call Dessin_du_reseau_des_charges_et_cond_circ_uvp(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & column_folder_text(67) & extension_svg)
                Call Dessin_du_reseau_des_charges_et_cond_circ_tv(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(1).name_as_string & "_" & column_folder_text(67) & extension_svg)
                Call Dessin_du_reseau_des_charges_en_rouge(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & column_folder_text(71) & extension_svg)

                Call Dessin_des_charges_des_noeuds(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & column_folder_text(68) & extension_svg)
                If creer_les_fichiers_arbo_0_1_2 > 0 Then
                    ' The loop starts at 0, but row 0 is skipped, so arbo drawings cover rows 1 to
                    ' nombre_d_arbo. Each file name ends with the link taken from
                    ' row_link_de_l_arbo.
                    For row_arbo_i = 0 To nombre_d_arbo
                        If row_arbo_i > 0 Then
                            Call Dessin_du_reseau_et_de_l_arborescence(dossier_reseau_output_svg & "\" & file_name_text_arbos & "\" & "Traf" & "_" & prefixe_fichier_resultat_as_string & "_" & file_name_text_scen & "_" & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & column_folder_text(72) & "_" & row_link_de_l_arbo(row_arbo_i) & extension_svg, row_arbo_i)
                        End If
                    Next
                End If
                ' Difference drawings start at scenario 2, since scenario 1 has no earlier
                ' scenario in the run.
                If scenario_i > 1 Then
                    Call Dessin_du_reseau_diff_charges(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & column_folder_text(73) & extension_svg)
                    Call Dessin_des_delta_charges_des_noeuds(dossier_reseau_output_svg & "\" & prefixe_1_fichiers_generaux_svg & type_sub_parent_link_autorization_veh(2).name_as_string & "_" & column_folder_text(75) & extension_svg)
                End If
            Next
        End If

        ' This fifth reading is taken even when SVG output is off. In that case the SVG phase
        ' lasts almost nothing and is not printed.
        la_date_epoch_5_fin_creation_fichiers_svg = Timer

        ' FICHIERS QGIS

        ' PREPARATION CREATION DES DOSSIERS POUR QGIS
        dossier_qgis_3_troncons = dossier_racine_output_result_qgis & "\" & column_folder_text(16) & "_" & periode_hpm_hps_jo_as_string
        dossier_qgis_3_zones = dossier_racine_output_result_qgis & "\" & column_folder_text(17) & "_" & periode_hpm_hps_jo_as_string
        dossier_qgis_7_save_input = dossier_racine_output_result_qgis & "\" & column_folder_text(18)

        Call Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_troncons)
        Call Cree_directory_only_if_doesn_t_exist(dossier_qgis_3_zones)
        Call Cree_directory_only_if_doesn_t_exist(dossier_qgis_7_save_input)

        ' The same network writer is called three times. The names differ only by an optional
        ' leading entry: entry 32 followed by an underscore, or entry 33 with none.
        Call Fichier_qgis_reseau(dossier_qgis_7_save_input & "\" & file_name_reseau_csv & Numero_du_run_as_str & "_" & date_nom_fichier_sans_les_minutes & extension_csv)
        Call Fichier_qgis_reseau(dossier_qgis_7_save_input & "\" & column_folder_text(32) & "_" & file_name_reseau_csv & Numero_du_run_as_str & "_" & date_nom_fichier_sans_les_minutes & extension_csv)
        Call Fichier_qgis_reseau(dossier_qgis_7_save_input & "\" & column_folder_text(33) & file_name_reseau_csv & Numero_du_run_as_str & "_" & date_nom_fichier_sans_les_minutes & extension_csv)

        ' Per-mode network copies are written only for sub-parent modes flagged as used in the
        ' matrices.
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                Call Fichier_qgis_reseau_par_mode(dossier_qgis_7_save_input & "\" & column_folder_text(34) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_" & Numero_du_run_as_str & "_" & date_nom_fichier_sans_les_minutes & extension_csv)
            End If
        Next

        ' Run-wide result files go into the global folder. Their names carry the run number but no
        ' date or scenario.
        Call Fichier_txt_csv_resultats_generaux(dossier_qgis_resultats_globaux & "\" & column_folder_text(82) & "_" & file_name_text_run & "_" & Numero_du_run_as_str & extension_csv)
        Call Fichier_unique_csv_troncons_resultats_colonnes_debits_charge_tps_vitesses(dossier_qgis_resultats_globaux & "\" & column_folder_text(66) & "_" & file_name_text_run & "_" & Numero_du_run_as_str & extension_csv)
        Call Fichier_unique_noeuds_zones_csv_resultats_TV_colonnes_emis_attires_total_a_verifier(dossier_qgis_resultats_globaux & "\" & column_folder_text(83) & "_TV_" & file_name_text_run & "_" & Numero_du_run_as_str & extension_csv)

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Writing QGis files ...")

        ' Arbo folders are created only when arbo output is requested. Per-mode subfolders are
        ' made only for modes used in the matrices, the same modes written to in the scenario
        ' loop.
        If creer_les_fichiers_arbo_0_1_2 > 0 Then
            sous_dossier_6_arbo_generals_toutes = dossier_racine_output_result_qgis & "\" & column_folder_text(22)
            sous_dossier_5_arbo_troncons = dossier_racine_output_result_qgis & "\" & column_folder_text(23)
            sous_dossier_8_arbo_zones = dossier_racine_output_result_qgis & "\" & column_folder_text(24)

            Call Cree_directory_only_if_doesn_t_exist(sous_dossier_6_arbo_generals_toutes)
            Call Cree_directory_only_if_doesn_t_exist(sous_dossier_5_arbo_troncons)
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                    Call Cree_directory_only_if_doesn_t_exist(sous_dossier_5_arbo_troncons & "\" & column_folder_text(26) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string)
                    Call Cree_directory_only_if_doesn_t_exist(sous_dossier_8_arbo_zones)
                    Call Cree_directory_only_if_doesn_t_exist(sous_dossier_8_arbo_zones & "\" & column_folder_text(27) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string)
                End If
            Next
        End If

        ' The delta folder exists only when a comparison scenario number above 0 is set. The same
        ' test gates the delta files in the loop.
        If scenario_de_comparaison_pour_delta > 0 Then
            sous_dossier_4_troncons_delta = dossier_racine_output_result_qgis & "\" & column_folder_text(28)
            Call Cree_directory_only_if_doesn_t_exist(sous_dossier_4_troncons_delta)
        End If

        ' QGIS loop. The link prefix and the arbo prefix are built from the same parts, for
        ' example S2_R_N2_M_H2_P_ + run text + 12, with no underscore between scenario text and
        ' number. The zone prefix leaves out the network part.
        For scenario_i = 1 To nbre_de_scenarios
            prefixe_nom_fichier_troncons_csv_qgis = file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str
            prefixe_4_nom_fichier_arbo_pour_qgis = file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str
            prefixe_4_nom_fichier_noeuds_pour_qgis = file_name_text_zones & "_" & file_name_text_scen & scenario_i & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str

            ' The writer receives only a path, so the suffix (entry 54 or 53) is the only thing
            ' that differs between these two calls.
            Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(54) & extension_csv)
            Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(53) & extension_csv)

            ' Period choices 1 and 2 select entry 53 for the zoom file, and any other value
            ' selects entry 54. For example, choice 3 gives entry 54.
            If choix_periode_jour_as_byte = 1 Or choix_periode_jour_as_byte = 2 Then
                tv_ou_uvp = column_folder_text(53)
            Else
                tv_ou_uvp = column_folder_text(54)
            End If

            Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & tv_ou_uvp & "_zoom.csv")

            Call Fichier_qgis_par_scenario_csv_troncons_resultats_vitesses(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(100) & extension_csv)
            ' One class file per parent mode used in the matrices, named with "_class_" and the
            ' mode's name_x.
            For type_parent_mode_i = 1 To nbr_of_parent_type_modes
                If mode_parent_mode_utilise_dans_les_matrices(type_parent_mode_i) = True Then
                    Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_class_" & type_parent_mode(type_parent_mode_i).name_x & extension_csv)
                End If
            Next
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                    Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & extension_csv)
                End If
            Next
            Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_Taux_PL_fond.csv")
            Call Fichier_qgis_par_scenario_csv_troncons_resultats_TV_uvp_modes_VL_PL_charge_cond_circ(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_Taux_PL.csv")


            ' For each used sub-parent mode, three groups of arbo output are written: link arbo
            ' files for rows 1 to nombre_d_arbo, three files per existing zone, then five general
            ' tables.
            If creer_les_fichiers_arbo_0_1_2 > 0 Then
                For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                    If sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = True Then
                        For row_arbo_i = 0 To nombre_d_arbo
                            If row_arbo_i > 0 Then
                                ' Each link arbo file is named by the id_qgis_link of the link
                                ' that row_link_de_l_arbo gives for that row, and is placed in the
                                ' mode's subfolder under the link arbo folder.
                                Call Fichier_qgis_par_scenario_csv_troncons_arbo_TV_VL_PL_si_non_nul(sous_dossier_5_arbo_troncons & "\" & column_folder_text(23) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "\" & prefixe_4_nom_fichier_arbo_pour_qgis & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_" & column_folder_text(20) & "_" & link_1_fixe(row_link_de_l_arbo(row_arbo_i)).id_qgis_link & extension_csv, row_arbo_i, type_sub_parent_i)
                            End If
                        Next

                        ' Zones run from 1 to row_max_zone and are filtered by the existence flag.
                        ' The three files per zone differ by the last argument (1, 2 or 3), and
                        ' the first two also by entries 102 and 103 in the name.
                        For row_i_zone = 1 To row_max_zone
                            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_i_zone) = True Then
                                Call Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(sous_dossier_8_arbo_zones & "\" & column_folder_text(24) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "\" & prefixe_4_nom_fichier_arbo_pour_qgis & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_" & column_folder_text(24) & "_" & column_folder_text(102) & "_" & noeud_id_de_la_zone_row_zone(row_i_zone) & extension_csv, row_i_zone, type_sub_parent_i, 1)
                                Call Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(sous_dossier_8_arbo_zones & "\" & column_folder_text(24) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "\" & prefixe_4_nom_fichier_arbo_pour_qgis & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_" & column_folder_text(24) & "_" & column_folder_text(103) & "_" & noeud_id_de_la_zone_row_zone(row_i_zone) & extension_csv, row_i_zone, type_sub_parent_i, 2)
                                Call Fichier_qgis_par_scenario_csv_tableau_arbo_par_zone_TV_VL_PL_proc_lente(sous_dossier_8_arbo_zones & "\" & column_folder_text(24) & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "\" & prefixe_4_nom_fichier_arbo_pour_qgis & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_" & column_folder_text(24) & "_" & noeud_id_de_la_zone_row_zone(row_i_zone) & extension_csv, row_i_zone, type_sub_parent_i, 3)
                            End If
                        Next

                        If creer_les_fichiers_arbo_0_1_2 > 0 Then

                            ' The five general arbo tables per mode share one folder. Each name is
                            ' the full scenario prefix, the mode name and a fixed suffix.
                            Call Fichier_qgis_par_scenario_csv_matrice_symetrique_arbo_TV_VL_PL(sous_dossier_6_arbo_generals_toutes & "\" & file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_symetrical_matrix_of_arbos.csv", type_sub_parent_i)

                            Call Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_TV_VL_PL(sous_dossier_6_arbo_generals_toutes & "\" & file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_arbos_table.csv", type_sub_parent_i)

                            Call Fichier_qgis_par_scenario_csv_tableau_arbo_troncon_vers_zone_TV_VL_PL(sous_dossier_6_arbo_generals_toutes & "\" & file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_table_des_arbos_troncons_vers_zones.csv", type_sub_parent_i)

                            Call Fichier_qgis_par_scenario_csv_tableau_arbo_zone_vers_troncon_TV_VL_PL(sous_dossier_6_arbo_generals_toutes & "\" & file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_table_des_arbos_zones_vers_troncons.csv", type_sub_parent_i)

                            Call Fichier_qgis_par_scenario_csv_tableau_arbo_zone_TV_VL_PL(sous_dossier_6_arbo_generals_toutes & "\" & file_name_text_scen & scenario_i & "_" & file_name_text_res & "_" & reseau_nom(scenario_i) & "_" & file_name_text_mat & "_" & nom_horizon_mat_as_string(scenario_i) & "_" & periode_hpm_hps_jo_as_string & "_" & file_name_text_run & Numero_du_run_as_str & "_" & type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string & "_table_des_arbos_zones.csv", type_sub_parent_i)
                        End If
                    End If

                Next
            End If
            ' Delta files are written for every scenario except the comparison scenario. The four
            ' variants use entries 87 to 90, and each name carries entry 113, entry 43 and the
            ' comparison scenario number.
            If scenario_de_comparaison_pour_delta > 0 Then
                If scenario_i <> scenario_de_comparaison_pour_delta Then
                    Call Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(113) & "_" & column_folder_text(43) & scenario_de_comparaison_pour_delta & "_" & column_folder_text(87) & extension_csv)
                    Call Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(113) & "_" & column_folder_text(43) & scenario_de_comparaison_pour_delta & "_" & column_folder_text(88) & extension_csv)
                    Call Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(113) & "_" & column_folder_text(43) & scenario_de_comparaison_pour_delta & "_" & column_folder_text(89) & extension_csv)
                    Call Fichier_qgis_par_scenario_csv_troncons_resultats_colonnes_delta_charges_cond_circ(sous_dossier_4_troncons_delta & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(113) & "_" & column_folder_text(43) & scenario_de_comparaison_pour_delta & "_" & column_folder_text(90) & extension_csv)
                End If
            End If
            ' Count files are written only with scenario 1's prefix, as base, minus and plus
            ' variants.
            If scenario_i = 1 Then
                Call Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(92) & "_base.csv")
                Call Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(92) & "_minus.csv")
                Call Fichier_qgis_par_scenario_csv_troncons_comptages(dossier_qgis_3_troncons & "\" & prefixe_nom_fichier_troncons_csv_qgis & "_" & column_folder_text(92) & "_plus.csv")
            End If

            ' One zone file without a suffix, plus nine built from columns 54, 50 and
            ' 51, each crossed with columns 102, 103 and 104.
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(54) & "_" & column_folder_text(102) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(54) & "_" & column_folder_text(103) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(54) & "_" & column_folder_text(104) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(50) & "_" & column_folder_text(102) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(50) & "_" & column_folder_text(103) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(50) & "_" & column_folder_text(104) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(51) & "_" & column_folder_text(102) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(51) & "_" & column_folder_text(103) & extension_csv)
            Call Fichier_qgis_par_scenario_noeuds_zones_csv_resultats_colonnes_a_refaire_ne_marche_plus(dossier_qgis_3_zones & "\" & prefixe_4_nom_fichier_noeuds_pour_qgis & "_" & column_folder_text(51) & "_" & column_folder_text(104) & extension_csv)

        Next

        ' Sixth reading: the QGIS phase is measured from the fifth reading to here.
        la_date_epoch_6_fin_creation_fichiers_qgis = Timer
        ' FIN DES FICHIERS A DESTINATION DE QGIS

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")
        ' Each phase is the difference between two consecutive readings, rounded. Loading 10.2 s
        ' and preparation 3.6 s print 10 and 4.
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Total execution time (" & nbre_de_scenarios & " scenario(s)) : " & Math.Round(la_date_epoch_6_fin_creation_fichiers_qgis - la_date_epoch_1_depart_programme) & " second(s)")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Data loading : " & Math.Round(la_date_epoch_2_fin_chargement_des_donnees - la_date_epoch_1_depart_programme) & " second(s)")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Data checking and building : " & Math.Round(la_date_epoch_3_fin_preparation_des_donnees - la_date_epoch_2_fin_chargement_des_donnees) & " second(s)")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Calculation time : " & Math.Round(la_date_epoch_4_fin_des_calculs - la_date_epoch_3_fin_preparation_des_donnees) & " second(s)")
        If creer_tous_les_fichiers_svg_bool = True Then
            Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Writing .svg files : " & Math.Round(la_date_epoch_5_fin_creation_fichiers_svg - la_date_epoch_4_fin_des_calculs) & " second(s)")
        End If
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "    Writing QGIS .csv files : " & Math.Round(la_date_epoch_6_fin_creation_fichiers_qgis - la_date_epoch_5_fin_creation_fichiers_svg) & " second(s)")
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "________________________________________________________")

        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Calculation completed")
        ' The folder name in this message is fixed text and is not built from column_folder_text.
        Call Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "The results are in the directory : ""_out_results_wkt""")

        ' The log goes into the QGIS root, named with the run number and the date without minutes.
        ' It is written after the final completion messages.
        Call Fichier_qgis_log(dossier_racine_output_result_qgis & "\log_" & Numero_du_run_as_str & "_" & date_nom_fichier_sans_les_minutes & extension_txt)

        Call Free_memory_ne_marche_pas()


    End Sub


End Class
