' Writes the road network in two forms: a semicolon-separated table with one row per link (WKT
' geometry first, for GIS import), and an SVG wire drawing of links, nodes and zones on a 100/500
' grid. A separate routine fills a per-node array with travel times to or from one chosen node.
' All routines share state through form-level fields: the link and node arrays, the current
' scenario index scenario_i, and the line buffer ligne_as_string. The stroke-scale routine must
' run for the same scenario_i before the drawing, because the drawing reads the coefficient it
' stores.
Imports System.IO
Partial Public Class Form1
    Inherits Form


#Region "Reseau"

#End Region

    ''' <summary>
    ''' Integer bounds of the drawing frame. The grid lines run from the x1/y1 values to the x2/y2
    ''' values. taille_texte is the font size for link labels and zone labels.
    ''' </summary>
    Public cadre_reseau_x1_egal_0, cadre_reseau_x2_positif, cadre_reseau_y1_egal_0,
        cadre_reseau_y2_positif, taille_texte As Integer

    ''' <summary>
    ''' Working values for each drawn link. demi_largeur_trait_dbl is used directly as the SVG
    ''' stroke width, and the offset distance is that value plus one.
    ''' </summary>
    Public demi_largeur_trait_dbl, longueur_du_troncon_dbl, x1, y1, x2,
        y2, decalage_x, decalage_y, coord_x, coord_y As Double




    ''' <summary>
    ''' Replaces fichier with a header line and then one row per link, from row 1 to row_max_link.
    ''' Every optional field is written as an empty cell, so each row keeps as many semicolons as
    ''' the header.
    ''' </summary>
    Public Sub Fichier_qgis_reseau_par_mode(ByVal fichier As String)
        Dim writer As StreamWriter
        'écriture du réseau au format Qgis, pour importer dans Qgis
        If File.Exists(fichier) Then File.Delete(fichier)
        writer = New StreamWriter(fichier)


        ' The header has 20 fixed columns plus one R_ column per scenario. The row fields below
        ' are appended in exactly this order, so adding or moving a header column means changing
        ' the row code in step.
        ligne_as_string = "WKT"
        ligne_as_string = ligne_as_string & ";Row_qgis"
        ligne_as_string = ligne_as_string & ";vide"
        ligne_as_string = ligne_as_string & ";Zone"
        ligne_as_string = ligne_as_string & ";Noeud_A"
        ligne_as_string = ligne_as_string & ";Noeud_B"
        ligne_as_string = ligne_as_string & ";Longeur"
        ligne_as_string = ligne_as_string & ";Category"
        ligne_as_string = ligne_as_string & ";Capacity"
        ligne_as_string = ligne_as_string & ";V_a_vide"
        ligne_as_string = ligne_as_string & ";Pen_VLx100"
        ligne_as_string = ligne_as_string & ";Pen_PLx100"
        ligne_as_string = ligne_as_string & ";Pen_TCx100"
        ligne_as_string = ligne_as_string & ";Avec_arbo"

        ligne_as_string = ligne_as_string & ";TV_HPM"
        ligne_as_string = ligne_as_string & ";perso1"
        ligne_as_string = ligne_as_string & ";TV_HPS"
        ligne_as_string = ligne_as_string & ";perso2"
        ligne_as_string = ligne_as_string & ";TV_JO"
        ligne_as_string = ligne_as_string & ";perso3"
        ' This loop uses the shared scenario_i field, so it leaves that field at nbre_de_scenarios
        ' + 1. Set scenario_i again before calling the width, isochrone or drawing routines.
        For scenario_i = 1 To nbre_de_scenarios
            ligne_as_string = ligne_as_string & ";R_" & reseau_nom(scenario_i)
        Next
        writer.WriteLine(ligne_as_string)
        For i = 1 To row_max_link
            ligne_as_string = link_1_fixe(i).link_wkt_troncon_str
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).id_qgis_link
            ' Column "vide": holds the start node id only when the link is flagged as a zone
            ' connector and its start node really is a zone. Otherwise the cell is empty.
            If link_1_fixe(i).connecte_une_zone And noeud(noeud_row_depart_du_row_link(i)).est_une_zone Then
                ligne_as_string = ligne_as_string & ";" & noeud_id_depart_du_row_link(i) 'aucun usage. noeud A = zone
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            ' Column "Zone": holds the end node id under the same two conditions, applied to the
            ' end node. Together with the previous column, this marks which end of a connector is
            ' the zone.
            If link_1_fixe(i).connecte_une_zone And noeud(noeud_row_arrivee_du_row_link(i)).est_une_zone Then
                ligne_as_string = ligne_as_string & ";" & noeud_id_arrivee_du_row_link(i) 'usage pour enlever le segment d'aiguillage des zones
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            ligne_as_string = ligne_as_string & ";" & noeud_id_depart_du_row_link(i)
            ligne_as_string = ligne_as_string & ";" & noeud_id_arrivee_du_row_link(i)
            ' Columns Noeud_A and Noeud_B always repeat both node ids, whether or not the link
            ' touches a zone. After them comes the real length in metres.
            ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).longueur_reelle_en_m
            ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).id
            ' For category id 10, both capacity and free-flow speed are left empty. Every other
            ' category writes its hourly capacity and its speed.
            If categorie_troncons(link_1_fixe(i).row_category).id = 10 Then
                ligne_as_string = ligne_as_string & ";"
            Else
                ligne_as_string = ligne_as_string & ";" & categorie_troncons(link_1_fixe(i).row_category).capacity_heure
            End If
            If categorie_troncons(link_1_fixe(i).row_category).id = 10 Then
                ligne_as_string = ligne_as_string & ";"
            Else
                ' The speed is converted from m/s to km/h and truncated. For example, 13.89 m/s ×
                ' 3.6 = 50.004, which is written as 50.
                ligne_as_string = ligne_as_string & ";" & System.Math.Truncate(categorie_troncons(link_1_fixe(i).row_category).vitesse_en_ms_a_vide * 3.6)
            End If
            ' A factor of 100 is the default and is written as an empty cell. Only other values
            ' appear, so a blank in Pen_VL, Pen_PL or Pen_TC means 100.
            If link_1_fixe(i).cost_factor_x100_troncon_VL <> 100 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_VL
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            If link_1_fixe(i).cost_factor_x100_troncon_PL <> 100 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_PL
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            If link_1_fixe(i).cost_factor_x100_troncon_TC <> 100 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).cost_factor_x100_troncon_TC
            Else
                ligne_as_string = ligne_as_string & ";"
            End If

            If link_1_fixe(i).est_arbo > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_1_fixe(i).est_arbo
            Else
                ligne_as_string = ligne_as_string & ";"
            End If

            ' Traffic counts always come from scenario row 1 of link_2_suite, whatever scenarios
            ' are exported. A zero count gives an empty cell, so zero and "no count" look the same
            ' in the file. The three perso columns are always empty.
            If link_2_suite(1, i).comptages_hpm > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hpm
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            'perso 1
            ligne_as_string = ligne_as_string & ";"
            'perso 1
            If link_2_suite(1, i).comptages_hps > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_hps
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            'perso 2
            ligne_as_string = ligne_as_string & ";"
            'perso 2
            If link_2_suite(1, i).comptages_jo > 0 Then
                ligne_as_string = ligne_as_string & ";" & link_2_suite(1, i).comptages_jo
            Else
                ligne_as_string = ligne_as_string & ";"
            End If
            'perso 3
            ligne_as_string = ligne_as_string & ";"
            'perso 3


            For scenario_i = 1 To nbre_de_scenarios
                ligne_as_string = ligne_as_string & ";"
                ' The separator is written for every scenario. The type is written only when
                ' link_ouvert_au_sub_parent returns True. Right(";", 0) returns an empty string,
                ' so a closed scenario leaves an empty cell.
                If link_ouvert_au_sub_parent(scenario_i, i, type_sub_parent_i) Then 'usage nouveau . à installer 
                    ligne_as_string = ligne_as_string & type_sub_parent_i 'usage nouveau . à installer 
                Else 'usage nouveau .  à installer 
                    'usage nouveau .  à installer 
                    ligne_as_string = ligne_as_string & Microsoft.VisualBasic.Right(";", 0)  'usage nouveau .  à installer 
                End If ' usage nouveau .  à installer
            Next 'i_sub_parent
            writer.WriteLine(ligne_as_string)
        Next 'i

        ' Close flushes the buffered rows. The file is complete only after this call.
        writer.Close()

    End Sub
    ''' <summary>
    ''' Sets the stroke-width coefficient for the current scenario_i from the largest link capacity
    ''' and the size of the network extent.
    ''' </summary>
    Public Sub Calcul_base_largeur_traits_pour_svg()
        capacite_max_link = 0
        For i = 1 To row_max_link
            ' Zone connectors are left out of the maximum, since the drawing gives them a fixed
            ' width. If every link is a connector, the maximum stays 0 and becomes the divisor
            ' below.
            If link_1_fixe(i).connecte_une_zone = False Then
                If link_1_fixe(i).capacity > capacite_max_link Then
                    capacite_max_link = link_1_fixe(i).capacity
                End If
            End If
        Next i
        ' coeff × sqrt(amplitude_x × amplitude_y) / max capacity / 10000. Example: coeff 100,
        ' extent 4000 × 9000 gives a square root of 6000; 100 × 6000 / 2000 / 10000 = 0.03.
        pipo_double_0 = coeff_largeur_trait_x
        pipo_double_0 = pipo_double_0 * System.Math.Sqrt(CDbl(amplitude_x_reseau) * CDbl(amplitude_y_reseau))
        pipo_double_0 = pipo_double_0 / capacite_max_link
        pipo_double_0 = pipo_double_0 / 10000
        ' The value is stored under scenario_i. Dessin_du_reseau_fil_de_fer halves it when it
        ' starts: with 0.03, a link of capacity 2000 gets 2000 × 0.015 = 30.
        coeff_mult_largeur_trait_dbl(scenario_i) = pipo_double_0
    End Sub
    ''' <summary>
    ''' Fills cout_tps_pour_isochrone_atteinte_du_row_noeud around noeud_isochrone using only links
    ''' open to VL/PL in scenario_i. Nodes reachable from it get positive forward times. Nodes
    ''' reached only through the backward pass get negative times, equal to minus their time to it.
    ''' </summary>
    Public Sub Calcul_isochrones_a_terminer()

        ' Zero is the marker for "not yet reached". The origin itself keeps 0 throughout, which is
        ' why the tests below check it by identity rather than by value.
        For row_i_noeud = 1 To row_max_noeud
            cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) = 0
        Next row_i_noeud
        loop_i = 0
        ' Forward relaxation, Bellman-Ford style. Each pass sweeps every link, and the Do…Loop
        ' While runs longueur_max_chemin_parametre + 1 passes. For example, a parameter of 3 gives
        ' passes 1 to 4. loop_max records the highest pass count seen.
        Do
            loop_i = loop_i + 1
            If loop_max < loop_i Then
                loop_max = loop_i
            End If

            For i = 1 To row_max_link
                If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then

                    ' A link propagates when its start has been reached or is the origin. Links
                    ' entering the origin are skipped, so the origin's 0 is never overwritten.
                    ' Links with zero travel time are ignored.
                    If (cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) > 0 Or noeud_row_depart_du_row_link(i) = noeud_isochrone) AndAlso noeud_row_arrivee_du_row_link(i) <> noeud_isochrone Then
                        If link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s > 0 Then
                            pipo_double_0 = cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i))
                            pipo_double_0 = pipo_double_0 + link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
                            ' The smaller time is kept. Example: with O→A taking 60 s and A→B
                            ' taking 30 s, A gets 60 and B gets 90, unless a later pass finds a
                            ' shorter route.
                            If cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) = 0 Or cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) > pipo_double_0 Then
                                cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) = pipo_double_0
                            End If
                        End If
                    End If
                End If
            Next i
            ' This call is made once at the end of every forward pass, and the backward loop does
            ' not make it.
            Me.Calcul_cout_generalise_des_troncons_pour_le_type_veh_en_cours()
        Loop While loop_i <= longueur_max_chemin_parametre

        ' Backward pass, run after the forward one. It walks links against their direction from
        ' the origin, storing negative values.
        loop_i = 0
        Do
            loop_i = loop_i + 1
            If loop_max < loop_i Then
                loop_max = loop_i
            End If

            For i = 1 To row_max_link
                If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                    ' Propagation starts only from nodes holding a negative value or from the
                    ' origin. A node with a positive forward time therefore never spreads
                    ' backward.
                    If (cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i)) < 0 Or noeud_row_arrivee_du_row_link(i) = noeud_isochrone) AndAlso noeud_row_depart_du_row_link(i) <> noeud_isochrone Then
                        If link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s > 0 Then
                            pipo_double_0 = cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_arrivee_du_row_link(i))
                            pipo_double_0 = pipo_double_0 - link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s
                            ' The candidate closest to zero wins, meaning the shortest time to the
                            ' origin. Example: C→O taking 45 s gives C = −45, then D→C taking 20 s
                            ' gives D = −65. A node already positive keeps its value, because a
                            ' negative candidate is never larger.
                            If cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) = 0 Or cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) < pipo_double_0 Then
                                cout_tps_pour_isochrone_atteinte_du_row_noeud(noeud_row_depart_du_row_link(i)) = pipo_double_0
                            End If
                        End If
                    End If
                End If
            Next i
        Loop While loop_i <= longueur_max_chemin_parametre
    End Sub
    ''' <summary>
    ''' Replaces fichier with an SVG containing, in this order: a grid, one line per link, link
    ''' labels, node squares, node ids and zone labels. Later elements are painted over earlier
    ''' ones.
    ''' </summary>
    Public Sub Dessin_du_reseau_fil_de_fer(ByVal fichier As String)
        Dim writer As StreamWriter
        ' This reads the coefficient stored for scenario_i by Calcul_base_largeur_traits_pour_svg.
        ' If that routine has not run for this scenario, the value may be stale or zero, and every
        ' link falls back to width 1.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i) / 2
        If File.Exists(fichier) Then File.Delete(fichier)
        writer = New StreamWriter(fichier)
        ' The header is written before any element.
        Me.En_tete_du_fichier_svg_inkscape(writer, fichier)


        ' Thin 1px grid every 100 units, horizontal lines then vertical. The Do…Loop Until writes
        ' before testing, so at least the line at 0 is drawn. With y2 = 250, the lines are at 0,
        ' 100 and 200.
        ordonnee_ligne = 0
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & cadre_reseau_x1_egal_0 & """ y1=""" & ordonnee_ligne & """"
            ligne_as_string = ligne_as_string & " x2=""" & cadre_reseau_x2_positif & """ y2=""" & ordonnee_ligne & """ fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 100
        Loop Until ordonnee_ligne > cadre_reseau_y2_positif

        abscisse_ligne = 0
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & abscisse_ligne & """ y1=""" & cadre_reseau_y1_egal_0 & """"
            ligne_as_string = ligne_as_string & " x2=""" & abscisse_ligne & """ y2=""" & cadre_reseau_y2_positif & """ fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 100
        Loop Until abscisse_ligne > cadre_reseau_x2_positif

        ' Thicker 5px lines every 500 units, drawn over the thin grid with the same loop rule.
        ordonnee_ligne = 0
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & cadre_reseau_x1_egal_0 & """ y1=""" & ordonnee_ligne & """"
            ligne_as_string = ligne_as_string & " x2=""" & cadre_reseau_x2_positif & """ y2=""" & ordonnee_ligne & """ fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 500
        Loop Until ordonnee_ligne > cadre_reseau_y2_positif

        abscisse_ligne = 0
        Do
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & abscisse_ligne & """ y1=""" & cadre_reseau_y1_egal_0 & """"
            ligne_as_string = ligne_as_string & " x2=""" & abscisse_ligne & """ y2=""" & cadre_reseau_y2_positif & """ fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 500
        Loop Until abscisse_ligne > cadre_reseau_x2_positif

        ' Stroke width is capacity × coefficient, truncated, for ordinary links. Zone connectors
        ' get a fixed 20. Any result below 1 is raised to 1, so a capacity of 100 at 0.015 (1.5)
        ' becomes 1.
        For i = 1 To row_max_link
            If link_1_fixe(i).connecte_une_zone = False Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            demi_largeur_trait_dbl = System.Math.Truncate(pippox_double)
            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If
            couleur_trait = "black"
            ' Links closed to VL/PL in this scenario are orange. All others are black.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then
                couleur_trait = "orange"
            End If
            ' Node ids are turned into rows through row_noeud_du_id_noeud before reading display
            ' coordinates.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            ' (y1 − y2, x2 − x1) is the direction rotated by a quarter turn. After normalising, it
            ' is scaled to width + 1, so the two directions of a road sit side by side. Example:
            ' A(0,0)→B(100,0) with width 30 is drawn at y = 31, and B→A at y = −31.
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2
            ' The two nodes need distinct display coordinates. A zero length makes the offsets
            ' NaN, and CInt cannot convert NaN.
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)
            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
            x1 = x1 + decalage_x
            x2 = x2 + decalage_x
            y1 = y1 + decalage_y
            y2 = y2 + decalage_y

            ' Coordinates are truncated toward zero and then written as integers.
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)

        Next i

        ' Link labels use the same width and offset rules as the lines. The label sits at the
        ' midpoint, pushed out by twice the offset, so it lands just beyond its own line.
        taille_texte = 10
        For i = 1 To row_max_link
            If link_1_fixe(i).connecte_une_zone = False Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            demi_largeur_trait_dbl = System.Math.Truncate(pippox_double)
            If demi_largeur_trait_dbl < 1 Then
                demi_largeur_trait_dbl = 1
            End If
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

            coord_x = (x1 + x2)
            coord_x = coord_x / 2
            coord_y = (y1 + y2)
            coord_y = coord_y / 2
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2
            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
            longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)
            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
            coord_x = System.Math.Truncate(coord_x + 2 * decalage_x)
            coord_y = System.Math.Truncate(coord_y + 2 * decalage_y)
            ligne_as_string = "<text x=""" & CInt(Fix(coord_x)) & """ y=""" & CInt(Fix(coord_y)) & """ stroke=""red"" font-size=""" & taille_texte & "px"">"
            ' The label is the link's row_category index, not the category id written to the
            ' table. Right("", 0) adds nothing.
            ligne_as_string = ligne_as_string & link_1_fixe(i).row_category & Microsoft.VisualBasic.Right("", 0) 'usage facultatif pour export svg propre permettant de controle
            ligne_as_string = ligne_as_string & "</text>"
            writer.WriteLine(ligne_as_string)


        Next i

        'affichage des numeros d'arc de type de troncon sur le réseau (migration svg)
        For id = 1 To num_id_noeud_max
            ' Each existing node is drawn as a square centred on its display point. The colour
            ' depends on the intersection type, and any type not listed stays grey.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 5
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    couleur_du_noeud = "lime"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    couleur_du_noeud = "silver"
                End If
                ' This test comes last, so a zone is fuchsia whatever its intersection type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    couleur_du_noeud = "fuchsia"
                End If
                ' The base half-size of 5 is scaled by coeff_taille_noeud / 10. CInt rounds half
                ' to even: 20 gives 10 (a 20×20 square), 3 gives 1.5 → 2, and 5 gives 2.5 → 2.
                demi_largeur_du_noeud = CInt(coeff_taille_noeud / 10 * demi_largeur_du_noeud)
                ligne_as_string = "<rect width=""" & 2 * demi_largeur_du_noeud & """ height=""" & 2 * demi_largeur_du_noeud & """ x=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """ y=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """ fill=""" & couleur_du_noeud & """/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next id


        ' Node ids are written at +4, +8 from the node centre, with a font size of
        ' CInt(taille_texte_numero_noeud / 3).
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ligne_as_string = "<text x=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 4 & """ y=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 8 & """ stroke=""black"" font-size=""" & CInt(taille_texte_numero_noeud / 3) & "px"">"
                ligne_as_string = ligne_as_string & id & Microsoft.VisualBasic.Right("", 0) 'usage facultatif pour export svg propre permettant controle
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next id


        ' affichage des zones (migration svg)
        taille_texte = 50
        ' A zone is labelled only when its row is flagged and it has a positive node id. The text
        ' shows the zone row j, placed at +15, +8 from that node. With taille_texte = 50, the font
        ' size is CInt(16.67) = 17.
        For j = 1 To row_max_zone '14 avril 2023
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then

                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=""" & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 15 & """ y=""" & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 8 & """ stroke=""black"" font-size=""" & CInt(taille_texte / 3) & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j & Microsoft.VisualBasic.Right("", 0) 'usage facultatif pour export svg propre permettant controle
                    ligne_as_string = ligne_as_string & "</text>"
                    writer.WriteLine(ligne_as_string)
                End If
            End If
        Next j

        ' Closes the svg root element, and Close then flushes the file.
        ligne_as_string = "</svg>" 'usage facultatif pour export svg propre permettant controle
        writer.WriteLine(ligne_as_string)

        writer.Close()
    End Sub

End Class
