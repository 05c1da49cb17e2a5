Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'contenu_du_fichier_txt_csv_en_tableau(,) : tableau de string 2D 
    '=> contient l'ensemble des données d'un fichier .txt .csv d'entrée en format TexBox
    'dimension 1 = n° de filed
    'dimension 2 = line_nb

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''' PROCEDURES VERBOSE LOG FILE ET WARNING ''''''''''''''''''''''''''''''
    Public Sub Affichage_verbose_log_fenetre_log_retour_ligne(mon_bool_affichage_fenetre As Boolean, mon_bool_log_file As Boolean, mon_bool_retour_ligne As Boolean, texte_a_ajouter As String)

        If mon_bool_retour_ligne = True Then
            texte_a_ajouter = texte_a_ajouter & string_de_fin_de_ligne
        End If

        If mon_bool_affichage_fenetre = True Then
            texte_complet_de_la_fenetre_verbose = texte_complet_de_la_fenetre_verbose & texte_a_ajouter
            TextBox1.Text = texte_complet_de_la_fenetre_verbose
            ' Refresh repaints at once, so messages show during long loops that do not let the
            ' message loop run.
            TextBox1.Refresh()
        End If

        If mon_bool_log_file = True Then
            texte_complet_du_fichier_log_str = texte_complet_du_fichier_log_str & texte_a_ajouter
        End If

    End Sub
    Public Sub Proc_warning_non_critical_without_termination(my_local_message As String)
        ' MsgBox is modal: execution waits here until the user closes the box, then the caller
        ' carries on.
        MsgBox("WARNING - " & my_local_message)
    End Sub
    Public Sub Proc_warning_critical_and_termination(my_local_message As String)
        ' End stops the process at once: no Finally blocks, Dispose or FormClosing code run, and
        ' whatever is held only in texte_complet_du_fichier_log_str is lost.
        MsgBox("CRITICAL WARNING - " & my_local_message)
        End
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    ''' <summary>
    ''' Each ReDim without Preserve drops the old contents and leaves a one- or two-element array,
    ''' so the large tables can be reclaimed. Any later use must ReDim them to full size first,
    ''' since indexes past 0 or 1 raise IndexOutOfRangeException.
    ''' </summary>
    Public Sub Free_memory_ne_marche_pas()
        'Libère la mémoire des tableaux N-dim statiques (ne marche pas pour les tableaux dynamiques)

        ReDim noeud(0)
        ReDim type_input_trips_mode(0)
        ReDim sub_mode_parent_autorise_dans_la_matrice(0, 0)
        ReDim zone(0)
        ReDim categorie_troncons(0)
        ReDim link_1_fixe(0)
        ReDim link_2_suite(1, 1)


        ' 2 x 2 x 2 x 2 = 16 Doubles remain in place of the per-section flow table.
        ReDim debits_mode_veh_output_link(1, 1, 1, 1)
        'debits_mode_veh_output_link => Public...() => Dim debits_mode_veh_output_link(Row_maxval_link,Row_maxval_type_input_trips_mode,Row_maxval_type_parent,Row_maxval_sub_parent) As Double
        'Row_maxval_link = Maxval(Row_max_link) + 1
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_type_parent = Maxval(Row_max_parent_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim debits_uvp_link(1, 1, 1)
        'debits_uvp_link => Public...() => Dim debits_uvp_link(Row_maxval_link,Row_maxval_parent_ou_autonome,Row_maxval_sub_parent) As Double
        'Row_maxval_link = Maxval(Row_max_link) + 1
        'Row_maxval_parent_ou_autonome = Maxval(Row_max_parent_ou_autonome) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim debits_uvp_link(1, 1, 1)
        'debits_uvp_link => Public...() => Dim debits_uvp_link(Row_maxval_link,Row_maxval_parent_ou_autonome,Row_maxval_sub_parent) As Double
        'Row_maxval_link = Maxval(Row_max_link) + 1
        'Row_maxval_parent_ou_autonome = Maxval(Row_max_parent_ou_autonome) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim coeff_mult_largeur_trait_dbl(1)
        'coeff_mult_largeur_trait_dbl => Public...() => Dim coeff_mult_largeur_trait_dbl(Row_maxval_type_input_trips_mode) As Double
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim somme_matrice_input(1)
        'somme_matrice_input => Public...() => Dim somme_matrice_input(Row_maxval_type_input_trips_mode) As Double 'Nota: on ne stocke pas la matrice elle meme du fait de ses grandes dimensions
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim nbre_trajets_de_la_matrice_pour_type_veh_output(1, 1)
        'nbre_trajets_de_la_matrice_pour_type_veh_output => Public...() => Dim nbre_trajets_de_la_matrice_pour_type_veh_output(Row_maxval_type_input_trips_mode,Row_maxval_sub_parent) As Double
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim metres_totaux_parcourus(1, 1)
        'metres_totaux_parcourus => Public...() => Dim metres_totaux_parcourus(Row_maxval_type_input_trips_mode,Row_maxval_sub_parent) As Long
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim temps_total_trajets_en_s(1, 1)
        'temps_total_trajets_en_s => Public...() => Dim temps_total_trajets_en_s(Row_maxval_type_input_trips_mode,Row_maxval_sub_parent) As Double
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim temps_total_trajets_en_h(1, 1)
        'temps_total_trajets_en_h => Public...() => Dim temps_total_trajets_en_h(Row_maxval_type_input_trips_mode,Row_maxval_sub_parent) As Long
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim longueur_moy_trajet_en_m(1, 1)
        'longueur_moy_trajet_en_m => Public...() => Dim longueur_moy_trajet_en_m(Row_maxval_type_input_trips_mode,Row_maxval_sub_parent) As Integer
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim longueur_voies_reseau_en_m(1)
        'longueur_voies_reseau_en_m => Public...() => Dim longueur_voies_reseau_en_m(Row_maxval_type_input_trips_mode) As Long
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim longueur_bandes_reseau_en_m(1)
        'longueur_bandes_reseau_en_m => Public...() => Dim longueur_bandes_reseau_en_m(Row_maxval_type_input_trips_mode) As Long
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim IK_voie(1)
        'IK_voie => Public...() => Dim IK_voie(Row_maxval_type_input_trips_mode) As Integer
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim IK_bande(1)
        'IK_bande => Public...() => Dim IK_bande(Row_maxval_type_input_trips_mode) As Integer
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim temps_moy_d_un_trajet_en_min(1, 1)
        'temps_moy_d_un_trajet_en_min => Public...() => Dim temps_moy_d_un_trajet_en_min(Row_maxval_type_input_trips_mode,Row_maxval_sub_parent) As Integer
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1
        'Row_maxval_sub_parent = Maxval(Row_max_sub_parent_veh) + 1

        ReDim dist_totale_parcourue_en_km_TV(1)
        'dist_totale_parcourue_en_km_TV => Public...() => Dim dist_totale_parcourue_en_km_TV(Row_maxval_type_input_trips_mode) As Double
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim row_link_de_l_arbo(1)
        'row_link_de_l_arbo => Public...() => Dim row_link_de_l_arbo(Row_maxval_type_input_trips_mode) As Integer
        'Row_maxval_type_input_trips_mode = Maxval(Row_max_type_input_trips_mode) + 1

        ReDim nombre_de_branches_du_carrefour(1, 1)
        'nombre_de_branches_du_carrefour => Public...() => Dim nombre_de_branches_du_carrefour(Row_maxval_lien_id_noeud,Row_maxval_sens_allant_au_ceneau) As Integer
        'Row_maxval_lien_id_noeud = Maxval(Row_max_lien_id_noeud) + 1 => 0 = Node from HighSpeed network, 1 = Node from Initial network
        'Row_maxval_sens_allant_au_carrefour =  2 => (0 = egress, 1 = ingress)
    End Sub

    ''' <summary>
    ''' ReDim (0, 0) keeps a single empty cell; the file contents are discarded, so the file has to
    ''' be read again before its fields are used.
    ''' </summary>
    Public Sub Free_le_tableau_string_a_partir_d_un_fichier_d_entree_csv()
        'Redimensionne le tableau = 1 element afin de le Free
        ReDim contenu_du_fichier_txt_csv_en_tableau(0, 0)
    End Sub
    Public Sub Fenetre_Choix_Dossier_section()
        'Permet à l'utilsiateur de choisir un dossier "section" à convertir quand il clique sur Lancer la conversion
        Dim dialog_vue_explorateur As New System.Windows.Forms.FolderBrowserDialog
        ' The dialog opens on the current working directory.
        dialog_vue_explorateur.SelectedPath = My.Computer.FileSystem.CurrentDirectory() '<= Permet de déterminer la vue par defaut du dialog
        'display the dialog
        Try
            ' Set the root folder where browsing starts from.
            dialog_vue_explorateur.RootFolder = Environment.SpecialFolder.Desktop
            'Launch the dialog by clicking on OK button
            If dialog_vue_explorateur.ShowDialog() = Windows.Forms.DialogResult.OK Then
                'Give the selected path
                dossier_parent_identifie = dialog_vue_explorateur.SelectedPath
            Else
                ' dossier_parent_identifie is a String, so the 0 is stored as the text "0";
                ' callers get "0" on Cancel and on any error raised by the dialog.
                dossier_parent_identifie = 0
            End If
        Catch
            ' The bare Catch swallows every exception, so the Dispose below is reached on all
            ' paths.
            dossier_parent_identifie = 0
        End Try
        'Free the GUI dialog from memory
        dialog_vue_explorateur.Dispose()
    End Sub
    ''' <summary>
    ''' One record per node row in noeud.
    ''' </summary>
    Public Structure Noeuds
        Public noeud_existe As Boolean
        Public wkt_noeud As String
        Public id_noeud As Integer
        Public x_qgis As Integer
        Public y_qgis As Integer
        Public x_pour_affichage As Integer
        Public y_pour_affichage As Integer
        Public est_une_zone As Boolean
        Public row_zone As Integer
        Public id_zone As Integer
        Public est_impasse As Boolean
        Public type_intersection As String
        Public Nbre_de_links_partant As Integer
        Public Nbre_de_links_arrivant As Integer
        Public de_construction As Boolean
        Public nbre_de_troncons As Integer

    End Structure

    ''' <summary>
    ''' Fixed data for one section, one record per row of link_1_fixe.
    ''' </summary>
    Public Structure Links_part_1_fixe
        Public row_du_link As Integer
        Public id_qgis_link As Integer
        Public link_wkt_troncon_str As String
        Public row_category As Integer
        Public capacity As Integer
        Public cost_factor_x100_troncon_VL As Integer
        Public cost_factor_x100_troncon_PL As Integer
        Public cost_factor_x100_troncon_TC As Integer
        Public vitesse_en_ms_a_vide As Double
        Public tps_s_parcours_a_vide As Double
        Public connecte_une_zone As Boolean
        Public id_zone_connectee As Integer
        Public row_zone_connectee As Integer
        Public longueur_reelle_en_m As Integer
        Public longueur_a_vol_d_oiseau_en_m As Integer
        Public est_autoroute_ou_denivele As Boolean
        Public largeur_dm As Byte
        Public est_arbo As Byte
        Public noeud_debut_X As Double
        Public noeud_debut_Y As Double
        Public noeud_fin_X As Double
        Public noeud_fin_Y As Double
        Public nombre_de_links_sens_unique_partant As Integer
        ''' <summary>
        ''' Whole degrees set by Calcul_angle_absolu_en_degre_des_links: (-180, +180], or [-180,
        ''' +180) when y_inverses is 2.
        ''' </summary>
        Public angle_absolu_sens_trigo_en_deg As Integer

    End Structure

    Public Structure Links_2_suite
        Public est_ouvert_a_la_circulation_des_veh_VL_PL As Boolean
        Public priority As Byte
        Public vitesse_en_ms_en_charge As Double
        Public tps_parcours_en_charge_en_s As Double
        Public comptages_a_utiliser As Integer
        Public comptages_hpm As Integer
        Public comptages_jo As Integer
        Public comptages_hps As Integer
    End Structure
    'debits_mode_veh_output_link(Row_maxval_link,Row_maxval_type_input_trips_mode,Row_maxval_type_parent,Row_maxval_sub_parent)
    'debits_uvp_link(Row_maxval_link,Row_maxval_parent_ou_autonome,Row_maxval_sub_parent)

    'Pour km parcourus par les veh dans le réseau
    Public Structure Zones
        Public row_troncon_arrivant As Integer
        Public row_troncon_partant As Integer
        Public x_qgis As Integer
        Public y_qgis As Integer
        Public id_zone As Integer
    End Structure
    Public Structure Categories_troncon
        Public id As Integer
        Public autoroute_ou_denivele As Boolean
        Public capacity_heure As Integer
        Public capacity_jour As Integer
        Public priority As Byte
        Public vitesse_en_ms_a_vide As Double
        Public category_cost_factor_x100_VL As Integer
        Public category_cost_factor_x100_PL As Integer
        Public category_cost_factor_x100_TC As Integer
        Public type_function_q_v As Integer
    End Structure

    Public Sub Calcul_angle_absolu_en_degre_des_links()
        ' Row 0 is never processed. The loop counter and the deltas are public form fields, so
        ' after the call row_link_i equals row_max_link + 1 and delta_x, delta_y hold the last
        ' section's values. Both node row tables need an entry for every row from 1 to
        ' row_max_link.
        For row_link_i = 1 To row_max_link
            ' Display coordinates are used, not x_qgis, so the heading follows the on-screen
            ' layout. The direction runs from the departure node to the arrival node; swapping
            ' them turns the angle by 180 degrees.
            delta_x = noeud(noeud_row_arrivee_du_row_link(row_link_i)).x_pour_affichage
            delta_x = delta_x - noeud(noeud_row_depart_du_row_link(row_link_i)).x_pour_affichage
            delta_y = noeud(noeud_row_arrivee_du_row_link(row_link_i)).y_pour_affichage
            delta_y = delta_y - noeud(noeud_row_depart_du_row_link(row_link_i)).y_pour_affichage
            angle_absolu_du_link = 0

            'CALCUL EN DEGRES ENTRE 0 ET 180 dans sens antihoraire OU 0 ET -180 dans sens horaire 
            If delta_x = 0 Then
                If delta_y > 0 Then
                    angle_absolu_du_link = Math.PI / 2
                End If
                If delta_y < 0 Then
                    angle_absolu_du_link = -1 * Math.PI / 2
                End If
            End If
            If delta_y = 0 Then
                If delta_x > 0 Then
                    angle_absolu_du_link = 0
                End If
                If delta_x < 0 Then
                    angle_absolu_du_link = -1 * Math.PI
                End If
            End If
            ' Each quadrant feeds Atan a positive ratio, so Atan returns between 0 and 90 degrees
            ' before the quadrant offset. The deltas are Integer, but / gives a Double, so the
            ' ratio is not truncated.
            If delta_x > 0 And delta_y > 0 Then
                angle_absolu_du_link = delta_y / delta_x
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
            End If
            If delta_x < 0 And delta_y > 0 Then
                ' Here the ratio is -dx/dy, so Atan measures from the +y axis and adding 90
                ' degrees brings it back to the +x axis.
                angle_absolu_du_link = (-1 * delta_x) / delta_y
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link + (Math.PI / 2)
            End If
            If delta_x > 0 And delta_y < 0 Then
                ' The ratio is dx/-dy, measured from the -y axis; subtracting 90 degrees gives a
                ' result between -90 and 0.
                angle_absolu_du_link = (delta_x) / -delta_y
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link - (Math.PI / 2)
            End If
            If delta_x < 0 And delta_y < 0 Then
                ' Both deltas are negative, so dy/dx is positive; adding 180 gives 180 to 270
                ' degrees, later folded into -180 to -90.
                angle_absolu_du_link = (delta_y) / delta_x
                angle_absolu_du_link = Math.Atan(angle_absolu_du_link)
                angle_absolu_du_link = angle_absolu_du_link + Math.PI
            End If
            'Conversion en 360°'
            angle_absolu_du_link = angle_absolu_du_link * 180 / Math.PI
            'Standardiser les angles entre -180 et +180  Pour avoir le link avec la plus petite deviation dans le calcul du tracé
            If angle_absolu_du_link > 180 Then
                angle_absolu_du_link = angle_absolu_du_link - 360
            End If
            ' A section pointing straight left gets -180 from the branch above and is moved here
            ' to +180, so before the sign flip every angle lies in (-180, +180]. Example: delta_x
            ' = -1, delta_y = -1 gives 45 + 180 = 225 degrees, stored as -135.
            If angle_absolu_du_link <= -180 Then
                angle_absolu_du_link = angle_absolu_du_link + 360
            End If
            ' Only the value 2 mirrors the angle; any other value keeps it as computed. After the
            ' flip +180 becomes -180, so the range turns into [-180, +180).
            If y_inverses = 2 Then
                angle_absolu_du_link = -1 * angle_absolu_du_link
            End If
            ' The field is an Integer, so the Double angle is rounded on assignment. Example:
            ' delta_x = -3, delta_y = 4 gives 36.87 + 90 = 126.87, and 127 is stored.
            Me.link_1_fixe(Me.row_link_i).angle_absolu_sens_trigo_en_deg = angle_absolu_du_link

        Next
    End Sub

    Public Structure Types_input_trips_modes
        Public row As Integer
        Public name_as_string As String
        Public la_matrice_existe As Boolean
        Public coeff_mult_matrix As Integer
        Public est_type_trajet_entierement_VL As Boolean
        Public est_type_trajet_entierement_PL As Boolean
        Public est_type_trajet_entierement_TC As Boolean
        Public est_type_trajet_map As Boolean
        Public est_type_trajet_combine_VL_TC As Boolean
        Public id_row_sub_parent_1 As Integer
        Public id_row_sub_parent_2 As Integer
    End Structure
    Public Structure Types_parent_mode
        Public row As Integer
        Public id As Integer
        Public name_x As String
    End Structure

    Public Structure Types_sub_parent_veh
        Public row As Integer
        Public id_row As Integer
        Public name_as_string As String
        Public row_parent As Integer
        Public coeff_tv As Double
        Public coeff_uvp As Double
        Public parent_VL As Boolean
        Public parent_PL As Boolean
        Public parent_TC As Boolean
        Public parent_MaP As Boolean
    End Structure

    Public Structure Pole_d_echanges
        Public id_pole_d_echange As Integer
        Public x_qgis As Integer
        Public y_qgis As Integer
    End Structure
End Class
