' Writes an SVG picture of the road network and the zone-to-zone demand for the current scenario,
' and also holds two unrelated helpers: one that ends Excel processes and one that counts links
' per junction. Dessin_de_chaque_generateur opens the target file and calls
' En_tete_du_fichier_svg_inkscape to write the XML prolog, the svg start tag and the Inkscape
' metadata. It then appends layers in paint order: link lines, the legend bars, node squares,
' desire lines, their value labels, zone discs and zone names, and finally the closing tag. SVG
' paints in document order, so later layers cover earlier ones. Nearly all inputs and scratch
' values (node and link arrays, demand matrices, x1..y2, ligne_as_string) are form-level fields
' rather than parameters, so each routine relies on state filled in elsewhere and leaves its last
' values behind. Identifie_les_noeuds_de_construction resets and recounts branch and link totals
' per node from the links open to vehicles.
Imports System.IO
Partial Public Class Form1
    Inherits Form

    '20220329

    Public Sub Dessin_de_chaque_generateur(ByVal fichier As String)
        '20220329
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)
        ' For each zone present in the scenario, this sets a node half-width of 10 times the
        ' square root of the zone's total trips in matrix 1 and sets the colour to fuchsia. These
        ' fields are overwritten on each pass, so only the last existing zone's values remain when
        ' the loop ends.
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                'sert à calculer une taille du noeud en se basant sur le sqrt du débit
                demi_largeur_du_noeud = 0
                For row_zone_arrivee = 1 To row_max_zone
                    ' Fix truncates each cell toward zero before adding, so fractions are dropped
                    ' per cell: cells of 2.7 and 3.9 add 5, not 6.6.
                    demi_largeur_du_noeud += CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)))
                Next row_zone_arrivee
                ' Worked example: trips totalling 225 give sqrt 15, so a half-width of 150.
                demi_largeur_du_noeud = CInt(Fix(10 * Math.Sqrt(demi_largeur_du_noeud)))
                couleur_du_noeud = "fuchsia"
            End If
        Next row_zone_depart

        ' Removes any earlier drawing at this path, so the file holds only this run's output.
        If System.IO.File.Exists(fichier) Then System.IO.File.Delete(fichier)
        ' This single writer is shared by every drawing step below. It is closed only at the end
        ' of the routine, after the final closing tag.
        Dim flux_texte As New IO.StreamWriter(fichier)
        ' Must run before any shape is written, because it emits the XML prolog and the svg root
        ' start tag that the final "</svg>" closes.
        En_tete_du_fichier_svg_inkscape(flux_texte, fichier)

        'tracé des links
        For i = 1 To row_max_link
            ' Link visibility is tested in scenario 1 (first index), while the stroke scale above
            ' comes from scenario_i.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                ' The half-width is flow times the scenario coefficient, floored to 1 so that
                ' light or zero-flow links still draw at least 2 px wide.
                demi_largeur_trait_dbl = debits_tv_link(1, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                couleur_trait = "silver"
                ' Each endpoint is found through the chain link row, then node id, then node row,
                ' and the node's display coordinates are used.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                ' (y1 - y2, x2 - x1) is the link direction turned by 90 degrees, its normal. For a
                ' link from (0,0) to (100,0) this gives (0,100); the reverse link gives (0,-100),
                ' so the two directions of a two-way road are drawn on opposite sides.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                ' The length of the normal equals the link length. Coincident endpoints make it
                ' zero, and the divisions below then yield NaN.
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                ' The unit normal is scaled by half-width + 1, which keeps the stroke's inner edge
                ' 1 unit off the centreline. With the (0,0)-(100,0) link and a half-width of 4,
                ' the line is drawn from (0,5) to (100,5) and covers y 1 to 9.
                decalage_x /= longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y /= longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1
                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y
                '"Polyline_1895_1"
                '<polyline fill="none" stroke="#000000" stroke-width="5" stroke-linecap="round" stroke-linejoin="miter" stroke-miterlimit="4" points="9,156 687,159"/>
                ligne_as_string = "<line"
                ' Fix then CInt writes truncated integer coordinates instead of rounded ones, e.g.
                ' 5.9 becomes 5.
                ligne_as_string &= " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
                ligne_as_string &= " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
                ' The stroke width is twice the half-width, truncated. Butt caps make the line
                ' stop exactly at the shifted endpoints.
                ligne_as_string &= " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                flux_texte.WriteLine(ligne_as_string)
            End If
        Next i

        'triangles de la légende
        pipo_int_1 = 0
        ' Twelve legend bars: the counter takes the values 10, 20, up to 120, and each pass picks
        ' one colour from that value.
        For i = 1 To 12
            ' Gainsboro remains only when no test below matches, which happens on the first pass
            ' (10).
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
            ' The tests run from the highest threshold down and GoTo leaves at the first match. So
            ' 20 gives palegreen, 30 lawngreen, and so on up to 100 red, 110 darkred and 120
            ' black.
            If pipo_int_1 > 110 Then
                couleur_trait = "black" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 100 Then
                couleur_trait = "darkred" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 90 Then
                couleur_trait = "red" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 80 Then
                couleur_trait = "tomato" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 70 Then
                couleur_trait = "orange" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 60 Then
                couleur_trait = "gold" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 50 Then
                couleur_trait = "khaki" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 40 Then
                couleur_trait = "yellow" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 30 Then
                couleur_trait = "limegreen" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 20 Then
                couleur_trait = "lawngreen" : GoTo couleur_determinee
            End If
            If pipo_int_1 > 10 Then
                couleur_trait = "palegreen" : GoTo couleur_determinee
            End If
couleur_determinee:
            ' Every bar is 400 units long and starts at the drawing margin on the left.
            x1 = marge_des_graphes_en_metre + (0)
            x2 = marge_des_graphes_en_metre + (400)
            ' The bar's y position is 10 times the counter, so bars are 100 units apart, from
            ' margin + 100 down to margin + 1200.
            y1 = marge_des_graphes_en_metre + (10 * pipo_int_1)
            y2 = marge_des_graphes_en_metre + (10 * pipo_int_1)
            ' All bars share the fixed half-width held in demi_largeur_trait_legende_40, whatever
            ' the link flows are.
            demi_largeur_trait_dbl = (demi_largeur_trait_legende_40)
            '"Polyline_1895_1"
            '<polyline fill="none" stroke="#000000" stroke-width="5" stroke-linecap="round" stroke-linejoin="miter" stroke-miterlimit="4" points="9,156 687,159"/>
            ligne_as_string = "<line"
            ' Here CInt is applied without Fix, so coordinates are rounded (ties to even) rather
            ' than truncated as for links.
            ligne_as_string &= " x1=" & Chr(34) & CInt(x1) & Chr(34) & " y1=" & Chr(34) & CInt(y1) & Chr(34)
            ligne_as_string &= " x2=" & Chr(34) & CInt(x2) & Chr(34) & " y2=" & Chr(34) & CInt(y2) & Chr(34)
            ' The stroke width is written as the raw double, so it may carry a fractional part.
            ligne_as_string &= " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & 2 * demi_largeur_trait_dbl & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"

            flux_texte.WriteLine(ligne_as_string)
        Next i

        'boucle de tracé des noeuds

        For id = 1 To num_id_noeud_max
            ' Node ids 1..num_id_noeud_max are mapped to rows, and only nodes flagged as existing
            ' are drawn. The mapping is read for every id, including unused ones.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                'gestion de la couleur du noeud
                demi_largeur_du_noeud = 6
                ' The default is a grey square of 12 units. Signals ("feux") become red and 20
                ' units; roundabouts ("gira") become black and 12 units.
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then demi_largeur_du_noeud = 10 : couleur_du_noeud = "red"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then demi_largeur_du_noeud = 6 : couleur_du_noeud = "black"
                'gestion de la couleur de la zone
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If
                ' A rect's x and y give its top-left corner, so the half-width is subtracted to
                ' centre the square on the node.
                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                flux_texte.WriteLine(ligne_as_string)
            End If
        Next id

        'tracé des flèches des desir
        For row_zone_depart = 1 To row_max_zone
            ' Desire lines are drawn only for pairs where both zones exist and the matrix 1 cell
            ' exceeds seuil_min_tracage_ligne_desir. A zone paired with itself also passes when
            ' its cell exceeds the threshold, and its endpoints then coincide.
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) AndAlso matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) > seuil_min_tracage_ligne_desir Then
                        ' The desire line is three times as wide per trip as a link. For example,
                        ' 50 trips with a coefficient of 0.02 give a half-width of 3, floored to 1
                        ' below.
                        demi_largeur_trait_dbl = Math.Abs(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) * coeff_largeur_trait_troncons_dbl * 3)
                        If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                        couleur_trait = "orange"
                        ' Each endpoint is the zone's centroid node, found through the chain zone
                        ' row, node id, node row.
                        x1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage
                        y1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage
                        x2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).x_pour_affichage
                        y2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).y_pour_affichage

                        ' The same normal offset as for links keeps A-to-B and B-to-A desire lines
                        ' apart, on opposite sides of the centre line.
                        decalage_x = -y2 + y1
                        decalage_y = -x1 + x2

                        longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                        longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                        decalage_x /= longueur_du_troncon_dbl
                        decalage_x *= demi_largeur_trait_dbl + 1

                        decalage_y /= longueur_du_troncon_dbl
                        decalage_y *= demi_largeur_trait_dbl + 1

                        x1 += decalage_x
                        x2 += decalage_x
                        y1 += decalage_y
                        y2 += decalage_y

                        '<line x1="2" y1="2" x2="500" y2="10"  stroke="black"  stroke-width="20" stroke-linecap="butt" />
                        ligne_as_string = "<line"
                        ligne_as_string &= " x1=" & Chr(34) & CInt(Fix(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Fix(y1)) & Chr(34)
                        ligne_as_string &= " x2=" & Chr(34) & CInt(Fix(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Fix(y2)) & Chr(34)
                        ligne_as_string &= " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                        flux_texte.WriteLine(ligne_as_string)
                    End If
                Next row_zone_arrivee
            End If
        Next row_zone_depart

        ' This font size applies only to the demand labels written in the next loop.
        taille_texte = 20 'pour le tracé des valeurs du desir de mobilité (au début)


        'tracé des valeurs des desir de mobilité

        'écriture des valeurs des flèches

        'tracé des valeurs des desir de mobilité suite
        For row_zone_depart = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                For row_zone_arrivee = 1 To row_max_zone
                    ' Uses the same filter and width formula as the desire-line loop, so every
                    ' drawn desire line gets exactly one label.
                    If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_arrivee) = True AndAlso matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) > seuil_min_tracage_ligne_desir Then
                        demi_largeur_trait_dbl = Math.Abs(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee) * coeff_largeur_trait_troncons_dbl * 3)
                        If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                        x1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage
                        y1 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage
                        x2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).x_pour_affichage
                        y2 = noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_arrivee))).y_pour_affichage

                        ' The label is anchored at the midpoint between the two zone centroids.
                        coord_x = x1 + x2
                        coord_x /= 2

                        coord_y = y1 + y2
                        coord_y /= 2

                        decalage_x = -y2 + y1
                        decalage_y = -x1 + x2

                        longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                        longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

                        decalage_x /= longueur_du_troncon_dbl
                        decalage_x *= demi_largeur_trait_dbl + 1

                        decalage_y /= longueur_du_troncon_dbl
                        decalage_y *= demi_largeur_trait_dbl + 1

                        ' The anchor is pushed twice the line's offset along the normal, just past
                        ' the stroke's outer edge. Zones at (0,0) and (1000,0) with a half-width
                        ' of 3 give a line at y 4 spanning y 1 to 7, and a label at (500,8).
                        coord_x = Math.Truncate(coord_x + 2 * decalage_x)
                        coord_y = Math.Truncate(coord_y + 2 * decalage_y)

                        ligne_as_string = "<text x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                        ' The text shown is the demand cell truncated to a whole number.
                        ligne_as_string &= CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee))) & ""
                        ligne_as_string &= "</text>"
                        flux_texte.WriteLine(ligne_as_string)
                    End If
                Next row_zone_arrivee
            End If
        Next row_zone_depart

        ' 20220209  Début: Me rajoute un disque pour mettre en évidence la position d'une zone
        For row_zone_depart = 1 To row_max_zone
            ' Si Cette zone contient effectivement des centroïdes
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(row_zone_depart) = True Then
                ' The half-width is recomputed here from the same sum, so the disc radius does not
                ' depend on the loop at the top of the routine.
                demi_largeur_du_noeud = 0

                ' calcul de demi_largeur_du_noeud en fonction du desir total
                For row_zone_arrivee = 1 To row_max_zone
                    demi_largeur_du_noeud += CInt(Fix(matrices_type_veh_input(1, row_zone_depart, row_zone_arrivee)))
                Next row_zone_arrivee
                ' A zone producing 400 trips in total gets a disc of radius 10 * sqrt(400) = 200.
                demi_largeur_du_noeud = CInt(Fix(10 * Math.Sqrt(demi_largeur_du_noeud)))

                couleur_du_noeud = "fuchsia"

                '<circle r="10" cx="0" cy="20" fill="yellow" stroke="red" stroke-width="2px"/>
                ligne_as_string = "<circle cx=" & Chr(34) & noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).x_pour_affichage & Chr(34)
                ligne_as_string &= " cy=" & Chr(34) & noeud(row_noeud_du_id_noeud(noeud_id_de_la_zone_row_zone(row_zone_depart))).y_pour_affichage & Chr(34)
                ' The radius is the half-width computed above. The discs come after the desire
                ' lines and labels in the file, so they paint over their ends.
                ligne_as_string &= " r=" & Chr(34) & demi_largeur_du_noeud & Chr(34)
                ligne_as_string &= " stroke=" & Chr(34) & "grey" & Chr(34) & " stroke-width=" & Chr(34) & "1" & Chr(34) & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                flux_texte.WriteLine(ligne_as_string)
            End If
        Next row_zone_depart
        ' Me rajoute un disque pour mettre en évidence la position d'une zone Fin

        'tracé des noms des zones et la taille du disque représentatif du centroide (zone clé)
        taille_texte = 90
        ' Zone names are written last, so they sit on top of every other shape.
        For j = 1 To row_max_zone
            'zone avec centroide
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) = True AndAlso noeud_id_de_la_zone_row_zone(j) > 0 Then
                id_noeud = noeud_id_de_la_zone_row_zone(j)

                ' The name is placed 50 units right and 20 units below the centroid, in 90 px grey
                ' text.
                ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & taille_texte & "px" & Chr(34) & ">"
                ligne_as_string &= "Zone " & j & ""

                ligne_as_string &= "</text>"
                flux_texte.WriteLine(ligne_as_string)
            End If
        Next j

        'pied du fichier
        ligne_as_string = "</svg>"
        ' The closing tag must be the last element, matching the svg start tag written by the
        ' header routine.
        flux_texte.WriteLine(ligne_as_string)
        ' Close flushes the buffered text to disk and releases the file.
        flux_texte.Close()
    End Sub

    ''' <summary>
    ''' Writes everything that precedes the shapes: the XML prolog, the svg root start tag with its
    ''' namespaces and size, RDF metadata, empty defs, the Inkscape namedview, and the title and
    ''' description. Each attribute goes on its own line between "&lt;svg" and the line that ends
    ''' with "&gt;".
    ''' </summary>
    Sub En_tete_du_fichier_svg_inkscape(ByVal flux_texte_var_locale As System.IO.StreamWriter, ByVal mon_fich_var_locale As String)
        ligne_as_string = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & " standalone=" & Chr(34) & "no" & Chr(34) & "?>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<svg"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:dc=" & Chr(34) & "http://purl.org/dc/elements/1.1/" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:cc=" & Chr(34) & "http://creativecommons.org/ns#" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:rdf=" & Chr(34) & "http://www.w3.org/1999/02/22-rdf-syntax-ns#" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:svg=" & Chr(34) & "http://www.w3.org/2000/svg" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:xlink=" & Chr(34) & "http://www.w3.org/1999/xlink" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns=" & Chr(34) & "http://www.w3.org/2000/svg" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:sodipodi=" & Chr(34) & "http://sodipodi.sourceforge.net/DTD/sodipodi-0.dtd" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "xmlns:inkscape=" & Chr(34) & "http://www.inkscape.org/namespaces/inkscape" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "version=" & Chr(34) & "1.1" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The width and height are the spans of the network frame fields. No viewBox is written,
        ' so shape coordinates are used directly as user units within this size.
        ligne_as_string = "width=" & Chr(34) & cadre_reseau_x2_positif - cadre_reseau_x1_egal_0 & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "height=" & Chr(34) & cadre_reseau_y2_positif - cadre_reseau_y1_egal_0 & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id=" & Chr(34) & "svg17360" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The path passed in becomes the Inkscape document name, and it appears again in the
        ' title.
        ligne_as_string = "sodipodi:docname=" & Chr(34) & mon_fich_var_locale & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The trailing ">" here closes the svg start tag, so the attributes above must all come
        ' before this line.
        ligne_as_string = "inkscape:version=" & Chr(34) & "0.92.4 (5da689c313, 2019-01-14)" & Chr(34) & ">"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "<metadata"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id = " & Chr(34) & "metadata17366" & Chr(34) & " >"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<rdf:RDF>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<cc:Work"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The empty rdf:about attribute means the metadata describes the document itself.
        ligne_as_string = "rdf:about=" & Chr(34) & Chr(34) & ">"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " <dc:format>image/svg+xml</dc:format>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<dc:type"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "rdf:resource=" & Chr(34) & "http://purl.org/dc/dcmitype/StillImage" & Chr(34) & "/>"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "</cc:Work>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</rdf:RDF>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</metadata>"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "<defs"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id = " & Chr(34) & "defs17364" & Chr(34) & " />"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' The namedview element holds only Inkscape editor view settings (page colours, window
        ' size, zoom and view centre) and draws nothing.
        ligne_as_string = "<sodipodi:namedview"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "pagecolor=" & Chr(34) & "#ffffff" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "bordercolor=" & Chr(34) & "#666666" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "borderopacity=" & Chr(34) & "1" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "objecttolerance=" & Chr(34) & "10" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " gridtolerance=" & Chr(34) & "10" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "guidetolerance=" & Chr(34) & "10" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:pageopacity=" & Chr(34) & "0" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:pageshadow=" & Chr(34) & "2" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "inkscape:window-width=" & Chr(34) & "1729" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:window-height=" & Chr(34) & "1057" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "id=" & Chr(34) & "namedview17362" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "showgrid=" & Chr(34) & "false" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:zoom=" & Chr(34) & "0.034823529" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:cx=" & Chr(34) & "14850" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "inkscape:cy=" & Chr(34) & "12050" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "inkscape:window-x=" & Chr(34) & "-8" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = " inkscape:window-y=" & Chr(34) & "-8" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ligne_as_string = "inkscape:window-maximized=" & Chr(34) & "1" & Chr(34)
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The current layer points at the root id svg17360 set above. The "/>" here closes the
        ' namedview element.
        ligne_as_string = "inkscape:current-layer=" & Chr(34) & "svg17360" & Chr(34) & "/>"
        flux_texte_var_locale.WriteLine(ligne_as_string)

        ' The title shows the path wrapped in literal quote characters.
        ligne_as_string = "<title> " & Chr(34) & mon_fich_var_locale & Chr(34) & "</title>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "<desc>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ' The description is a fixed placeholder word, written for every file.
        ligne_as_string = "Commentaire"
        flux_texte_var_locale.WriteLine(ligne_as_string)
        ligne_as_string = "</desc>"
        flux_texte_var_locale.WriteLine(ligne_as_string)
    End Sub

    ''' <summary>
    ''' Ends every process named Excel whose main window title is empty, which covers instances with
    ''' no visible window. Instances that show a titled window are left running.
    ''' </summary>
    Sub Kill_kill_excel()
        Dim myProcess() As Process
        Dim thisProcess As Process
        ' Returns array containing all instances of "Excel".
        myProcess = Process.GetProcessesByName("Excel")

        ' Suppress title-less instances of "Excel"
        For Each thisProcess In myProcess
            ' If the process has a handle, it has a window
            If Len(thisProcess.MainWindowTitle) = 0 Then
                ' Kill ends the process at once, without asking it to close, so an open workbook
                ' in that instance is not saved.
                thisProcess.Kill()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills two kinds of counts from the links open to vehicles. The first is the number of
    ''' incoming links per node for every scenario. The second is, per non-zone node in scenario 1,
    ''' the outgoing and incoming link counts net of reverse pairs, which are then added into
    ''' nbre_de_troncons.
    ''' </summary>
    Sub Identifie_les_noeuds_de_construction()

        ' initialisation du nombre de branches par carrefours

        For scenario_i = 0 To nbre_de_scenarios
            For row_i_noeud = 1 To row_max_noeud
                ' Scenario indices run from 0 to nbre_de_scenarios inclusive, so the base index 0
                ' is reset too.
                nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) = 0
            Next row_i_noeud
        Next scenario_i

        ' comptage des branches des carrefours

        For scenario_i = 0 To nbre_de_scenarios
            For row_link_i = 1 To row_max_link
                If link_2_suite(scenario_i, row_link_i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                    For row_i_noeud = 1 To row_max_noeud
                        ' Each open link adds one to its arrival node, so the result is the node's
                        ' number of incoming open links in that scenario. For example, three open
                        ' links ending at a node give 3.
                        If row_i_noeud = noeud_row_arrivee_du_row_link(row_link_i) Then nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) += 1
                    Next row_i_noeud
                End If
            Next row_link_i
        Next scenario_i

        ' construction des carrefours

        For row_i_noeud = 1 To row_max_noeud
            ' Only existing nodes that are not zone centroids are counted.
            If noeud(row_i_noeud).noeud_existe = True And noeud(row_i_noeud).est_une_zone = False Then

                ' The two link counts are reset for each node, but nbre_de_troncons is not reset
                ' here (see the additions at the end).
                noeud(row_i_noeud).Nbre_de_links_partant = 0
                noeud(row_i_noeud).Nbre_de_links_arrivant = 0

                For numero_de_row_ordre_du_link = 1 To row_max_link
                    ' The detailed counts use scenario 1's open links only, unlike the branch
                    ' counts above, which cover all scenarios.
                    If link_2_suite(1, numero_de_row_ordre_du_link).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then

                        If noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) = row_i_noeud Then
                            noeud(row_i_noeud).Nbre_de_links_partant += 1

                            ' correction pour les boucles
                            For i = 1 To row_max_link
                                If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                                    ' Any open link that runs exactly opposite to the current
                                    ' outgoing link subtracts one. A two-way pair therefore nets
                                    ' zero, and only one-way departures remain counted. Several
                                    ' parallel reverse links each subtract, so the count can fall
                                    ' below zero.
                                    If noeud_row_arrivee_du_row_link(i) = noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) Then
                                        If noeud_row_depart_du_row_link(i) = noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) Then
                                            noeud(row_i_noeud).Nbre_de_links_partant += -1
                                        End If
                                    End If
                                End If
                            Next i
                            ' correction pour les boucles
                        End If

                        If noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) = row_i_noeud Then
                            noeud(row_i_noeud).Nbre_de_links_arrivant += 1

                            ' correction pour les boucles
                            For i = 1 To row_max_link
                                If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                                    ' The same rule applies to incoming links. For node A with
                                    ' open links A-B, B-A, A-C, C-A and A-D, outgoing nets to 1
                                    ' (A-D) and incoming nets to 0.
                                    If noeud_row_depart_du_row_link(i) = noeud_row_arrivee_du_row_link(numero_de_row_ordre_du_link) Then
                                        If noeud_row_arrivee_du_row_link(i) = noeud_row_depart_du_row_link(numero_de_row_ordre_du_link) Then
                                            noeud(row_i_noeud).Nbre_de_links_arrivant += -1
                                        End If
                                    End If
                                End If
                            Next i
                            ' correction pour les boucles

                        End If
                    End If
                Next numero_de_row_ordre_du_link

                ' The counts are added to the existing value rather than assigned, so a second
                ' call adds them again on top. In the example above, 1 is added.
                noeud(row_i_noeud).nbre_de_troncons += noeud(row_i_noeud).Nbre_de_links_arrivant
                noeud(row_i_noeud).nbre_de_troncons += noeud(row_i_noeud).Nbre_de_links_partant


            End If
        Next row_i_noeud

    End Sub

End Class
