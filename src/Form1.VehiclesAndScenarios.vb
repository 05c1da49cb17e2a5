' Loads the vehicle and scenario settings of the traffic model from CSV files into Form1's shared
' arrays and counters. Each loader builds a path under dossier_parent_identifie and reports a
' missing file through the critical-warning routine. It then loads the file into
' contenu_du_fichier_txt_csv_en_tableau and logs a header. Next it counts the filled rows, sizes
' its arrays, and fills them in a second pass over the same rows. The trip loader must run after
' the parent-type and sub-parent loaders, because it sizes its tables by nbr_of_parent_type_modes
' and nbr_of_sub_parent_modes and looks up each sub-parent's row_parent. All loaders share colonne
' and the same string table, so each call overwrites the previous file's content.
Option Infer Off
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Math


Partial Public Class Form1

    Inherits System.Windows.Forms.Form

    Const col_hpm As Integer = 11

#Region " VARIABLES A DEFINIR AVANT COMPILATION "

    '==============================================================================================================
    '==============================================================================================================
    '
    '           VARIABLES A DEFINIR AVANT COMPILATION 
    '
    '==============================================================================================================
    '==============================================================================================================


    '_______________
    '               \
    '                ) CE SOUS PROGRAMME ET CES DECLARATIONS DE VARIABLES DOIVENT ETRE PLACES EN TETE 
    '_______________/  POUR FACILITER LE DESTOCKAGE DES VARIABLES D'UNE COMPILATION A L'AUTRE
    '               \
    '
    '    constantes, variables et types propres à une exploitation d'un modèle de traffic urbain 
    '




    Const nombre_max_de_scenarios As Integer = 41

    '==============================================================================================================
    '==============================================================================================================

#End Region

#Region " Variables "

    'nom du fichier csv a lire sans l'extension

    'le contenu des cellules est ramene dans cell_string que l'on teste et converti en chaine ou en valeur numerique

    'les variables ligne, colonne et feuille courantes sont plusieurs fois copiees dans d'autres variables pour ecrire un rapport log de qualite

#End Region

    ''' <summary>
    ''' Reads up to six vehicle parent types into type_parent_mode and sets
    ''' nbr_of_parent_type_modes. The trip loader later uses that count as the second bound of
    ''' est_mode_parent_autorise_dans_matrice.
    ''' </summary>
    Sub Charge_les_parent_types_des_veh_csv()

        ' The file name comes from entry 109 of column_folder_text; the extension is appended
        ' separately at each use.
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\vehicles_csv\" & column_folder_text(109)

        ' The existence check runs before the table is filled, so a missing file is reported with
        ' its full name and extension.
        If Not File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        ' The loops below read only the table this call fills,
        ' contenu_du_fichier_txt_csv_en_tableau.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(8, 6, nom_du_fichier_csv_sans_l_extension)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- VEHICLE PARENT TYPES -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        ' Column 1 holds the numeric id. Data rows are read at 1 + index, so the first type is on
        ' table row 2 and row 1 is never read.
        colonne = 1
        nbre_max_de_parent_types_modes = 6

        ReDim type_parent_mode(nbre_max_de_parent_types_modes)

        For type_parent_mode_i = 1 To nbre_max_de_parent_types_modes
            type_parent_mode(type_parent_mode_i).id = 0
            type_parent_mode(type_parent_mode_i).row = 0
            type_parent_mode(type_parent_mode_i).name_x = ""
        Next
        'le nombre de parent types est compte ici
        nbr_of_parent_type_modes = 0

        ' Counting pass over column 2. For example, if only rows 2, 3 and 4 are filled there, the
        ' count is 3.
        For type_parent_mode_i = 1 To nbre_max_de_parent_types_modes
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + type_parent_mode_i, colonne + 1)) Then
                nbr_of_parent_type_modes += 1
            End If
        Next

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "nbr_of_vehicle_parent_types :      " & nbr_of_parent_type_modes)

        ' ReDim without Preserve gives a fresh array with slots 0 to the count; slot 0 stays
        ' unused because all loops start at 1.
        ReDim type_parent_mode(nbr_of_parent_type_modes)
        row_parent_type_veh = 0
        For type_parent_mode_i = 1 To nbre_max_de_parent_types_modes

            ' This pass tests the column_lang column rather than column 2, and fills slots
            ' contiguously in order of appearance. The third filled row therefore lands in slot 3,
            ' whatever its id.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + type_parent_mode_i, column_lang)) Then
                row_parent_type_veh += 1
                type_parent_mode(row_parent_type_veh).row = row_parent_type_veh
                type_parent_mode(row_parent_type_veh).name_x = contenu_du_fichier_txt_csv_en_tableau(1 + type_parent_mode_i, column_lang)
                ' The id is read from column 1 through the strict-positive integer reader,
                ' separately from the slot number stored in row.
                type_parent_mode(row_parent_type_veh).id = Function_recupere_integer_strict_positif_cell_line_col(1 + type_parent_mode_i, colonne)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads up to fifteen vehicle sub-parent types, each tied to a parent type, with two
    ''' coefficients. It fills type_sub_parent_link_autorization_veh and nbr_of_sub_parent_modes.
    ''' </summary>
    Sub Charge_les_sub_parent_types_link_autorization_des_veh_csv()

        ' The file name comes from entry 110 of column_folder_text.
        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\vehicles_csv\" & column_folder_text(110)

        If Not File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(16, 11, nom_du_fichier_csv_sans_l_extension)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- VEHICLE SUB PARENT TYPES -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        colonne = 1
        ' Rows 2 to 16 are scanned. A row counts only when both column 3 (id) and column 4 (name)
        ' are filled.
        nbre_max_de_sub_parent_modes = 15

        nbr_of_sub_parent_modes = 0
        For ligne = 1 To nbre_max_de_sub_parent_modes
            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 2)) AndAlso Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 3))) Then
                nbr_of_sub_parent_modes += 1
            End If
        Next

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "nbr_sub_parent_vehicle_types :      " & nbr_of_sub_parent_modes)

        ' The array is sized by the count and reset field by field. This leaves coefficients at 0
        ' and all four parent flags False for any row whose cells are empty.
        ReDim type_sub_parent_link_autorization_veh(nbr_of_sub_parent_modes)
        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes

            type_sub_parent_link_autorization_veh(type_sub_parent_i).id_row = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).row = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).name_as_string = ""
            type_sub_parent_link_autorization_veh(type_sub_parent_i).row_parent = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_tv = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).coeff_uvp = 0
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_VL = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_PL = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_TC = False
            type_sub_parent_link_autorization_veh(type_sub_parent_i).parent_MaP = False

        Next


        For ligne = 1 To nbre_max_de_sub_parent_modes

            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 2)) AndAlso Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 3))) Then

                ' The id read from column 3 is used directly as the array index. The ids must
                ' therefore run from 1 up to the counted total; a row with id 5 when only 4 rows
                ' are filled falls outside the array.
                row_sub_parent_veh = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 2)
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).id_row = row_sub_parent_veh
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).name_as_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 3)

                ' Coefficients in columns 6 and 7 are optional and stay 0 when blank. CType from
                ' String to Double parses with the current culture's decimal separator.
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 5)) Then
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).coeff_tv = CType(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 5), Double)
                End If
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 6)) Then
                    type_sub_parent_link_autorization_veh(row_sub_parent_veh).coeff_uvp = CType(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 6), Double)
                End If

                ' Column 2 gives the parent type number that the flag pass below and the trip
                ' loader both rely on.
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 1)

            End If

        Next    'fin de la boucle for sur ligne

        ' Parent numbers map to flags: 1 sets parent_VL, 2 sets parent_PL, 3 sets parent_TC and 4
        ' sets parent_MaP. Any other number sets no flag.
        For row_sub_parent_veh = 1 To nbr_of_sub_parent_modes
            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 1 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_VL = True
            End If

            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 2 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_PL = True
            End If

            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 3 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_TC = True
            End If

            If type_sub_parent_link_autorization_veh(row_sub_parent_veh).row_parent = 4 Then
                type_sub_parent_link_autorization_veh(row_sub_parent_veh).parent_MaP = True
            End If

        Next
    End Sub


    ''' <summary>
    ''' Reads the trip types, one per demand matrix, and records which sub-parent and parent modes
    ''' each matrix allows. It also classifies each trip type as VL, PL, TC, MaP or combined VL/TC,
    ''' and picks the matrix to calibrate.
    ''' </summary>
    Sub Charge_les_types_trips_veh_csv()

        'on ouvre un fichier csv et on ecrit son contenu dans une tableau de string que l'on cree ici

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\vehicles_csv\" & column_folder_text(111)

        ' The file name comes from entry 111 of column_folder_text.
        If Not File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(12, 9, nom_du_fichier_csv_sans_l_extension)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "------------- VEHICLE TYPES & TRIPS -------------------------------------")
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, nom_du_fichier_csv_sans_l_extension & extension_csv)

        colonne = 1

        'comptage du nombre de types de trajets du modele dans le csv
        nbr_of_matrices_trips_input_utilisees = 0
        For ligne = 1 To nbr_max_of_trips_matrix
            cell_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)
            If Cell_pas_vide(cell_string) Then
                nbr_of_matrices_trips_input_utilisees += 1
            End If
        Next
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "nbr_of_matrices_trajet_input :   " & nbr_of_matrices_trips_input_utilisees)

        ' All per-matrix tables are sized from the two mode counts set by the earlier loaders.
        ' Those loaders must therefore have run first, or the bounds are 0.
        ReDim type_input_trips_mode(nbr_of_matrices_trips_input_utilisees)
        ReDim nombre_de_destinations_de_la_matrice_csv(nbr_of_matrices_trips_input_utilisees)
        ' Both autorisation grids are indexed by matrix slot, then by sub-parent id or parent
        ' number, with row and column 0 unused.
        ReDim sub_mode_parent_autorise_dans_la_matrice(nbr_of_matrices_trips_input_utilisees, nbr_of_sub_parent_modes)
        ReDim est_mode_parent_autorise_dans_matrice(nbr_of_matrices_trips_input_utilisees, nbr_of_parent_type_modes)
        ReDim sub_parent_mode_utilise_dans_les_matrices(nbr_of_sub_parent_modes)
        ReDim mode_parent_mode_utilise_dans_les_matrices(nbr_of_parent_type_modes)

        For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
            sub_parent_mode_utilise_dans_les_matrices(type_sub_parent_i) = False
        Next

        For type_parent_mode_i = 1 To nbr_of_parent_type_modes
            mode_parent_mode_utilise_dans_les_matrices(type_parent_mode_i) = False
        Next

        ' The reset gives every slot a known state. A slot that is never filled keeps all flags
        ' False and both sub-parent ids 0.
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            type_input_trips_mode(num_matrice_trips_i).row = 0
            type_input_trips_mode(num_matrice_trips_i).name_as_string = ""
            type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = False
            type_input_trips_mode(num_matrice_trips_i).coeff_mult_matrix = 0
            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = False
            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_PL = False
            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_TC = False
            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_map = False
            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = False
            type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1 = 0
            type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_2 = 0

            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = False
            Next

            For type_parent_mode_i = 1 To nbr_of_parent_type_modes
                est_mode_parent_autorise_dans_matrice(num_matrice_trips_i, type_parent_mode_i) = False
            Next

        Next

        ' num_matrice_a_caler stays 0 when no row marks a matrix for calibration.
        num_matrice_trips_i = 0
        num_matrice_a_caler = 0

        For ligne = 1 To nbr_max_of_trips_matrix
            If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)) AndAlso Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 2))) Then

                ' The per-row working values are cleared on each row. Without this, a row with no
                ' second sub-parent would inherit the previous row's id and pair flag.
                row_sub_parent_et_autorisation_1 = 0
                row_sub_parent_et_autorisation_2 = 0

                trajet_bi_sub_mode_parent = False

                num_matrice_trips_i = num_matrice_trips_i + 1
                type_input_trips_mode(num_matrice_trips_i).la_matrice_existe = True
                type_input_trips_mode(num_matrice_trips_i).row = num_matrice_trips_i
                type_input_trips_mode(num_matrice_trips_i).name_as_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 1)
                ' Column 3 is converted straight to Integer, so a non-numeric coefficient raises
                ' InvalidCastException.
                type_input_trips_mode(num_matrice_trips_i).coeff_mult_matrix = CType(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 2), Integer)

                ' Column 4, the first sub-parent id, is mandatory. Column 5, the second id, is
                ' optional and leaves row_sub_parent_et_autorisation_2 at 0 when blank.
                row_sub_parent_et_autorisation_1 = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 3)

                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 4)) Then
                    row_sub_parent_et_autorisation_2 = Function_recupere_integer_strict_positif_cell_line_col(1 + ligne, colonne + 4)
                End If
                type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1 = row_sub_parent_et_autorisation_1

                ' A non-zero second id makes the trip a two-mode trip. This decides both the extra
                ' autorisation marks and which classification branch runs below.
                If row_sub_parent_et_autorisation_2 > 0 Then
                    type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_2 = row_sub_parent_et_autorisation_2
                    trajet_bi_sub_mode_parent = True
                End If

                'le trajet est autorise pour 1 ou 2 types d' autorisations pour les parents VL TC PL 

                'il ne doivent pas depasser nbr_of_sub_parent_modes
                If (row_sub_parent_et_autorisation_1 > nbr_of_sub_parent_modes) Or (row_sub_parent_et_autorisation_2 > nbr_of_sub_parent_modes) Then
                    ' The matrix keeps its slot, name and coefficient, but no autorisation grid,
                    ' usage flag or trip-type flag is set for it.
                    Proc_warning_non_critical_without_termination("There is a vehicle_trip_type without a valid vehicle_sub_parent_types_and_link_autorization")
                Else

                    'sur les mode_enfant_autorise_dans_la_matrice, on autorise les trajets uniquement avec 1 mode autorise  ou 2 mode autorise s si c' est un trajet combine VL TC
                    sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, row_sub_parent_et_autorisation_1) = True
                    If trajet_bi_sub_mode_parent Then
                        sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, row_sub_parent_et_autorisation_2) = True
                    End If

                    'sur les mode_enfants utilises dans les matrices , on signale les 1 ou 2 sub modes parent s utilises 
                    sub_parent_mode_utilise_dans_les_matrices(row_sub_parent_et_autorisation_1) = True
                    If trajet_bi_sub_mode_parent Then
                        sub_parent_mode_utilise_dans_les_matrices(row_sub_parent_et_autorisation_2) = True
                    End If

                    'sur les mode_parent_autorise_dans_la_matrice, on autorise pour 1 mode ou 2 modes s il y a lieu 
                    'et sur les mode_parents utilises dans les matrices , on signale les 1 ou 2 modes parent s utilises 
                    est_mode_parent_autorise_dans_matrice(num_matrice_trips_i, type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent) = True
                    mode_parent_mode_utilise_dans_les_matrices(type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_1).row_parent) = True
                    If trajet_bi_sub_mode_parent Then
                        est_mode_parent_autorise_dans_matrice(num_matrice_trips_i, type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent) = True
                        mode_parent_mode_utilise_dans_les_matrices(type_sub_parent_link_autorization_veh(row_sub_parent_et_autorisation_2).row_parent) = True
                    End If

                    ' il y a 5 types de trajets : VL ; PL ; TC ; MaP ; combi VL_TC
                    If Not (trajet_bi_sub_mode_parent) Then
                        ' With a single sub-parent, its parent number picks one of four flags: 1
                        ' VL, 2 PL, 3 TC, 4 MaP. Other numbers leave all four False.
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1).row_parent = 1 Then
                            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_VL = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1).row_parent = 2 Then
                            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_PL = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1).row_parent = 3 Then
                            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_entierement_TC = True
                        End If
                        If type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1).row_parent = 4 Then
                            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_map = True
                        End If
                    Else
                        'Combiné VL+TC ou TC+VL
                        If (type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1).row_parent = 1) AndAlso (type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_2).row_parent = 3) Then
                            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = True
                        End If
                        If (type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_1).row_parent = 3) AndAlso (type_sub_parent_link_autorization_veh(type_input_trips_mode(num_matrice_trips_i).id_row_sub_parent_2).row_parent = 1) Then
                            type_input_trips_mode(num_matrice_trips_i).est_type_trajet_combine_VL_TC = True
                        End If
                    End If

                    ' Column 8 equal to 1 marks the matrix for calibration. If several rows are
                    ' marked, the last one read wins.
                    cell_string = contenu_du_fichier_txt_csv_en_tableau(1 + ligne, colonne + 7)
                    If Cell_pas_vide(cell_string) AndAlso CType(cell_string, Integer) = 1 Then
                        num_matrice_a_caler = num_matrice_trips_i
                    End If

                End If
            End If
        Next    'fin de la boucle for sur ligne

    End Sub


    ''' <summary>
    ''' Reads the global run parameters and the selected scenarios from fixed rows of
    ''' scenarios_parameters. It sets the file names, the output options, the day period and the
    ''' per-scenario network and matrix names.
    ''' </summary>
    Sub Charge_les_parametres_des_scenarios_csv()

        'on ouvre un fichier csv et on ecrit son contenu dans une tableau de string que l'on cree ici

        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & "\_in_traffic_model_data\parameters_csv\scenarios_parameters"

        If Not File.Exists(nom_du_fichier_csv_sans_l_extension & extension_csv) Then
            Proc_warning_critical_and_termination("There is no file " & nom_du_fichier_csv_sans_l_extension & extension_csv)
        End If

        ' All values are taken from column 2 (colonne) at hard-coded row numbers of this table.
        ' Moving a row in the CSV changes which setting is read.
        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(300, 30, nom_du_fichier_csv_sans_l_extension)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded : " & nom_du_fichier_csv_sans_l_extension & extension_csv)

        colonne = 2

        'on teste le contenu des cellules du csv pour chaque ligne

        ' 1 = avec recalage, 0 = sans recalage
        avec_recalage = False
        ' Row 23: only the value 1 enables avec_recalage; blank or any other number leaves it
        ' False.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(23, colonne)
        If Cell_pas_vide(cell_string) Then
            If CType(cell_string, Integer) = 1 Then
                avec_recalage = True
            End If
        End If

        '0 pas de creation de fichier , 1 = creation de fichier arbo seulement  ,  2 = creation des fichiers data_xls et data_xlsx
        creer_les_fichiers_arbo_0_1_2 = 0 'defaut
        ' Row 25 selects the output files to create, 0 to 2. The value is stored without a range
        ' check, and a blank cell keeps the default 0.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(25, colonne)
        If Cell_pas_vide(cell_string) Then
            creer_les_fichiers_arbo_0_1_2 = CType(cell_string, Integer)
        End If

        creer_tous_les_fichiers_svg_bool = False
        ' Row 27: the value 1 turns on creation of all SVG files.
        If CType(contenu_du_fichier_txt_csv_en_tableau(27, colonne), Integer) = 1 Then
            creer_tous_les_fichiers_svg_bool = True
        End If


        'choix_periode_jour choix_periode_as_string as string
        'choix_periode_jour = 1  hpm (" 6H_9H, 16H_19H"),
        'choix_periode_jour = 2  hps (" 6H_8H,  17H_18H"),
        'choix_periode_jour = 3  jou (" " ), jo is for jour, peak hour are not individualised
        cell_string = contenu_du_fichier_txt_csv_en_tableau(30, colonne)
        ' Row 30 maps the values 1 to 4 onto entries 96 to 99 of column_folder_text. For example,
        ' 2 selects entry 97. Any other value leaves periode_hpm_hps_jo_as_string unchanged.
        If Cell_pas_vide(cell_string) Then
            choix_periode_jour_as_byte = CType(cell_string, Byte)
            If (choix_periode_jour_as_byte = 1) Then
                periode_hpm_hps_jo_as_string = column_folder_text(96)
            End If
            If choix_periode_jour_as_byte = 2 Then
                periode_hpm_hps_jo_as_string = column_folder_text(97)
            End If
            If choix_periode_jour_as_byte = 3 Then
                periode_hpm_hps_jo_as_string = column_folder_text(98)
            End If
            If choix_periode_jour_as_byte = 4 Then
                periode_hpm_hps_jo_as_string = column_folder_text(99)
            End If

        Else
            ' A blank period cell is only logged, so periode_hpm_hps_jo_as_string keeps whatever
            ' it held before.
            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Le contenu de la cellule choix periode jour n est pas valide")
        End If

        ' Rows 40, 39 and 41 hold the network, link-category and zone file names; each is required
        ' and reported as critical when blank.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(40, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_reseau_csv = cell_string
        Else
            Proc_warning_critical_and_termination("Line " & 40 & " in " & nom_du_fichier_csv_sans_l_extension & " - There is no network file name")
        End If

        cell_string = contenu_du_fichier_txt_csv_en_tableau(39, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_categories_troncons = cell_string
        Else
            Proc_warning_critical_and_termination("Line " & 39 & " in " & nom_du_fichier_csv_sans_l_extension & " - There is no link_category file name")
        End If

        cell_string = contenu_du_fichier_txt_csv_en_tableau(41, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_zones_csv = cell_string
        Else
            Proc_warning_critical_and_termination("Line " & 41 & " in " & nom_du_fichier_csv_sans_l_extension & " - There is no zones file name")
        End If

        ' The park&ride file name on row 42 is optional, unlike the three names above.
        cell_string = contenu_du_fichier_txt_csv_en_tableau(42, colonne)
        If Cell_pas_vide(cell_string) Then
            file_name_noeuds_de_correspondance_csv = cell_string
        Else
            Proc_warning_non_critical_without_termination("Line " & 42 & " in " & nom_du_fichier_csv_sans_l_extension & " - There is no park&ride file name")
        End If

        'comptage du nombre de scenarios (scenario pour lequel le flag de selection est positionne a 1 (une valeur differente de 1, et en particulier 0, n est pas prise en compte )
        nbre_de_scenarios = 0
        ' Selection flags sit on rows 47 to 87. AndAlso keeps CType from
        ' running on an empty cell, which would raise InvalidCastException.
        For m = 1 To nombre_max_de_scenarios
            ' First pass only counts the flagged scenarios, so the per-scenario arrays can be
            ' sized before they are filled.
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne)) AndAlso CType(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne), Integer) = 1 Then

                nbre_de_scenarios += 1
            End If
        Next m

        ' Scenario arrays are indexed 1 to nbre_de_scenarios in the order the flagged rows appear,
        ' not by their row position.
        ReDim reseau_num(nbre_de_scenarios)
        ReDim reseau_nom(nbre_de_scenarios)
        ReDim matrice_numero_du_scenar(nbre_de_scenarios)
        ReDim nom_horizon_mat_as_string(nbre_de_scenarios)

        ' Zero means no comparison scenario was flagged.
        scenario_de_comparaison_pour_delta = 0     'variable globale

        scenario_i = 0
        For m = 1 To nombre_max_de_scenarios
            If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne)) AndAlso CType(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne), Integer) = 1 Then

                scenario_i = scenario_i + 1
                ' Column 4 gives the network number and column 5 the matrix number. Both are later
                ' turned into row offsets for the name lookups below.
                reseau_num(scenario_i) = CType(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne + 2), Integer)
                matrice_numero_du_scenar(scenario_i) = CType(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne + 3), Integer)
                ' A 1 in column 3 marks the comparison scenario. If several are marked, the last
                ' flagged one read wins.
                If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne + 1)) AndAlso CType(contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_scenario + m - 1, colonne + 1), Integer) = 1 Then
                    scenario_de_comparaison_pour_delta = scenario_i
                End If

            End If
        Next m

        ' Row 124 gives the matrix file name prefix, copied as it stands, even when blank.
        prefixe_nom_fichier_matrice = contenu_du_fichier_txt_csv_en_tableau(124, colonne)

        For scenario_i = 1 To nbre_de_scenarios
            ' Matrix number k reads row num_ligne_premiere_matrice + k - 1. For example, matrix 3
            ' takes the third row of the matrix list.
            nom_horizon_mat_as_string(scenario_i) = contenu_du_fichier_txt_csv_en_tableau(num_ligne_premiere_matrice + matrice_numero_du_scenar(scenario_i) - 1, colonne)
        Next

        For scenario_i = 1 To nbre_de_scenarios
            ' Network names use the same offset rule from num_ligne_premier_reseau, so network 1
            ' is the first row of that list.
            reseau_nom(scenario_i) = contenu_du_fichier_txt_csv_en_tableau(num_ligne_premier_reseau + reseau_num(scenario_i) - 1, colonne)
        Next

    End Sub

End Class
