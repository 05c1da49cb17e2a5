' Derives network structures from shared Form1 arrays and checks them: the links arriving at each
' node, display coordinates moved into a positive frame, WKT coordinate strings cut to whole
' numbers, a pass count that sets nb_max_loop, origin-destination matrices read from CSV for the
' current scenario, and one connector link per zone in each direction. No method takes parameters
' or returns a value; each one reads and writes class-level fields such as noeud, link_1_fixe,
' zone and the matrix arrays. The callers must already have set row_max_noeud, row_max_link and
' row_max_zone and filled the link endpoint arrays. Redim_des_matrices has to run before
' Charge_les_matrices_du_scenario_i_en_cours, which also expects scenario_i to be set.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '    Menu traffic   TRAFFIC ###########################################################

    Public Sub Nombre_de_troncons_vers_et_depuis_noeuds()

        ' Builds the list of arriving links for each node. ReDim throws away any earlier counts,
        ' and index 0 stays unused because every loop starts at 1.
        ReDim nbre_de_troncons_arrivant_au_row_noeud(row_max_noeud)

        For row_i_noeud = 1 To row_max_noeud
            nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) = 0
        Next row_i_noeud

        ' Scans every link once for each node, so the cost is nodes × links. A link counts toward
        ' the node stored as its arrival node.
        For row_i_noeud = 1 To row_max_noeud
            For row_link_i = 1 To row_max_link
                If (noeud_row_arrivee_du_row_link(row_link_i) = row_i_noeud) Then
                    nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) = nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud) + 1
                End If
            Next row_link_i
        Next row_i_noeud

        ' The largest in-degree sets the second dimension of the table below, which makes every
        ' node's list fit.
        nbre_max_de_troncons_arrivants_a_un_noeud = 0
        For row_i_noeud = 1 To row_max_noeud
            If (nbre_max_de_troncons_arrivants_a_un_noeud < nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud)) Then
                nbre_max_de_troncons_arrivants_a_un_noeud = nbre_de_troncons_arrivant_au_row_noeud(row_i_noeud)
            End If
        Next row_i_noeud

        ' A slot left at 0 means no link, because real link rows start at 1.
        ReDim row_troncons_arrivants_au_row_noeud(row_max_noeud, nbre_max_de_troncons_arrivants_a_un_noeud)
        For row_i_noeud = 1 To row_max_noeud
            For i = 1 To nbre_max_de_troncons_arrivants_a_un_noeud
                row_troncons_arrivants_au_row_noeud(row_i_noeud, i) = 0
            Next i
        Next row_i_noeud

        ' Fills each node's slots in link-row order. For example, if node 5 is the arrival of
        ' links 2 and 7, then slot (5,1)=2, slot (5,2)=7, and the remaining slots stay 0.
        For row_i_noeud = 1 To row_max_noeud
            i = 0
            For row_link_i = 1 To row_max_link
                If (noeud_row_arrivee_du_row_link(row_link_i) = row_i_noeud) Then
                    i = i + 1
                    row_troncons_arrivants_au_row_noeud(row_i_noeud, i) = row_link_i
                End If
            Next row_link_i
        Next row_i_noeud

    End Sub


    Public Sub Calcul_coordonnees_des_noeuds_pour_affichage_svg()

        ' Copies the QGIS coordinates for every row, including nodes that do not exist, but later
        ' steps flip and shift only the nodes that exist.
        For row_i_noeud = 1 To row_max_noeud
            noeud(row_i_noeud).x_pour_affichage = noeud(row_i_noeud).x_qgis
            noeud(row_i_noeud).y_pour_affichage = noeud(row_i_noeud).y_qgis
        Next row_i_noeud

        ' The value 2 turns on the y flip, so north ends up at the top of the drawing.
        If (y_inverses = 2) Then
            For row_i_noeud = 1 To row_max_noeud
                If (noeud(row_i_noeud).noeud_existe) Then
                    noeud(row_i_noeud).y_pour_affichage = -1 * noeud(row_i_noeud).y_pour_affichage
                End If
            Next row_i_noeud
        End If

        ' Seeds the min and max with the last existing node; any existing node would do. If no
        ' node exists, the bounds keep whatever values they held before.
        For row_i_noeud = 1 To row_max_noeud
            If (noeud(row_i_noeud).noeud_existe) Then
                noeud_x_min = noeud(row_i_noeud).x_pour_affichage
                noeud_x_max = noeud(row_i_noeud).x_pour_affichage
                noeud_y_min = noeud(row_i_noeud).y_pour_affichage
                noeud_y_max = noeud(row_i_noeud).y_pour_affichage
            End If
        Next row_i_noeud

        For row_i_noeud = 1 To row_max_noeud
            If (noeud(row_i_noeud).noeud_existe) Then
                If (noeud(row_i_noeud).x_pour_affichage < noeud_x_min) Then noeud_x_min = noeud(row_i_noeud).x_pour_affichage
                If (noeud(row_i_noeud).x_pour_affichage > noeud_x_max) Then noeud_x_max = noeud(row_i_noeud).x_pour_affichage
                If (noeud(row_i_noeud).y_pour_affichage < noeud_y_min) Then noeud_y_min = noeud(row_i_noeud).y_pour_affichage
                If (noeud(row_i_noeud).y_pour_affichage > noeud_y_max) Then noeud_y_max = noeud(row_i_noeud).y_pour_affichage
            End If
        Next row_i_noeud

        ' Moves the smallest x and y to the origin offset plus the margin. For example, with x
        ' values of 1000 and 1500, an offset of 0 and a margin of 50, the nodes land at 50 and
        ' 550.
        For row_i_noeud = 1 To row_max_noeud
            If (noeud(row_i_noeud).noeud_existe) Then
                noeud(row_i_noeud).x_pour_affichage = noeud(row_i_noeud).x_pour_affichage - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
                noeud(row_i_noeud).y_pour_affichage = noeud(row_i_noeud).y_pour_affichage - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
            End If
        Next row_i_noeud

        ' The max has to be updated before the min, because it subtracts the old minimum; doing
        ' them the other way round would subtract a value that has already been shifted. In the
        ' example above, noeud_x_max becomes 550 and noeud_x_min becomes 50.
        noeud_x_max = noeud_x_max - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
        noeud_x_min = noeud_x_min - noeud_x_min + decalage_origine_x_en_m + marge_des_graphes_en_metre
        noeud_y_max = noeud_y_max - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre
        noeud_y_min = noeud_y_min - noeud_y_min + decalage_origine_y_en_m + marge_des_graphes_en_metre

        ' The frame adds a second margin past the far node. In the example, the width is 550 + 50
        ' = 600 and the frame runs from 0 to 600.
        amplitude_x_reseau = noeud_x_max + marge_des_graphes_en_metre
        amplitude_y_reseau = noeud_y_max + marge_des_graphes_en_metre
        cadre_reseau_x1_egal_0 = 0
        cadre_reseau_x2_positif = noeud_x_max + marge_des_graphes_en_metre
        cadre_reseau_y1_egal_0 = 0
        cadre_reseau_y2_positif = noeud_y_max + marge_des_graphes_en_metre

    End Sub

    Public Sub Arrondit_au_metre_les_coord_wkt_a_faire()

        ' Removes the decimals from each link's WKT string by truncating them; the code does no
        ' rounding. For example, "578608.75 6937344.2)" becomes "578608.5 …", then "578608. …",
        ' and then "578608 …".
        For row_link_i = 1 To row_max_link
            If (link_1_fixe(row_link_i).link_wkt_troncon_str.Contains(".")) Then

                Do While (link_1_fixe(row_link_i).link_wkt_troncon_str.Contains("."))
                    position_du_premier_point_dans_la_chaine = link_1_fixe(row_link_i).link_wkt_troncon_str.IndexOf(".")
                    If (position_du_premier_point_dans_la_chaine > 0) Then

                        ' Looks at the character right after the dot. A digit is deleted. A
                        ' separator (comma, space or closing parenthesis) means no digits are
                        ' left, so the dot itself is removed and the search moves on to the next
                        ' dot.
                        car_suivant = link_1_fixe(row_link_i).link_wkt_troncon_str.Substring(position_du_premier_point_dans_la_chaine + 1, 1)

                        If (car_suivant <> ",") And (car_suivant <> " ") And (car_suivant <> ")") Then
                            link_1_fixe(row_link_i).link_wkt_troncon_str = link_1_fixe(row_link_i).link_wkt_troncon_str.Remove(position_du_premier_point_dans_la_chaine + 1, 1)
                        Else
                            link_1_fixe(row_link_i).link_wkt_troncon_str = link_1_fixe(row_link_i).link_wkt_troncon_str.Remove(position_du_premier_point_dans_la_chaine, 1)
                        End If
                    End If
                Loop
            End If
        Next row_link_i
    End Sub

    Public Sub Recupere_coord_X_Y_debut_fin_troncon_seconde_methode_marche_avec_open_office_ou_libre_office_avec_et_ss_guillemet_pas_utilise()

        ' Splits the shared string ligne_wkt_expurgee into start and end coordinates. For "578608
        ' 6937344,578694 6937536", this gives start X 578608, start Y 6937344, end X 578694 and
        ' end Y 6937536. The string must contain a space and a comma, otherwise IndexOf returns -1
        ' and Remove throws.
        For row_link_i = 1 To row_max_link

            'LINESTRING(578608 6937344,578694 693Y7536)
            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(" "), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(" "))
            link_1_fixe(row_link_i).noeud_debut_X = coord_en_string

            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.IndexOf(" ") + 1)

            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(","), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(","))
            link_1_fixe(row_link_i).noeud_debut_Y = coord_en_string

            ' Cuts at the last comma, so only the final point is kept and any middle vertices are
            ' skipped.
            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.LastIndexOf(",") + 1)

            coord_en_string = ligne_wkt_expurgee.Remove(ligne_wkt_expurgee.IndexOf(" "), ligne_wkt_expurgee.Length - ligne_wkt_expurgee.IndexOf(" "))
            link_1_fixe(row_link_i).noeud_fin_X = coord_en_string

            ligne_wkt_expurgee = ligne_wkt_expurgee.Remove(0, ligne_wkt_expurgee.IndexOf(" ") + 1)

            coord_en_string = ligne_wkt_expurgee
            link_1_fixe(row_link_i).noeud_fin_Y = coord_en_string

        Next row_link_i
    End Sub

    Public Sub Calcul_de_la_dimension_brute_du_reseau()

        ' The result is counted in propagation passes, not in distances.
        diametre_du_reseau = 0 ' En nombre de troncons

        For row_zone_depart = 1 To row_max_zone
            If (zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart)) Then
                ' noeud_deja_atteint is shared and reset for each origin zone. Its size must cover
                ' row_max_noeud.
                For row_i_noeud = 1 To row_max_noeud
                    noeud_deja_atteint(row_i_noeud) = False
                Next row_i_noeud
                noeud_deja_atteint(noeud_row_de_la_zone_row_zone(row_zone_depart)) = True

                loop_i = 0
                ' Each pass goes over all links and marks the arrival of every link whose
                ' departure is already reached. A node marked earlier in the same pass can spread
                ' further in that same pass, so the pass count depends on the order of the links.
                ' It also includes the final pass in which nothing changes.
                Do
                    loop_i = loop_i + 1
                    aucun_cout_acces_noeud_modifie = True

                    For i = 1 To row_max_link
                        If (noeud_deja_atteint(noeud_row_depart_du_row_link(i)) = True) Then
                            If (noeud_deja_atteint(noeud_row_arrivee_du_row_link(i)) = False) Then
                                noeud_deja_atteint(noeud_row_arrivee_du_row_link(i)) = True
                                aucun_cout_acces_noeud_modifie = False

                            End If
                        End If
                    Next i
                    ' Stops after 200 passes. A count of 190 or more is then left out of the
                    ' maximum.
                    If (loop_i > 199) Then Exit Do
                Loop While (aucun_cout_acces_noeud_modifie = False)
                If loop_i < 190 Then
                    If diametre_du_reseau < loop_i Then
                        diametre_du_reseau = loop_i
                    End If
                End If
            End If
        Next row_zone_depart
        ' For example, the chain zone→A→B, with its links listed in that order, takes 2 passes:
        ' the first marks A and B, and the second finds nothing new.
        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Diameter of the network beetwen zones : " & diametre_du_reseau & " links (shortest paths beetwen x 1,5 et x 2,7)")

        ' Later path-building loops are bounded at three times this pass count.
        nb_max_loop = 3 * diametre_du_reseau
        '    Construction d'une aborescence 3 fois plus longue
    End Sub

    Public Sub Redim_des_matrices()

        'Redim des matrices type_veh_input
        ReDim matrices_type_veh_input(nbr_of_matrices_trips_input_utilisees, row_max_zone, row_max_zone)
        ReDim matrice_1_du_scenario(nbre_de_scenarios, row_max_zone, row_max_zone)
        ReDim flux_a_affecter_input_veh(row_max_zone, row_max_zone)
        ReDim flux_deja_affecte_pour_type_veh_input(nbr_of_matrices_trips_input_utilisees, row_max_zone, row_max_zone)
        ReDim total_flux_matrice_restant_a_affecter_apres_l_iteration_pour_type_veh_input(nbr_of_matrices_trips_input_utilisees)
        ReDim nombre_de_modes_autorises_dans_la_matrice(nbr_of_matrices_trips_input_utilisees)
    End Sub

    Public Sub Charge_les_matrices_du_scenario_i_en_cours()

        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "") '### VERBOSE ###

        ' Clears the file flags and all matrix values, so a matrix whose file is missing or
        ' skipped ends up all zero.
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            le_fichier_matrice_existe(num_matrice_trips_i) = False
        Next num_matrice_trips_i

        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            For row_i_zone = 1 To row_max_zone
                For row_j_zone = 1 To row_max_zone
                    matrices_type_veh_input(num_matrice_trips_i, row_i_zone, row_j_zone) = 0
                Next row_j_zone
            Next row_i_zone
        Next num_matrice_trips_i


        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If (type_input_trips_mode(num_matrice_trips_i).la_matrice_existe) Then

                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Matrix n° " & num_matrice_trips_i & " de " & nom_horizon_mat_as_string(scenario_i) & " - " & type_input_trips_mode(num_matrice_trips_i).name_as_string & " (" & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & extension_csv) '### VERBOSE ###

                ' The path is made of the parent folder, the input base, the matrix folder, the
                ' prefix, the horizon of scenario_i, the matrix name and the period. The reader
                ' adds the extension and fills contenu_du_fichier_txt_csv_en_tableau and
                ' le_fichier_existe.
                nom_du_fichier_csv_sans_l_extension = dossier_parent_identifie & dossier_input_base & repertoire_donnees_matrices_csv & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string

                ' ### Attention ici il faut charger les matrices pour TOUTES les zones ###
                Redim_et_remplit_un_tableau_string_a_partir_du_fichier_d_entree_csv_en_cours(row_max_zone + taille_supp_de_fichier_matrice, row_max_zone + taille_supp_de_fichier_matrice, nom_du_fichier_csv_sans_l_extension)


                If (le_fichier_existe = True) Then
                    le_fichier_matrice_existe(num_matrice_trips_i) = True
                End If

                If (le_fichier_matrice_existe(num_matrice_trips_i)) Then

                    ' A single flag array serves both origins and destinations, so an id that is
                    ' valid as an origin is also accepted as a destination.
                    For id_noeud = 1 To num_id_noeud_max
                        noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud) = False
                    Next id_noeud

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, "Zones matrice absente(s) du reseau : " & "Origine(s) : ") '### VERBOSE ###
                    nombre_de_destinations_de_la_matrice_csv(num_matrice_trips_i) = 0

                    ' Checks the zone id column. An id is kept only if it is at most
                    ' num_id_noeud_max and maps to a node that exists and is a zone; any other id
                    ' is written on the same log line.
                    For ligne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_premiere_valeur_matrice + ligne, colonne_des_numeros_zones))) Then
                            ' This counter counts the non-empty cells of the id column, which
                            ' means origin rows.
                            nombre_de_destinations_de_la_matrice_csv(num_matrice_trips_i) = nombre_de_destinations_de_la_matrice_csv(num_matrice_trips_i) + 1
                            id_noeud_depart = contenu_du_fichier_txt_csv_en_tableau(ligne_premiere_valeur_matrice + ligne, colonne_des_numeros_zones)
                            If (id_noeud_depart <= num_id_noeud_max) Then
                                If (noeud(row_noeud_du_id_noeud(id_noeud_depart)).noeud_existe And noeud(row_noeud_du_id_noeud(id_noeud_depart)).est_une_zone) Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_depart & " ") '### VERBOSE ###
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_depart & " ") '### VERBOSE ###
                            End If
                        End If
                    Next ligne

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " - Destination(s) : ") '### VERBOSE ###
                    ' Checks the header row of destination ids in the same way as the origins.
                    For colonne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_des_numeros_zones, colonne_premiere_valeur_matrice + colonne))) Then
                            id_noeud_arrivee = contenu_du_fichier_txt_csv_en_tableau(ligne_des_numeros_zones, colonne_premiere_valeur_matrice + colonne)
                            If (id_noeud_arrivee <= num_id_noeud_max) Then
                                If (noeud(row_noeud_du_id_noeud(id_noeud_arrivee)).noeud_existe And noeud(row_noeud_du_id_noeud(id_noeud_arrivee)).est_une_zone) Then
                                    noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee) = True
                                Else
                                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_arrivee & " ") '### VERBOSE ###
                                End If
                            Else
                                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, id_noeud_arrivee & " ") '### VERBOSE ###
                            End If
                        End If
                    Next colonne

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "") '### VERBOSE ###

                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Number of OD in the file matrice csv : " & nombre_de_destinations_de_la_matrice_csv(num_matrice_trips_i)) '### VERBOSE ###

                    ' Reads the values only for pairs in which both ids passed the checks above.
                    ' Cells outside those pairs stay 0.
                    For ligne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                        If Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_premiere_valeur_matrice + ligne, colonne_des_numeros_zones)) Then
                            id_noeud_depart = contenu_du_fichier_txt_csv_en_tableau(ligne_premiere_valeur_matrice + ligne, colonne_des_numeros_zones)
                            If (id_noeud_depart <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_depart)) Then
                                row_zone_depart = noeud(row_noeud_du_id_noeud(id_noeud_depart)).row_zone
                                For colonne = 0 To row_max_zone + taille_supp_de_fichier_matrice - 5
                                    If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_des_numeros_zones, colonne_premiere_valeur_matrice + colonne))) Then
                                        id_noeud_arrivee = contenu_du_fichier_txt_csv_en_tableau(ligne_des_numeros_zones, colonne_premiere_valeur_matrice + colonne)
                                        If (id_noeud_arrivee <= num_id_noeud_max AndAlso noeud_de_la_matrice_existe_dans_la_liste_des_noeuds_generateurs(id_noeud_arrivee)) Then
                                            row_zone_arrivee = noeud(row_noeud_du_id_noeud(id_noeud_arrivee)).row_zone
                                            ' Flows within a single zone are skipped, so the
                                            ' diagonal stays 0.
                                            If (row_zone_depart <> row_zone_arrivee) Then
                                                If (Cell_pas_vide(contenu_du_fichier_txt_csv_en_tableau(ligne_premiere_valeur_matrice + ligne, colonne_premiere_valeur_matrice + colonne))) Then
                                                    pipo_double_0 = contenu_du_fichier_txt_csv_en_tableau(ligne_premiere_valeur_matrice + ligne, colonne_premiere_valeur_matrice + colonne)
                                                    ' coeff_mult_matrix is a percentage. For example, a
                                                    ' cell of 250 with a coeff of 80 stores 200.
                                                    pipo_double_0 = pipo_double_0 * type_input_trips_mode(num_matrice_trips_i).coeff_mult_matrix / 100
                                                    If (pipo_double_0 > 0) Then
                                                        matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) = pipo_double_0
                                                    End If
                                                    ' A negative value is never written, so that cell
                                                    ' keeps the 0 it was given earlier; a warning is
                                                    ' logged and the run continues.
                                                    If (pipo_double_0 < 0) Then
                                                        Proc_warning_non_critical_without_termination("OD flux negative in Matrix n° " & num_matrice_trips_i & " " & type_input_trips_mode(num_matrice_trips_i).name_as_string & "! (replaced by 0)")
                                                    End If
                                                Else
                                                    ' An empty cell counts as a flow of 0.
                                                    matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee) = 0
                                                End If
                                            End If
                                        End If
                                    End If
                                Next colonne
                            End If
                        End If
                    Next ligne


                End If

            End If
        Next num_matrice_trips_i


        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            somme_matrice_input(num_matrice_trips_i) = 0
        Next num_matrice_trips_i

        ' Matrix 1 is copied for every zone pair even when its flag is off. The totals add up only
        ' the matrices whose flag is set.
        For row_zone_depart = 1 To row_max_zone
            For row_zone_arrivee = 1 To row_max_zone
                ' Matrix 1 is kept for each scenario for the zones table written after the loop.
                matrice_1_du_scenario(scenario_i, row_zone_depart, row_zone_arrivee) = matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)
                For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
                    If (type_input_trips_mode(num_matrice_trips_i).la_matrice_existe) Then
                        somme_matrice_input(num_matrice_trips_i) = somme_matrice_input(num_matrice_trips_i) + matrices_type_veh_input(num_matrice_trips_i, row_zone_depart, row_zone_arrivee)
                    End If
                Next num_matrice_trips_i
            Next row_zone_arrivee
        Next row_zone_depart


        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "") '### VERBOSE ###
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            If (type_input_trips_mode(num_matrice_trips_i).la_matrice_existe) Then
                If (le_fichier_matrice_existe(num_matrice_trips_i)) Then
                    Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "Matrix n° " & num_matrice_trips_i & "  -  " & prefixe_nom_fichier_matrice & nom_horizon_mat_as_string(scenario_i) & "_" & type_input_trips_mode(num_matrice_trips_i).name_as_string & "_" & periode_hpm_hps_jo_as_string & ".csv" & "   -   " & somme_matrice_input(num_matrice_trips_i) & " (" & type_input_trips_mode(num_matrice_trips_i).coeff_mult_matrix & "%) " & type_input_trips_mode(num_matrice_trips_i).name_as_string) '### VERBOSE ###
                End If
            End If
        Next num_matrice_trips_i

        ' Counts the parent sub-modes allowed for each matrix. More than 2 is only logged as an
        ' error, and the load goes on.
        For num_matrice_trips_i = 1 To nbr_of_matrices_trips_input_utilisees
            nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) = 0
            For type_sub_parent_i = 1 To nbr_of_sub_parent_modes
                If (sub_mode_parent_autorise_dans_la_matrice(num_matrice_trips_i, type_sub_parent_i) = True) Then
                    nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) = nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) + 1
                End If
            Next type_sub_parent_i
            If (nombre_de_modes_autorises_dans_la_matrice(num_matrice_trips_i) > 2) Then
                Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, "ERROR : More than 2 modes autorized in the matrix " & num_matrice_trips_i) '### VERBOSE ###
            End If
        Next num_matrice_trips_i

    End Sub

    Public Sub Verifications_des_valeurs_des_parametres_troncons_manquants()

        ' Neither scenario_i nor row_arbo_i is used in the tests, so each flagged link is reported
        ' once for every scenario and tree pair. When the loop ends, scenario_i is left at
        ' nbre_de_scenarios + 1.
        For scenario_i = 1 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                For row_arbo_i = 0 To nombre_d_arbo
                    ' A node row of 0 means the endpoint of the link was never resolved to a node.
                    If (noeud_row_depart_du_row_link(row_link_i) = 0) Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, ("WARNING - 1 Arghhh !!"))
                    End If
                    If (noeud_row_arrivee_du_row_link(row_link_i) = 0) Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, ("WARNING - 2 Arghhh !!"))
                    End If
                    ' Lengths must lie between 0 and 700000 m.
                    If (link_1_fixe(row_link_i).longueur_reelle_en_m < 0) Or (link_1_fixe(row_link_i).longueur_reelle_en_m > 700000) Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, ("WARNING - 3 Arghhh !!"))
                    End If
                    If (link_1_fixe(row_link_i).row_category = 0) Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, ("WARNING - 44 Arghhh !!"))
                    End If
                    ' A category row of 0 reads element 0 of categorie_troncons, so this test runs
                    ' even after warning 44.
                    If (categorie_troncons(link_1_fixe(row_link_i).row_category).id = 0) Then
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, ("WARNING - 4 Arghhh !!") & " - Link row : ")
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, False, " " & row_link_i)
                        Affichage_verbose_log_fenetre_log_retour_ligne(True, True, True, " category s row of link : " & link_1_fixe(row_link_i).row_category)
                    End If
                Next row_arbo_i
            Next row_link_i
        Next scenario_i
    End Sub

    Public Sub Calcul_troncon_connecteur_des_zones()
        ' Both connectors are reset first, so a zone whose node has no link keeps 0.
        For row_i_zone = 1 To row_max_zone
            zone(row_i_zone).row_troncon_partant = 0
            zone(row_i_zone).row_troncon_arrivant = 0
        Next row_i_zone

        ' Each later match overwrites the earlier one, so the highest-numbered link wins. For
        ' example, if links 4 and 9 leave the zone node, row_troncon_partant becomes 9.
        For row_zone_depart = 1 To row_max_zone
            For row_link_i = 1 To row_max_link
                If (noeud_row_depart_du_row_link(row_link_i) = noeud_row_de_la_zone_row_zone(row_zone_depart)) Then
                    zone(row_zone_depart).row_troncon_partant = row_link_i
                End If
            Next row_link_i
        Next row_zone_depart

        ' Picks arriving links the same way: the last link, by row, whose arrival is the zone
        ' node.
        For row_zone_arrivee = 1 To row_max_zone
            For row_link_i = 1 To row_max_link
                If (noeud_row_arrivee_du_row_link(row_link_i) = noeud_row_de_la_zone_row_zone(row_zone_arrivee)) Then
                    zone(row_zone_arrivee).row_troncon_arrivant = row_link_i
                End If
            Next row_link_i
        Next row_zone_arrivee
    End Sub

End Class
