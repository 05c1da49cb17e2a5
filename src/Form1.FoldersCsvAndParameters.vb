' Holds the Form1 helpers that find the model folder, build timestamp and run-number strings,
' create output folders, parse semicolon-separated text into the shared two-dimensional string
' array contenu_du_fichier_txt_csv_en_tableau, validate its cells and load numeric settings from
' fixed rows of that array. Parsing and reading share state: a loader sets
' nom_du_fichier_csv_sans_l_extension, fills the array, then pulls each cell through
' Function_recupere_integer_strict_positif_cell_line_col, whose error messages quote that name.
' Folder names from Charge_les_noms_lang_des_repertoires_csv must be loaded before
' Cree_dossier_des_matrices_calees uses column_folder_text(14). The file also holds geometry
' helpers (distances, nearest network node, WKT stripping) and checks on the node potentials from
' shortest-path searches.
Option Strict On
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Accepts dossier_parent_initial as the application folder only when scenarios_parameters.xlsx
    ''' sits in it; otherwise dossier_parent_identifie keeps its earlier value, and the log line
    ''' shows whichever folder results.
    ''' </summary>
    Sub Identifie_le_repertoire_de_l_appli_inutilise()

        'Le repertoire de l'appli

        'Teste si les fichiers de parametres sont bien dans le repertoire de l'appli
        If System.IO.File.Exists(dossier_parent_initial + "scenarios_parameters.xlsx") Then
            ' The file name is appended with no separator, so dossier_parent_initial must already
            ' end with a backslash for the test to find the file.
            dossier_parent_identifie = dossier_parent_initial
        End If

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Le repertoire de l'appli ou il faut mettre le fichier " + Chr(39) + "parametres" + Chr(39) + " et les repertoires : " + dossier_parent_identifie)

    End Sub

    ''' <summary>
    ''' Lets the user pick the model folder through the folder dialog, then makes
    ''' dossier_parent_identifie the process working directory so relative paths used later resolve
    ''' against it.
    ''' </summary>
    Sub Fenetre_de_recuperation_du_repertoire_de_la_modelisation()

        'Le repertoire de la modelisation

        Fenetre_Choix_Dossier_section()

        System.IO.Directory.SetCurrentDirectory(dossier_parent_identifie)

    End Sub

    ''' <summary>
    ''' Takes the process's current working directory as the model folder, with no dialog and no
    ''' check that the expected input folders exist.
    ''' </summary>
    Sub Recupere_automatiquement_le_repertoire_de_la_modelisation()

        dossier_parent_identifie = System.IO.Directory.GetCurrentDirectory

        System.IO.Directory.SetCurrentDirectory(dossier_parent_identifie)

    End Sub

    ''' <summary>
    ''' Fills the shared timestamp strings used in output file names, padding month, day, hour and
    ''' minute to two digits.
    ''' </summary>
    Sub Recupere_la_date_actuelle()

        'Recupere la date actuelle
        Dim maintenant As DateTime = System.DateTime.Now

        ' Subtracting 2000 keeps two year digits only from 2010 to 2099; earlier years give a
        ' single digit, because the year is not padded.
        annee_as_string = CStr(maintenant.Year - 2000)

        month_as_string = CStr(maintenant.Month)
        If maintenant.Month < 10 Then month_as_string = "0" + month_as_string

        day_as_string = CStr(maintenant.Day)
        If maintenant.Day < 10 Then day_as_string = "0" + day_as_string

        hour_as_string = CStr(maintenant.Hour)
        If maintenant.Hour < 10 Then hour_as_string = "0" + hour_as_string


        min_as_string = CStr(maintenant.Minute)
        If maintenant.Minute < 10 Then min_as_string = "0" + min_as_string

        ' For month 3, day 7, hour 9 and minute 5, the three stamps end in 0307_09h05, 0307_09h
        ' and 0307, each preceded by the year digits.
        date_nom_fichier_avec_les_minutes = annee_as_string + month_as_string + day_as_string + "_" + hour_as_string + "h" + min_as_string

        date_nom_fichier_sans_les_minutes = annee_as_string + month_as_string + day_as_string + "_" + hour_as_string + "h"

        date_nom_fichier_sans_les_heures = annee_as_string + month_as_string + day_as_string

        'def end

    End Sub

    ''' <summary>
    ''' Stops the program when the input base folder is missing under the model folder, since every
    ''' later input path is built from that combination.
    ''' </summary>
    Sub Verifie_que_le_prog_est_dans_le_bon_directory()

        ' Plain concatenation: dossier_parent_identifie and dossier_input_base must carry the
        ' separators between them.
        directory_avec_chemin_complet = dossier_parent_identifie + dossier_input_base

        If My.Computer.FileSystem.DirectoryExists(directory_avec_chemin_complet) = False Then

            Proc_warning_critical_and_termination("There is no directory \_in_traffic_model_data\ in the directory of the program. Move the program in the directory of your project")

        End If

    End Sub

    ''' <summary>
    ''' Creates the folder only when it is absent, so calling it on an existing folder leaves that
    ''' folder and its contents untouched; missing parent folders are created along the way.
    ''' </summary>
    Sub Cree_directory_only_if_doesn_t_exist(ByVal nom_du_directory_local As String)

        If My.Computer.FileSystem.DirectoryExists(nom_du_directory_local) = False Then

            My.Computer.FileSystem.CreateDirectory(nom_du_directory_local)

        End If

    End Sub

    ''' <summary>
    ''' Sets version_du_programme_as_str to the name, without extension, of an executable found in
    ''' the model folder; with several executables the last one enumerated wins, and with none the
    ''' value stays empty.
    ''' </summary>
    Sub Recupere_la_version_du_programme()

        nom_complet_du_dossier_numero_du_run = dossier_parent_identifie

        version_du_programme_as_str = ""

        For Each fichier_txt In System.IO.Directory.GetFiles(nom_complet_du_dossier_numero_du_run, "*" + ".exe")

            version_du_programme_as_str = Path.GetFileNameWithoutExtension(fichier_txt)

        Next

        'end def

    End Sub

    ''' <summary>
    ''' Keeps a persistent run counter as the name of an empty .txt file in the run_number folder:
    ''' it reads the stored number, deletes that file and writes a file named one higher.
    ''' </summary>
    Sub Numero_du_run()

        nom_complet_du_dossier_numero_du_run = dossier_parent_identifie + "\run_number"

        Cree_directory_only_if_doesn_t_exist(nom_complet_du_dossier_numero_du_run)

        ' The default used when the folder holds no .txt file, so a first run reports 1 and leaves
        ' 2.txt behind for the next run.
        Numero_du_run_as_str = "1"

        ' Every .txt file found is deleted, and the last name enumerated becomes the run number;
        ' for example, a folder holding 7.txt gives run 7 and ends up holding only 8.txt.
        For Each fichier_txt In System.IO.Directory.GetFiles(nom_complet_du_dossier_numero_du_run, "*" + ".txt")

            Numero_du_run_as_str = Path.GetFileNameWithoutExtension(fichier_txt)

            ' The path is rebuilt from the file name plus extension_txt rather than taken from
            ' fichier_txt, so extension_txt must match the .txt filter for the right file to go.
            System.IO.File.Delete(nom_complet_du_dossier_numero_du_run + "\" + Numero_du_run_as_str + extension_txt)

        Next

        'incremente  de 1 le run en cours
        Dim writer As New System.IO.StreamWriter(nom_complet_du_dossier_numero_du_run + "\" + CStr(CInt(Numero_du_run_as_str) + 1) + extension_txt)

        ' Closing the empty writer is enough to create the marker file on disk.
        writer.Close()

        'end def

    End Sub

    ''' <summary>
    ''' Creates the SVG network output folder and its sub-folder for trees; neither path is set
    ''' here, so both must be assigned before the call.
    ''' </summary>
    Sub Cree_dossier_des_resultats_svg()

        Cree_directory_only_if_doesn_t_exist(dossier_reseau_output_svg)

        Cree_directory_only_if_doesn_t_exist(dossier_reseau_output_arbos_svg)

    End Sub

    Sub Cree_dossier_des_resultats_qgis()

        Cree_directory_only_if_doesn_t_exist(dossier_racine_output_result_qgis)

    End Sub

    ''' <summary>
    ''' The folder name comes from entry 14 of the language-dependent folder list, so
    ''' Charge_les_noms_lang_des_repertoires_csv must already have run.
    ''' </summary>
    Sub Cree_dossier_des_matrices_calees()

        dossier_racine_output_matrices_calees = dossier_parent_identifie + dossier_input_base + column_folder_text(14) + "\"

        Cree_directory_only_if_doesn_t_exist(dossier_racine_output_matrices_calees)

    End Sub

    ''' <summary>
    ''' Reads a semicolon-separated file (path given without its extension) into the shared array,
    ''' at most nbr_de_lignes_local2 lines and nbr_de_colonnes_local2 cells per line. It also sets
    ''' le_fichier_existe, nombre_de_lignes_du_fichier and nombre_de_colonnes_du_fichier for
    ''' callers.
    ''' </summary>
    Sub Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(nbr_de_lignes_local2 As Integer, nbr_de_colonnes_local2 As Integer, nom_fichier_csv_ss_extension_local As String)

        ' The array is indexed from 1; sizing it one larger in each direction leaves an unused row
        ' 0, column 0 and last row and column, which the clearing loop does not touch and which
        ' stay Nothing.
        ReDim contenu_du_fichier_txt_csv_en_tableau(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)

        'Remise a vide du tableau
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2

                contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = ""

            Next
        Next

        'Necessaire pour l'instatiation reader
        If System.IO.File.Exists(nom_fichier_csv_ss_extension_local + extension_csv) = True Then

            ' Callers can test this flag instead of the file, since a missing file only logs a
            ' message and leaves the array blank.
            le_fichier_existe = True

            'nbre de lignes utiles et col utiles dans le fichier source
            nombre_de_lignes_du_fichier = 0
            nombre_de_colonnes_du_fichier = 0

            'Ouverture du fichier source
            Dim reader As New System.IO.StreamReader(nom_fichier_csv_ss_extension_local + extension_csv)

            'Remplissage du tableau
            ligne = 0


            ' A blank line still consumes a row number because ligne is incremented before the
            ' emptiness test, so array rows match file line numbers including blank lines.
            Do Until reader.Peek = -1 Or ligne = nbr_de_lignes_local2

                ligne += 1

                Ligne_en_cours_as_string = reader.ReadLine

                If Ligne_en_cours_as_string <> "" Then

                    ' The added semicolon gives the last cell a terminator, so the character scan
                    ' below always stops on a separator within the string.
                    Ligne_en_cours_as_string = Ligne_en_cours_as_string + ";"

                    colonne = 0

                    Do

                        colonne += 1
                        nbre_car = -1
                        cellule_string = ""

                        ' Counts characters up to the first semicolon; nbre_car ends as the width
                        ' of the current cell.
                        Do

                            nbre_car += 1

                        Loop Until Ligne_en_cours_as_string.Substring(nbre_car, 1) = ";" Or nbre_car = Ligne_en_cours_as_string.Length

                        cellule_string = Ligne_en_cours_as_string.Substring(0, nbre_car)

                        ' Drops the cell and its semicolon; for the line x;12 the working string
                        ' becomes x;12; then 12; then empty, giving cells x and 12.
                        Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, nbre_car + 1)

                        contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = cellule_string

                    Loop Until Ligne_en_cours_as_string.Length = 0 Or colonne = nbr_de_colonnes_local2

                    ' Records the widest line seen; cells beyond the column limit are never read,
                    ' so the count is capped at nbr_de_colonnes_local2.
                    If colonne > nombre_de_colonnes_du_fichier Then nombre_de_colonnes_du_fichier = colonne

                End If

            Loop

            ' The count of lines consumed, blank ones included, which is at most
            ' nbr_de_lignes_local2.
            nombre_de_lignes_du_fichier = ligne


            'Fermeture du lecteur
            reader.Close()

        Else

            le_fichier_existe = False

            Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "There is NO file : " + nom_fichier_csv_ss_extension_local + extension_csv)

            'fin d'if
        End If

        'end def

    End Sub
    'def end

    Sub Redim_et_remplit_mon_tableau_a_partir_du_contenu_txt_brut_d_un_fichier_csv_passe_en_ressources_dans_propriete(nbr_de_lignes_local2 As Integer, nbr_de_colonnes_local2 As Integer, mon_contenu_txt_local As String)

        ' Same layout and clearing as the file reader, but the text comes from a string already in
        ' memory, and neither a row limit nor a column limit is applied, so the sizes passed must
        ' cover every line and cell of the content.
        ReDim contenu_du_fichier_txt_csv_en_tableau(nbr_de_lignes_local2 + 1, nbr_de_colonnes_local2 + 1)

        'Remise a vide du tableau
        For ligne = 1 To nbr_de_lignes_local2
            For colonne = 1 To nbr_de_colonnes_local2

                contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = ""

            Next
        Next

        ligne = 0
        colonne = 0

        ' The working copy shrinks by one line per pass; the outer loop ends when nothing is left.
        string_reste_du_fichier = mon_contenu_txt_local

        Do


            ligne += 1
            colonne = 1

            ' Lines end at each string_de_fin_de_ligne; an empty line between two line ends still
            ' takes a row, whose first cell is set to an empty string.
            position_du_premier_lr_fin_de_ligne = string_reste_du_fichier.IndexOf(string_de_fin_de_ligne)

            If position_du_premier_lr_fin_de_ligne >= 0 Then ' La chaine contient au moins une fin de ligne

                Ligne_en_cours_as_string = string_reste_du_fichier.Substring(0, position_du_premier_lr_fin_de_ligne)

                ' Skips the line plus two characters, so this relies on string_de_fin_de_ligne
                ' being exactly two characters long.
                string_reste_du_fichier = string_reste_du_fichier.Remove(0, position_du_premier_lr_fin_de_ligne + 2)


                Do

                    ' Unlike the file reader, no semicolon is appended, so a trailing semicolon
                    ' adds no empty cell: a;b; yields only a and b.
                    position_du_premier_pt_virgule_dans_la_chaine = Ligne_en_cours_as_string.IndexOf(";")

                    If position_du_premier_pt_virgule_dans_la_chaine >= 0 Then 'La chaine contient au moins un point virgule

                        contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string.Substring(0, position_du_premier_pt_virgule_dans_la_chaine)

                        Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, position_du_premier_pt_virgule_dans_la_chaine + 1)

                        colonne += 1

                    Else ' La chaine contient une seule cellule

                        contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string

                        Ligne_en_cours_as_string = ""

                    End If


                Loop Until Ligne_en_cours_as_string.Length = 0

            Else ' La chaine pointee ne contient plus de fin de ligne. On est donc sur la derniere

                ' Handles a last line that lacks a line end; text that ends with a line end is
                ' finished once the remainder becomes empty.
                If string_reste_du_fichier.Length > 0 Then 'Traite la derniere ligne

                    Ligne_en_cours_as_string = string_reste_du_fichier

                    string_reste_du_fichier = ""

                    Do

                        position_du_premier_pt_virgule_dans_la_chaine = Ligne_en_cours_as_string.IndexOf(";")

                        If position_du_premier_pt_virgule_dans_la_chaine >= 0 Then 'La chaine contient au moins un point virgule

                            contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string.Substring(0, position_du_premier_pt_virgule_dans_la_chaine)

                            Ligne_en_cours_as_string = Ligne_en_cours_as_string.Remove(0, position_du_premier_pt_virgule_dans_la_chaine + 1)

                            colonne += 1

                        Else ' La chaine contient une seule cellule

                            contenu_du_fichier_txt_csv_en_tableau(ligne, colonne) = Ligne_en_cours_as_string

                            Ligne_en_cours_as_string = ""

                        End If


                    Loop Until Ligne_en_cours_as_string.Length = 0

                Else

                    ' Reached for empty content: ligne is 1 but no cell is written, and the loop
                    ' exits.
                    string_reste_du_fichier = ""

                End If


            End If

        Loop Until string_reste_du_fichier.Length = 0


        'End def

    End Sub 'def end

    ''' <summary>
    ''' Returns True for any non-empty string; Nothing compares equal to an empty string under VB
    ''' string comparison, so it also gives False.
    ''' </summary>
    Function Cell_pas_vide(ByVal my_local_string As String) As Boolean

        Cell_pas_vide = False

        If my_local_string <> "" Then

            Cell_pas_vide = True

        End If

        'end def

    End Function

    ''' <summary>
    ''' Despite its name, returns True for any string of 1 to 12 characters that are all ASCII
    ''' digits, so 0 and 007 pass, while 12a, -3 or 1.5 fail and longer strings are rejected
    ''' outright.
    ''' </summary>
    Function Cell_est_integer_strictement_positif(ByVal my_local_string As String) As Boolean

        Cell_est_integer_strictement_positif = True

        If my_local_string.Length = 0 Then

            Cell_est_integer_strictement_positif = False

        End If


        If my_local_string.Length > 12 Then

            Cell_est_integer_strictement_positif = False

        End If

        If Cell_est_integer_strictement_positif = True And my_local_string.Length > 0 Then

            ' Consumes the string one character at a time and stops at the first non-digit.
            Do Until Cell_est_integer_strictement_positif = False Or my_local_string.Length = 0

                premier_caractere_de_la_chaine = my_local_string.Substring(0, 1)

                char_est_chiffre = False

                If premier_caractere_de_la_chaine = "0" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "1" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "2" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "3" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "4" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "5" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "6" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "7" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "8" Then char_est_chiffre = True
                If premier_caractere_de_la_chaine = "9" Then char_est_chiffre = True

                If char_est_chiffre = False Then Cell_est_integer_strictement_positif = False

                my_local_string = my_local_string.Remove(0, 1)

            Loop

        End If

        'end def

    End Function

    ''' <summary>
    ''' True only for a non-empty all-digit string; the value 0 also passes, since the digit check
    ''' does not look at the numeric value.
    ''' </summary>
    Function Cell_est_valide_et_non_nul(ByVal my_local_string As String) As Boolean


        Cell_est_valide_et_non_nul = False

        If Cell_pas_vide(my_local_string) Then

            If Cell_est_integer_strictement_positif(my_local_string) Then Cell_est_valide_et_non_nul = True

        End If

        'end def

    End Function

    ''' <summary>
    ''' Treats an empty cell as acceptable and otherwise applies the same all-digit test, so 12 and
    ''' empty both pass but x fails.
    ''' </summary>
    Function Cell_est_valide_ou_vide(ByVal my_local_string As String) As Boolean

        Cell_est_valide_ou_vide = False


        If Cell_pas_vide(my_local_string) Then

            If Cell_est_integer_strictement_positif(my_local_string) Then Cell_est_valide_ou_vide = True

        Else

            Cell_est_valide_ou_vide = True

        End If

        'end def

    End Function

    ''' <summary>
    ''' Reads one cell of the shared array, which a reader must already have filled, and converts it
    ''' when it is all digits; an empty or non-digit cell ends the program with a message naming the
    ''' row and the current file.
    ''' </summary>
    Function Function_recupere_integer_strict_positif_cell_line_col(ByVal mon_num_de_ligne_local As Integer, ByVal mon_num_de_colonne_local As Integer) As Integer

        Function_recupere_integer_strict_positif_cell_line_col = 0

        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(mon_num_de_ligne_local, mon_num_de_colonne_local)) Then

            If Cell_est_integer_strictement_positif(contenu_du_fichier_txt_csv_en_tableau(mon_num_de_ligne_local, mon_num_de_colonne_local)) Then

                ' The result is set only here; it stays 0 in every other path.
                Function_recupere_integer_strict_positif_cell_line_col = CInt(contenu_du_fichier_txt_csv_en_tableau(mon_num_de_ligne_local, mon_num_de_colonne_local))

            Else

                Proc_warning_critical_and_termination("Line " + CStr(mon_num_de_ligne_local) + " in " + nom_du_fichier_csv_sans_l_extension + " - Required a positive integer value")

            End If

        Else

            Proc_warning_critical_and_termination("Line " + CStr(mon_num_de_ligne_local) + " in " + nom_du_fichier_csv_sans_l_extension + " - Required a positive integer value")

        End If

        'end def

    End Function

    ''' <summary>
    ''' Truncates a decimal coordinate string to its integer part: each pass deletes the digits that
    ''' follow a point, at least one per pass, and 22 passes then remove up to 22 decimals.
    ''' </summary>
    Function Supprime_les_decimales_de_la_coordonnee_en_chaine(ByVal ma_coordonnee_xy_en_string As String) As String

        compteur = 1

        Do

            ' Replacements cascade within a pass: in 123.45, .4 becomes a point, giving 123.5,
            ' then .5 is removed too, giving 123.; the final step gives 123, truncating rather
            ' than rounding.
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".0", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".1", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".2", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".3", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".4", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".5", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".6", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".7", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".8", ".")
            ma_coordonnee_xy_en_string = ma_coordonnee_xy_en_string.Replace(".9", ".")

            compteur += 1

        Loop Until compteur > 22

        ' Removes every remaining point, including any with no digit after it.
        Supprime_les_decimales_de_la_coordonnee_en_chaine = ma_coordonnee_xy_en_string.Replace(".", "")

    End Function
    ''' <summary>
    ''' Scans all links for one arriving at the given node whose cost matches the drop in potential
    ''' within the tolerance, and returns that link's departure row, or 0 when none fits. Later
    ''' matches overwrite earlier ones, so the last link that qualifies wins.
    ''' </summary>
    Function Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL(ByVal row_noeud_x_arrivee As Integer) As Integer

        ' retourne le row noeud d'ou vient le chemin le plus court menant au row_noeud_in

        Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL = 0


        For row_link_i = 1 To row_max_link


            If noeud_id_arrivee_du_row_link(row_link_i) = row_noeud_x_arrivee Then

                ' Only links open to traffic in the current scenario_i are considered, and
                ' potentials are read for the first mode index only.
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                    If potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) < cout_gen_trajet_max Then

                        If potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) < cout_gen_trajet_max Then

                            ' Together with the next test this checks that the cost is within the
                            ' tolerance of the potential difference; with potentials 100 and 130,
                            ' a cost of 29.5 and a tolerance of 1.5, the gap is 0.5 and the link
                            ' qualifies.
                            If cout_generalise_troncon_uvp(row_link_i) <= tolerance_cout_gen_parcours_troncon + potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) - potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) Then

                                If cout_generalise_troncon_uvp(row_link_i) + tolerance_cout_gen_parcours_troncon >= potentiel_du_row_noeud_depuis_O(noeud_row_arrivee_du_row_link(row_link_i), 1) - potentiel_du_row_noeud_depuis_O(noeud_row_depart_du_row_link(row_link_i), 1) Then

                                    Fonction_row_noeud_precedent_du_chemin_le_plus_court_ne_sert_pas_ne_marche_que_pour_VL = noeud_row_depart_du_row_link(row_link_i)

                                End If

                            End If

                        End If
                    End If

                End If

            End If

        Next

    End Function
    ''' <summary>
    ''' Straight-line distance between the display coordinates of two node rows, rounded to an
    ''' Integer by CInt, which rounds halves to the even value; offsets of 3 and 4 give 5.
    ''' </summary>
    Function Fonction_distance_en_m_entre_deux_row_noeuds(ByVal row_noeud_x_depart As Integer, row_noeud_x_arrivee As Integer) As Integer

        Fonction_distance_en_m_entre_deux_row_noeuds = 0

        pipo_double_1 = noeud(row_noeud_x_arrivee).x_pour_affichage
        pipo_double_1 = pipo_double_1 - noeud(row_noeud_x_depart).x_pour_affichage
        pipo_double_1 = pipo_double_1 * pipo_double_1

        pipo_double_2 = noeud(row_noeud_x_arrivee).y_pour_affichage
        pipo_double_2 = pipo_double_2 - noeud(row_noeud_x_depart).y_pour_affichage
        pipo_double_2 = pipo_double_2 * pipo_double_2

        pipo_double_3 = pipo_double_1 + pipo_double_2
        pipo_double_3 = Math.Sqrt(pipo_double_3)

        Fonction_distance_en_m_entre_deux_row_noeuds = CInt(pipo_double_3)

        'End Def
    End Function
    ''' <summary>
    ''' Nearest-node search among network nodes only: rows up to row_max_zone are skipped, so zone
    ''' nodes must take the first rows of noeud.
    ''' </summary>
    Function Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance(ByVal mon_row_i_pole_correspondance_local As Integer) As Integer

        ' retourne le row_noeud_i le plus proche du pole de correspondance choisi dans la boucle

        Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance = 0

        dist_min_en_m = CLng(100000) ' arbitraire. donc un poleg de correspondance doit etre situe a moins de 100 km du noeud reseau auquel il va etre rattache

        For row_i_noeud = row_max_zone + 1 To row_max_noeud

            pipotage_double_1 = (noeud(row_i_noeud).x_qgis - pole_d_echange(mon_row_i_pole_correspondance_local).x_qgis) ^ 2
            pipotage_double_2 = (noeud(row_i_noeud).y_qgis - pole_d_echange(mon_row_i_pole_correspondance_local).y_qgis) ^ 2
            pipotage_double_4 = Math.Sqrt(pipotage_double_1 + pipotage_double_2)

            ' A strict comparison keeps the first node found at the smallest distance; if no node
            ' is closer than the starting threshold, the result stays 0.
            If pipotage_double_4 < dist_min_en_m Then

                dist_min_en_m = pipotage_double_4
                Function_le_row_du_noeud_reseau_le_plus_proche_du_pole_correspondance = row_i_noeud

            End If

        Next


    End Function
    ''' <summary>
    ''' Same search as for a transfer pole, but measured from the zone's coordinates and with a much
    ''' larger starting threshold.
    ''' </summary>
    Function Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone(ByVal mon_row_i_zone_local As Integer) As Integer

        ' retourne le row_noeud_i le plus proche du noeud zone chosi dans  la boucle

        Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone = 0

        dist_min_en_m = 10000000 ' arbitraire. donc un poleg de correspondance doit etre situe a moins de 10 000 km du noeud reseau auquel il va etre rattache

        For row_i_noeud = row_max_zone + 1 To row_max_noeud

            pipotage_double_1 = (noeud(row_i_noeud).x_qgis - zone(mon_row_i_zone_local).x_qgis) ^ 2
            pipotage_double_2 = (noeud(row_i_noeud).y_qgis - zone(mon_row_i_zone_local).y_qgis) ^ 2
            pipotage_double_4 = Math.Sqrt(pipotage_double_1 + pipotage_double_2)

            If pipotage_double_4 < dist_min_en_m Then

                dist_min_en_m = pipotage_double_4
                Function_le_row_du_noeud_reseau_le_plus_proche_du_noeud_zone = row_i_noeud

            End If

        Next

    End Function

    ''' <summary>
    ''' Reduces a WKT line or multi-line geometry to a bare coordinate list separated by spaces.
    ''' Removing LINESTRING first leaves MULTI and the brackets, which the next replacements strip,
    ''' so MULTILINESTRING ((1 2, 3 4)) becomes 1 2  3 4.
    ''' </summary>
    Function Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(ByVal ma_chaine_a_epurer_1_en_string As String) As String

        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace(Chr(34), "")

        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("LINESTRING ", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("MULTI", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("((", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("))", "")
        ' With several parts, the leftover single brackets between parts are dropped here, so all
        ' parts merge into one list of coordinates.
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace("(", "")
        ma_chaine_a_epurer_1_en_string = ma_chaine_a_epurer_1_en_string.Replace(")", "")

        Epure_la_string_WKT_des_links_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet = ma_chaine_a_epurer_1_en_string.Replace(",", " ")

    End Function

    ''' <summary>
    ''' Turns a WKT point such as POINT (1.5 2.5), quoted or not, into 1.5 2.5; decimals are kept.
    ''' </summary>
    Function Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet(ByVal ma_chaine_a_epurer_2_en_string As String) As String

        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace(Chr(34), "")

        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("POINT ", "")
        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace("(", "")
        ma_chaine_a_epurer_2_en_string = ma_chaine_a_epurer_2_en_string.Replace(")", "")

        Epure_la_string_WKT_des_points_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet = ma_chaine_a_epurer_2_en_string.Replace(",", " ")

    End Function
    ''' <summary>
    ''' True when the destination zone's node was reached by the last search, meaning its potential
    ''' is below cout_gen_trajet_max for either the ending sub-mode or the starting sub-mode index.
    ''' </summary>
    Function zone_dest_atteinte() As Boolean


        zone_dest_atteinte = False

        If potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), second_sub_mode_de_fin_de_trajet_possible) < cout_gen_trajet_max Or potentiel_du_row_noeud_depuis_O(noeud_row_de_la_zone_row_zone(row_zone_arrivee), sub_mode_de_debut_du_trajet) < cout_gen_trajet_max Then

            zone_dest_atteinte = True

        End If

        ' End Def


    End Function

    ''' <summary>
    ''' Parses the embedded folder-name text into a 120 by 10 table, then copies column column_lang
    ''' into column_folder_text, one entry per row; rows missing from the text stay empty because
    ''' the table was cleared first.
    ''' </summary>
    Sub Charge_les_noms_lang_des_repertoires_csv()

        Redim_et_remplit_mon_tableau_a_partir_du_contenu_txt_brut_d_un_fichier_csv_passe_en_ressources_dans_propriete(120, 10, contenu_du_Fichier_folders_name_en_txt)


        For ligne = 1 To 120

            column_folder_text(ligne) = ""

        Next

        For ligne = 1 To 120

            column_folder_text(ligne) = contenu_du_fichier_txt_csv_en_tableau(ligne, column_lang)

        Next

        'fin def

    End Sub

    ''' <summary>
    ''' Only sets the current file name to the messages file in program_parameters; nothing is read
    ''' here.
    ''' </summary>
    Sub Charge_les_messages_csv()


        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie + "\program_parameters\\" + "messages"


    End Sub

    ''' <summary>
    ''' Loads calculation settings from fixed rows of calcul_parameters, stopping the program if the
    ''' file is missing or if any required cell is empty or not all digits.
    ''' </summary>
    Sub Charge_les_parametres_de_calcul_du_prog_csv()


        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie + "\_in_traffic_model_data\parameters_csv\calcul_parameters"

        If System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension + extension_csv) = False Then

            Proc_warning_critical_and_termination("There is no file " + nom_du_fichier_csv_sans_l_extension + extension_csv)

        End If

        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(300, 30, nom_du_fichier_csv_sans_l_extension)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded : " + nom_du_fichier_csv_sans_l_extension + extension_csv)

        ' Every setting in this file is read from column 2 of its row.
        colonne = 2

        ' The first argument is the line number in the file, counting blank lines. Inserting a line
        ' in the file shifts every later parameter.
        choix_nombre_d_iterations = Function_recupere_integer_strict_positif_cell_line_col(3, colonne)

        taille_supp_de_fichier_matrice = Function_recupere_integer_strict_positif_cell_line_col(5, colonne)

        cell_string = contenu_du_fichier_txt_csv_en_tableau(9, colonne)

        If Cell_pas_vide(cell_string) Then

            ' The only setting read with CDbl after a non-empty check alone, so it may hold
            ' decimals; CDbl follows the current culture's decimal separator.
            block_de_flux_OD_min_a_affecter = CDbl(cell_string)

        Else

            Proc_warning_critical_and_termination("Line " + CStr(9) + " in " + nom_du_fichier_csv_sans_l_extension + " - Required a value")

        End If

        tps_en_s_de_parcours_min_d_un_troncon_a_vide = Function_recupere_integer_strict_positif_cell_line_col(10, colonne)

        longueur_max_chemin_parametre = Function_recupere_integer_strict_positif_cell_line_col(11, colonne)

        nbre_max_troncons = Function_recupere_integer_strict_positif_cell_line_col(13, colonne)

        ' Node capacity is twice the link capacity, so a limit of 5000 links allows 10000 nodes.
        nbre_max_de_noeuds = 2 * nbre_max_troncons

        num_id_noeud_max_limite = Function_recupere_integer_strict_positif_cell_line_col(15, colonne)

        nbre_max_category = Function_recupere_integer_strict_positif_cell_line_col(17, colonne)

        Nbre_d_iterations_max = Function_recupere_integer_strict_positif_cell_line_col(18, colonne)

        cout_gen_trajet_max = Function_recupere_integer_strict_positif_cell_line_col(19, colonne)

        tolerance_cout_gen_parcours_troncon = Function_recupere_integer_strict_positif_cell_line_col(20, colonne)
        ' The file stores the tolerance in tenths: 15 in the file gives 1.5.
        tolerance_cout_gen_parcours_troncon = tolerance_cout_gen_parcours_troncon / 10

        cout_gener_troncon_max_par_defaut = Function_recupere_integer_strict_positif_cell_line_col(21, colonne)

        coeff_tps_pour_cout_generalise_trajet = Function_recupere_integer_strict_positif_cell_line_col(25, colonne)

        id_max_categories = Function_recupere_integer_strict_positif_cell_line_col(27, colonne)

        distance_min_entre_2_noeuds_en_metre = Function_recupere_integer_strict_positif_cell_line_col(28, colonne)

        cout_correspondance_entre_VP_et_TC_en_MaP_2sens_indifferencie = Function_recupere_integer_strict_positif_cell_line_col(33, colonne)

        'end def

    End Sub

    ''' <summary>
    ''' Loads display and layout settings from fixed rows of other_parameters, with the same
    ''' missing-file and cell checks as the calculation settings, all from column 2.
    ''' </summary>
    Sub Charge_les_autres_parametres_du_prog_csv()


        nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie + "\_in_traffic_model_data\parameters_csv\other_parameters"

        If System.IO.File.Exists(nom_du_fichier_csv_sans_l_extension + extension_csv) = False Then

            Proc_warning_critical_and_termination("There is no file " + nom_du_fichier_csv_sans_l_extension + extension_csv)

        End If

        Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(300, 30, nom_du_fichier_csv_sans_l_extension)

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "> Loaded : " + nom_du_fichier_csv_sans_l_extension + extension_csv)

        colonne = 2

        ' All these settings pass through the all-digit check, so they cannot be negative, though
        ' 0 is accepted.
        y_inverses = Function_recupere_integer_strict_positif_cell_line_col(4, colonne)

        decalage_origine_x_en_m = Function_recupere_integer_strict_positif_cell_line_col(6, colonne)

        decalage_origine_y_en_m = Function_recupere_integer_strict_positif_cell_line_col(7, colonne)

        marge_des_graphes_en_metre = Function_recupere_integer_strict_positif_cell_line_col(8, colonne)

        noeud_isochrone = Function_recupere_integer_strict_positif_cell_line_col(12, colonne)

        seuil_min_tracage_ligne_desir = Function_recupere_integer_strict_positif_cell_line_col(13, colonne)

        num_colonne_du_premier_reseau_dans_fichier_reseau = Function_recupere_integer_strict_positif_cell_line_col(16, colonne)

        num_colonne_du_premier_reseau_dans_fichier_zone = Function_recupere_integer_strict_positif_cell_line_col(17, colonne)

        coeff_largeur_trait_x = Function_recupere_integer_strict_positif_cell_line_col(19, colonne)

        taille_texte_numero_noeud = Function_recupere_integer_strict_positif_cell_line_col(20, colonne)

        coeff_largeur_trait_flux = Function_recupere_integer_strict_positif_cell_line_col(21, colonne)

        coeff_taille_noeud = Function_recupere_integer_strict_positif_cell_line_col(22, colonne)

        'end def

    End Sub

End Class
