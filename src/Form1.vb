' A window that starts a model run: it declares the class-wide constants and public fields that
' the run shares, and builds a label, three buttons and a large multiline text box. Loading the
' form copies the embedded folder-name text into a field. Each Run button sets column_lang, to 2
' for "Run (En)" or 3 for "Run (Fr)", and then calls Programme_principal with no arguments, so the
' language choice travels only through that field. The notice button builds a path from
' dossier_parent_identifie and opens that file in Notepad. The public fields keep their values for
' the life of the form instance, not for a single call.
Imports System.Math
Imports System.Reflection
Imports Microsoft.VisualBasic.FileIO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const nbr_max_of_trips_matrix = 10
    ''' <summary>
    ''' These switches are constants, so any branch tested on them is fixed when the program is
    ''' built and cannot be changed at run time. Changing one means editing it here and rebuilding.
    ''' </summary>
    Private Const mon_debug As Boolean = False
    Private Const afficher_messages_en_cours_programme_bool As Boolean = False
    Private Const indiquer_les_chemins_inexistants As Boolean = True
    Private Const coeff_taille_txt As Integer = 3
    Private Const seuil_affichage_des_variations_en_pc As Integer = 3
    ''' <summary>
    ''' Separator and punctuation strings are kept as named constants, so a separator can be changed
    ''' in one place. A CSV line split on car_point_virgule will not split on car_virgule, so
    ''' reading and writing must agree on which one they use.
    ''' </summary>
    Private Const car_point_virgule As String = ";"
    Private Const car_espace As String = " "
    Private Const car_point As String = "."
    Private Const car_virgule As String = ","
    ''' <summary>
    ''' In Visual Basic the literal with four quotes is a one-character string that holds a single
    ''' double-quote mark.
    ''' </summary>
    Private Const car_guillemet As String = """"
    Private Const car_rien As String = ""
    ''' <summary>
    ''' The folder separator is a backslash, so every path joined with it follows Windows
    ''' conventions.
    ''' </summary>
    Private Const car_separateur_dossier As String = "\"
    Private Const car_tiret As String = "_"

    ''' <summary>
    ''' The decimal separator holds the same period as car_point but is a separate constant, so
    ''' changing one leaves the other as it is.
    ''' </summary>
    Private Const car_separateur_decimal As String = "."
    ''' <summary>
    ''' Each extension includes its leading dot, so a base name and an extension join with plain
    ''' concatenation. For example, file_name_param_calcul followed by extension_csv gives
    ''' "calcul_parameters.csv".
    ''' </summary>
    Private Const extension_xlsx As String = ".xlsx"
    Private Const extension_csv As String = ".csv"
    Private Const extension_txt As String = ".txt"
    Private Const extension_svg As String = ".svg"
    ''' <summary>
    ''' The input base folder both starts and ends with a backslash. It can be appended straight to
    ''' a folder path that has no trailing separator, and a subfolder or file name can be appended
    ''' straight after it.
    ''' </summary>
    Private Const dossier_input_base As String = "\_in_traffic_model_data\"
    Private Const folder_run_number As String = "run_number"

    ''' <summary>
    ''' These subfolder names end with a backslash but do not start with one, so they go directly
    ''' after a folder that already ends in a separator, such as dossier_input_base.
    ''' </summary>
    Private Const sous_dossier_des_parametres_csv As String = "parameters_csv\"
    Private Const sous_dossier_des_vehicles_csv As String = "vehicles_csv\"


    Private Const sous_dossier_des_parametres_du_program As String = "program_parameters\"

    ''' <summary>
    ''' These parameter file names have neither a separator nor an extension, so callers must add
    ''' both.
    ''' </summary>
    Private Const file_name_param_scenarios As String = "scenarios_parameters"
    Private Const file_name_param_calcul As String = "calcul_parameters"
    Private Const file_name_other_param As String = "other_parameters"
    ''' <summary>
    ''' Unlike the names just above, these two begin with a backslash, so they attach to a folder
    ''' path that has no trailing separator. Appending them to a path that already ends in a
    ''' backslash gives a doubled separator.
    ''' </summary>
    Private Const file_name_messages As String = "\messages"
    Private Const file_name_noms_des_repertoires_et_fichiers As String = "\folders_name"
    Private Const file_name_log_txt As String = "log"
    ''' <summary>
    ''' Lines end with the Windows carriage-return plus line-feed pair.
    ''' </summary>
    Private Const string_de_fin_de_ligne As String = vbCrLf
    ''' <summary>
    ''' These are column positions inside input tables. Several share a value (1 for the three wkt
    ''' columns, 2 for the three QGis ones), so each constant must be edited on its own. Changing
    ''' one does not move the others.
    ''' </summary>
    Private Const col_reseau_wkt = 1
    Private Const col_zone_wkt = 1
    Private Const col_noeud_correspondance_wkt = 1
    Private Const col_id_QGis = 2
    Private Const col_num_zone_QGis = 2
    Private Const col_num_noeud_correspondance_QGis = 2
    Private Const col_existence_noeud_correspondance_QGis = 4
    Private Const col_longueur = 5
    Private Const col_category = 6
    Private Const col_cost_factor_x100_VL = 7
    Private Const col_cost_factor_x100_PL = 8
    Private Const col_cost_factor_x100_TC = 9
    Private Const col_arbo = 10
    Private Const col_jo = 15
    Private Const taille_cercle_OD = 6
    Private Const nombre_de_lignes_max_des_fichiers_csv = 340
    Private Const nombre_de_colonnes_max_des_fichiers_csv = 340
    ''' <summary>
    ''' The array is declared with no bounds, so it is Nothing until it is given a size with ReDim.
    ''' Indexing it before then throws a NullReferenceException.
    ''' </summary>
    Public contenu_du_fichier_txt_csv_en_tableau(,) As String
    Private Const coeff_correcteur_longueur_link_a_vol_d_oiseau = 1.15
    Private Const demi_largeur_1 = 1
    Private Const demi_largeur_2 = 15
    Private Const demi_largeur_18 = 55
    Private Const nombre_max_categories_de_vehicules = 4
    Private Const num_ligne_premier_scenario = 47
    Private Const num_ligne_premier_reseau = 95
    Private Const num_ligne_premiere_matrice = 127
    ''' <summary>
    ''' For the matrix layout, zone numbers are read from row 2 and column 2, and values start at
    ''' row 4, column 4. The offsets between them must stay consistent if the file format changes.
    ''' </summary>
    Private Const ligne_premiere_valeur_matrice = 4
    Private Const colonne_premiere_valeur_matrice = 4
    Private Const ligne_des_numeros_zones = 2
    Private Const colonne_des_numeros_zones = 2
    Private Const Premiere_ligne_de_donnees_du_fichier_excel_reseau_troncon = 2
    Private Const Premiere_ligne_de_donnees_du_fichier_excel_zone = 2

    Public i, j, k, l, m As Integer
    Public pipo_int_1, pipo_int_2 As Integer
    Public row_link_j As Integer
    Public valeur_int As Integer
    Public nbre_de_troncons_arrivant_au_noeud_en_cours As Integer
    Public config_de_retouche, passe_du_sub_mode As Integer
    Public id As Integer
    Public pipo_double_0, pipo_double_1, pipo_double_2, pipo_double_3 As Double
    Public pipotage_double_1, pipotage_double_2, pipotage_double_4 As Double
    Public longueur_max_des_chemins_min_od_dble, flux_total_des_matrices_a_affecter_dble, pippox_double, piko_double As Double
    Public duree_en_texte As String
    Public entete_de_colonne As String
    ''' <summary>
    ''' The log text starts as an empty string rather than Nothing, so text can be appended to it
    ''' from the first write.
    ''' </summary>
    Public texte_complet_du_fichier_log_str As String = ""
    Public texte_complet_de_la_fenetre_verbose As String
    Public car_suivant As String
    Public position_du_premier_point_dans_la_chaine As Integer
    Public position_du_premier_pt_virgule_dans_la_chaine As Integer
    Public position_du_premier_lr_fin_de_ligne As Integer
    Public ligne_wkt_expurgee As String
    Public coord_en_string As String
    Public num_colonne_du_premier_reseau_dans_fichier_reseau As Integer
    Public num_colonne_du_premier_reseau_dans_fichier_zone As Integer

    Public scenario_de_comparaison_pour_delta As Integer
    Public annee_as_string, month_as_string, day_as_string As String
    Public hour_as_string, min_as_string As String

    Public y_inverses, decalage_origine_x_en_m, decalage_origine_y_en_m As Integer
    Public nbre_zones_max, nbre_categories_max, nbre_max_de_noeuds As Integer
    Public num_id_noeud_max_limite As Integer
    Public nbre_max_category, id_max_categories, Nbre_d_iterations_max As Integer
    Public distance_min_entre_2_noeuds_en_metre, cout_gen_trajet_max As Integer
    Public potentiel_de_la_zone_de_destination As Integer
    Public tolerance_cout_gen_parcours_troncon As Double
    Public cout_gener_troncon_max_par_defaut, noeud_isochrone, seuil_min_tracage_ligne_desir As Integer
    Public taille_texte_numero_noeud, taille_supp_de_fichier_matrice As Integer
    ''' <summary>
    ''' A single StreamWriter is shared across the class. Text written through it is buffered and
    ''' may not reach the file until it is flushed or closed. Opening a second file through this
    ''' field replaces the reference to the first one.
    ''' </summary>
    Public flux_texte As System.IO.StreamWriter
    Public Ligne_en_cours_as_string As String
    Public capacite_max_link As Integer
    Public string_reste_du_fichier As String
    ''' <summary>
    ''' The initializer runs when the form object is created, before the constructor body calls
    ''' InitializeComponent. It takes the executing assembly's location and strips the last path
    ''' part twice. For a program at ...\tool\bin\app.exe, the first call gives ...\tool\bin and the
    ''' second gives ...\tool, the folder one level above the executable's folder.
    ''' </summary>
    Public dossier_parent_initial As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location))
    Public dossier_parent_identifie, nom_du_fichier_csv_sans_l_extension As String
    Public directory_avec_chemin_complet, fichier_txt As String

    Public version_du_programme_as_str, Numero_du_run_as_str As String
    Public repertoire_donnees_reseau_csv, repertoire_donnees_matrices_csv, folder_matrices_calees_csv As String
    Public dossier_results_wkt As String
    Public dossier_parent_des_fichiers_output_svg As String
    Public contenu_du_Fichier_folders_name_en_txt As String

    Public file_name_reseau_csv, file_name_zones_csv, file_name_noeuds_de_correspondance_csv As String
    Public file_name_categories_troncons As String
    Public prefixe_nom_fichier_matrice As String
    Public le_fichier_existe As Boolean

    Public date_nom_fichier_avec_les_minutes, date_nom_fichier_sans_les_minutes As String
    Public date_nom_fichier_sans_les_heures As String
    ''' <summary>
    ''' These output folder fields start as empty strings instead of Nothing, so they can be
    ''' compared or concatenated before they are given a value.
    ''' </summary>
    Public dossier_reseau_output_svg As String = ""
    Public dossier_reseau_output_arbos_svg As String = ""
    Public dossier_racine_output_result_qgis As String = ""
    Public dossier_racine_output_matrices_calees As String = ""
    Public nom_complet_du_dossier_numero_du_run As String = ""
    ''' <summary>
    ''' In Visual Basic the bound 120 is the highest index, so the array holds 121 slots, numbered 0
    ''' to 120.
    ''' </summary>
    Public column_folder_text(120) As String
    Public file_name_text_scen, file_name_text_res As String
    Public file_name_text_mat, file_name_text_arbos, file_name_text_zones As String
    Public file_name_text_columns, file_name_text_run As String

    Public prefixe_fichier_resultat_as_string As String
    Public choix_nombre_d_iterations As Integer
    Public derniere_ligne_provisoire_troncon As Integer
    Public creer_les_fichiers_arbo_0_1_2 As Integer
    Public avec_recalage As Boolean
    Public creer_tous_les_fichiers_svg_bool As Boolean
    Public coeff_largeur_trait_flux, coeff_taille_noeud, coeff_largeur_trait_x As Integer
    Public coeff_largeur_trait_troncons_dbl As Double

    Public row_j_zone, row_i_zone As Integer
    Public row_zone_depart, row_zone_arrivee As Integer
    Public id_noeud_depart, id_noeud_arrivee, row_du_link, row_i_pole_correspondance As Integer
    Public longueur_max_chemin_min_entre_zones_A_B As Integer
    Public longueur_max_chemin_min_de_zone_A, longueur_max_chemin_min_vers_zone_B As Integer
    Public nbre_max_troncons As Integer
    Public longueur_du_1er_troncon_en_m As Integer
    Public longueur_du_2d_troncon_en_m As Integer
    Public longueur_du_troncon_resultant_en_m As Integer
    Public la_date_epoch_1_depart_programme, la_date_epoch_2_fin_chargement_des_donnees As Double
    Public la_date_epoch_3_fin_preparation_des_donnees, la_date_epoch_4_fin_des_calculs As Double
    Public la_date_epoch_5_fin_creation_fichiers_svg As Double, la_date_epoch_6_fin_creation_fichiers_qgis As Double
    Public la_date_epoch_fin_en_seconde As Double
    Public nombre_de_lignes_du_fichier As Integer
    Public nombre_de_colonnes_du_fichier As Integer
    Public nbre_car As Integer
    Public cellule_string As String
    Public cell_string As String
    Public premier_caractere_de_la_chaine As String
    Public char_est_chiffre, origine_chemin_atteinte_en_remontant_de_la_zone_arrivee As Boolean
    Public longueur_max_chemin_parametre As Integer
    Public longueur_max_chemin_atteinte As Integer
    Public aucun_link_ajoute_bool As Boolean
    Public tps_en_s_de_parcours_min_d_un_troncon_a_vide As Integer
    Public row_category, row_link_i, row_link_k, row_link_l As Integer
    Public row_link_de_calage As Integer
    Public id_qgis_link_i, row_arbo_i, row_arbo_j As Integer
    Public numero_de_row_ordre_du_link, noeud_i, i_noeud, id_noeud, iteration_i, scenario_i, nbre_de_scenarios As Integer
    ''' <summary>
    ''' Like most arrays declared in this field list, this one has no size and stays Nothing until
    ''' it is sized with ReDim. Its bounds therefore come from whatever code sizes it, not from this
    ''' declaration.
    ''' </summary>
    Public reseau_num() As Integer
    Public reseau_nom() As String
    Public num_matrice As Integer
    Public nom_horizon_mat_as_string() As String
    Public choix_periode_jour_as_byte As Byte
    Public matrice_numero_du_scenar() As Integer
    Public column_lang, ligne, colonne, ligne_en_cours, abscisse_ligne, ordonnee_ligne As Integer
    Public noeud_row_en_cours_du_chemin_en_partant_de_la_fin As Integer
    Public nombre_de_branches_du_carrefour(,) As Integer
    Public Ce_noeud_mouvement_est_interdit As Boolean
    Public diametre_du_reseau As Integer
    Public nbr_of_matrices_trips_input_utilisees As Integer
    Public nbr_of_modes_trips_base, nbre_max_de_modes_trajet_base As Integer
    Public trajet_bi_sub_mode_parent As Boolean
    Public nbre_max_de_parent_types_modes, nbre_max_de_sub_parent_modes As Integer
    Public nbr_of_parent_type_modes, nbr_of_sub_parent_modes As Integer
    Public type_parent_mode_i, type_sub_parent_i, row_parent_type_veh, row_sub_parent_veh As Integer
    Public num_matrice_trips_i, mode_trips_matrix_i, mode_base_1_vl1_3_pl_4_tc_j, submode_base_bis As Integer
    Public sub_mode_de_debut_du_trajet As Integer, second_sub_mode_de_fin_de_trajet_possible As Integer
    Public row_sub_parent_et_autorisation_1, row_sub_parent_et_autorisation_2 As Integer
    Public est_aussi_TC As Boolean
    Public somme_matrice_input() As Double
    Public le_fichier_matrice_existe() As Boolean
    Public nbre_trajets_de_la_matrice_pour_type_veh_output(,) As Double
    Public nbre_trajets_de_la_matrice_tv() As Double
    Public flux_deja_affecte_pour_type_veh_input(,,) As Double

    Public total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input() As Double
    Public flux_total_restant_a_affecter_pour_condition_d_arret_de_la_boucle_iterations As Double
    Public matrices_type_veh_input(,,) As Double
    Public matrice_1_du_scenario(,,) As Double
    Public tv_ou_uvp As String
    Public nombre_de_modes_autorises_dans_la_matrice() As Integer
    Public flux_de_la_zone_depart_a_affecter, flux_restant_a_affecter_pour_l_OD As Double
    Public flux_a_affecter_a_cette_iteration, flux_a_affecter_input_veh(,) As Double
    Public row_link_de_l_arbo() As Integer
    Public nombre_total_de_points_de_calage As Integer
    Public est_link_et_arbo_ou_calage_du_plus_court_chemin_vers_D_depuis_O(,) As Boolean
    Public loop_max, loop_i, nb_max_loop As Integer
    Public ligne_as_string As String
    Public la_notice As String
    Public dossier_qgis_resultats_globaux As String
    Public dossier_qgis_3_troncons As String
    Public dossier_qgis_3_zones As String
    Public sous_dossier_4_troncons_delta As String
    Public sous_dossier_5_arbo_troncons As String
    Public sous_dossier_6_arbo_generals_toutes As String
    Public dossier_qgis_7_save_input As String
    Public dossier_qgis_9_matrices_columns As String
    Public sous_dossier_8_arbo_zones As String
    Public prefixe_1_fichiers_generaux_svg As String
    Public prefixe_nom_fichier_troncons_csv_qgis As String
    Public prefixe_4_nom_fichier_arbo_pour_qgis As String
    Public prefixe_4_nom_fichier_noeuds_pour_qgis As String
    Public delta_x, delta_y, angle_as_int As Integer
    Public angle_absolu_du_link As Double
    Public angle_max_droite_en_deg_as_int, angle_max_gauche_en_deg_as_int As Integer
    Public row_troncon_angle_max_droite, row_troncon_angle_max_gauche, nbre_de_link_sens_unique_partant As Integer
    Public courbure_exposant, decalage, proportionalite, coeff_multiplicateur, charge_intermediaire_double As Double
    Public Tps_parcours_en_charge_des_troncons_en_s() As Double
    Public coeff_tps_pour_cout_generalise_trajet As Integer
    Public cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie As Integer
    Public existence_chemin_od(,,) As Boolean
    Public longueur_min_chemin_od_a_vide(,,) As Integer
    Public derniere_loop_avec_modif As Integer
    Public cout_generalise_troncon_uvp() As Integer
    Public cout_generalise_troncon_TC_site_propre() As Integer
    Public cout_generalise_troncon_marche_a_pied() As Integer

    Public nombre_de_correspondance_pour_cet_O_D As Integer
    Public periode_hpm_hps_jo_as_string As String
    Public col As Integer
    Public row_link_du_point_de_calage() As Integer
    Public row_de_la_id_category() As Integer
    Public row_noeud_du_id_noeud() As Integer
    Public noeud_id_de_la_zone_row_zone(), noeud_row_de_la_zone_row_zone(), row_zone_du_id_zone() As Integer
    Public id_max_zone, id_max_pole_d_echange As Integer
    Public nouveau_noeud_a_creer, id_noeud_trouver As Boolean
    Public id_noeud_a_utiliser As Integer
    Public coordonnees_du_troncon_en_cours_as_string As String
    Public coordonnees_du_point_en_cours_as_string As String
    Public coord_du_link_X1, coord_du_link_Y1, coord_du_link_X2, coord_du_link_Y2 As Integer
    Public provisoire_row_noeud_depart_du_link_id_qgis() As Integer
    Public provisoire_row_noeud_arrivee_du_link_id_qgis() As Integer
    Public provisoire_row_noeud_x_qgis() As Integer
    Public provisoire_row_noeud_y_qgis() As Integer
    Public provisoire_row_noeud_id_noeud() As Integer
    Public chaine_sub_modes_autorises As String
    Public point_de_correspondance_a_utiliser_dans_scenario(,) As Boolean
    Public noeud_est_correspondance_VP_TC_ou_TC_VP(,) As Boolean
    Public noeud_est_correspondance_TC_TC(,) As Boolean
    Public noeud_id_depart_du_row_link() As Integer
    Public noeud_id_arrivee_du_row_link() As Integer
    Public noeud_row_depart_du_row_link() As Integer
    Public noeud_row_arrivee_du_row_link() As Integer
    Public noeud_row_depart_du_id_link() As Integer
    Public noeud_row_arrivee_du_id_link() As Integer
    Public troncon_a_utilise() As Boolean
    Public link_ouvert_au_sub_parent(,,) As Boolean
    Public zone_ouverte_au_mode(,,) As Boolean
    Public zone_scenario_est_ouverte_a_la_circulation_des_veh_VL_PL(,) As Boolean
    Public debits_mode_veh_output_link(,,,) As Double
    Public debits_tv_link(,,) As Double
    Public debits_uvp_link(,,) As Double
    Public nbre_max_de_modes As Integer
    Public categorie_modes_autorises As Integer
    Public sub_parent_mode_utilise_dans_les_matrices() As Boolean
    Public mode_parent_mode_utilise_dans_les_matrices() As Boolean
    Public zone_existe_row_ne_sert_a_rien_faire_par_scenario() As Boolean
    Public block_de_flux_OD_min_a_affecter As Double
    Public nombre_d_arbo As Integer
    Public nombre_de_points_de_calage As Integer
    Public charge_row_noeud(,) As Double
    Public noeud_row_xx_atteint() As Boolean
    Public potentiel_du_row_noeud_depuis_O(,) As Integer
    Public noeud_a_deja_ete_atteint(), noeud_deja_atteint() As Boolean
    Public potentiel_avant_correspondance_int As Integer
    Public potentiel_row_noeud_en_cours_int As Integer
    Public potentiel_debut_int As Integer
    Public cout_troncon_int As Integer
    Public cout_tps_pour_isochrone_atteinte_du_row_noeud() As Double

    Public chaine_sub_modes_de_la_cellule As String
    Public row_troncon_en_cours As Integer
    Public nbre_max_de_troncons_arrivants_a_un_noeud, nbre_de_troncons_arrivant_au_row_noeud() As Integer
    Public row_troncons_arrivants_au_row_noeud(,) As Integer
    Public link_arrivant_a_ce_noeud_ajoute_bool As Boolean
    Public loop_j As Integer
    Public aucun_cout_acces_noeud_modifie As Boolean
    Public num_id_noeud_max, row_max_zone, row_max_pole_correspondance As Integer
    Public nbre_links, row_max_link As Integer, nbre_lignes_fichier_excel_troncons As Integer
    Public row_i_noeud, row_i_en_cours_noeud As Integer
    Public row_max_noeud, nbre_noeuds_penalises As Integer, nbre_categories, row_max_category As Integer

    Public couleur_trait, couleur_du_noeud, couleur_noeud_O, couleur_noeud_D As String
    Public noeud_x_min, noeud_x_max, noeud_y_min, noeud_y_max As Integer
    Public amplitude_x_reseau, amplitude_y_reseau, marge_des_graphes_en_metre As Integer
    Public x As Integer
    Public y As Integer
    Public deplacement_noeuds_x As Integer
    Public deplacement_noeuds_y As Integer
    Public demi_largeur_du_noeud, demi_largeur_noeud_O, demi_largeur_noeud_D, ratio_O_sur_D As Integer
    Public coeff_mult_largeur_trait_dbl() As Double
    ''' <summary>
    ''' These arrays of the model's record types are also unsized here, so each must be sized before
    ''' any element is read or written.
    ''' </summary>
    Public noeud() As Noeuds
    Public link_1_fixe() As Links_part_1_fixe
    Public link_2_suite(,) As Links_2_suite
    Public type_input_trips_mode() As Types_input_trips_modes
    Public sub_mode_parent_autorise_dans_la_matrice(,) As Boolean
    Public est_mode_parent_autorise_dans_matrice(,) As Boolean
    Public nombre_de_destinations_de_la_matrice_csv() As Integer
    Public type_parent_mode() As Types_parent_mode
    Public type_sub_parent_link_autorization_veh() As Types_sub_parent_veh
    Public zone() As Zones
    Public pole_d_echange() As Pole_d_echanges
    Public categorie_troncons() As Categories_troncon
    Public compteur As Integer
    Public nombre_de_troncons_connecteurs As Integer
    Public dist_min_en_m As Double
    Public num_matrice_a_caler As Integer
    Public link_de_calage_flux_od(,,) As Double
    Public link_de_calage_flux_tot() As Double
    Public matrices_a_caler_input_total_Origine() As Double
    Public matrices_a_caler_input_total_Destination() As Double
    Public matrices_type_veh_input_calee(,) As Double
    Public coeff_redressement_du_troncon() As Double
    Public valeur_od_min_dans_matrice_calee As Double
    Public tous_links_de_cet_OD_a_la_hausse As Boolean
    Public tous_links_de_cet_OD_a_la_baisse As Boolean
    Public coeff_d_augmentation_de_l_OD_1 As Double
    Public coeff_d_augmentation_de_l_OD_2 As Double
    Public ecart_avant, ecart_apres, somme_des_ecarts_au_carre_avant, somme_des_ecarts_au_carre_apres As Double
    Public iteration_nbre_points_de_calage As Integer
    Public nbre_pts_de_calage_concernes_par_l_OD_1 As Integer
    Public nbre_pts_de_calage_concernes_par_l_OD_2 As Integer
    Public nbre_pts_de_calage_ameliores As Integer
    Public tous_pts_de_calage_ameliore As Boolean
    Private Const nbre_max_points_de_calage = 5
    Public valeur_a_troquer As Double
    Public matrices_type_veh_input_calee_de_test_OD_1, matrices_type_veh_input_calee_de_test_OD_2 As Double
    Public id_qgis_max_des_links_avec_les_connecteurs As Integer
    Public id_qgis_max_des_links_du_fichier_reseau_ss_connecteurs_csv As Integer
    Public id_qgis_du_link_en_cours As Integer
    Public row_max_des_links_hors_connecteurs As Integer
    Public max_total_ligne_des_zones As Integer

    Public continuer_la_boucle As Boolean

    Public noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs() As Boolean

    Public dist_totale_parcourue_en_km_TV() As Double
    ''' <summary>
    ''' Totals in metres are Long because an Integer stops at 2,147,483,647. In metres that is only
    ''' about 2.1 million km, which a sum over many trips and links can pass.
    ''' </summary>
    Public metres_totaux_parcourus(,) As Long
    Public temps_total_trajets_en_s(,) As Double
    Public temps_total_trajets_en_h(,) As Long
    Public longueur_moy_trajet_en_m(,) As Integer
    ''' <summary>
    ''' Network lengths in metres are Long for the same reason: a sum over many links can exceed the
    ''' Integer range.
    ''' </summary>
    Public longueur_voies_reseau_en_m() As Long
    Public longueur_bandes_reseau_en_m() As Long


    Public IK_voie() As Integer
    Public IK_bande() As Integer
    Public temps_moy_d_un_trajet_en_min(,) As Integer

    Public il_faut_ecrire_la_ligne As Boolean

    ''' <summary>
    ''' Declaring the controls WithEvents is what lets the Handles clauses on the click procedures
    ''' below attach to them. Renaming a control here without also changing its Handles clause
    ''' breaks that link.
    ''' </summary>
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The folder-name text from the embedded resources is in place before either Run button can
    ''' be clicked.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Load event fires after the constructor and before the window is first shown. This
        ' assignment therefore finishes before any button can be clicked.
        contenu_du_Fichier_folders_name_en_txt = My.Resources.folders_name
    End Sub

    ''' <summary>
    ''' InitializeComponent must run before any code touches the controls, because it is the only
    ''' place shown where they are created.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' When disposing is True, the call came from Dispose and not from the finalizer. Only then
        ' is it correct to release the managed component container.
        If disposing AndAlso components IsNot Nothing Then
            ' components is only created when the designer adds non-visual components, so it can
            ' be Nothing. The check above prevents a NullReferenceException in that case.
            components.Dispose()
        End If
        ' The base Form cleanup runs in both cases, whether disposing is True or False, so the
        ' window handle and the child controls are released.
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(2, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(108, 16)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Calcul affectation"
        '
        'Button6
        '
        Me.Button6.BackColor = System.Drawing.Color.LightSalmon
        Me.Button6.Location = New System.Drawing.Point(6, 50)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(112, 33)
        Me.Button6.TabIndex = 11
        Me.Button6.Text = "Run (En)"
        Me.Button6.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.LightGray
        Me.Button1.Location = New System.Drawing.Point(6, 145)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(112, 32)
        Me.Button1.TabIndex = 12
        Me.Button1.Text = "Afficher la notice"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'TextBox1
        '
        Me.TextBox1.AcceptsReturn = True
        Me.TextBox1.AcceptsTab = True
        Me.TextBox1.AllowDrop = True
        Me.TextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Location = New System.Drawing.Point(132, 10)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(803, 721)
        Me.TextBox1.TabIndex = 13
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.LightSalmon
        Me.Button2.Location = New System.Drawing.Point(6, 96)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(112, 33)
        Me.Button2.TabIndex = 14
        Me.Button2.Text = "Run (Fr)"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Form1
        '
        Me.AllowDrop = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(934, 767)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Q-Traf"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The notice path is built from dossier_parent_identifie, not dossier_parent_initial. The
        ' file that opens therefore depends on whatever value that field holds at the moment of
        ' the click.
        la_notice = dossier_parent_identifie + "\notice.txt"
        ' The resolved path is passed to the warning procedure before Notepad is started, so the
        ' folder that was used can still be seen if the file does not open.
        Proc_warning_non_critical_without_termination("Repertoire de la notice : " + la_notice)
        ' The path is wrapped in doubled quote marks so that a folder name containing spaces stays
        ' a single Notepad argument. Shell is called with Wait set to False, so it returns the new
        ' process id right away without waiting for Notepad to close. AppActivate then uses that
        ' id to bring the Notepad window to the front.
        AppActivate(Shell("c:\windows\notepad.exe """ + la_notice + """", AppWinStyle.NormalFocus, False, -1))
    End Sub

    Private Sub Button6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button6.Click
        ' Programme_principal takes no arguments, so the language column must be set in the field
        ' first. The value 2 goes with the English Run button.
        column_lang = 2
        Programme_principal()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' This is the same sequence as the English button. The only difference is the value 3,
        ' which goes with the French Run button, so the two runs differ only in column_lang.
        column_lang = 3
        Programme_principal()
    End Sub

End Class
