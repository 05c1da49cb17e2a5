' Writes an SVG map of the road network for the scenario in scenario_i, with each layer drawn in
' an order that puts later layers on top. The layers are a colour legend, grey capacity bands,
' load bands coloured by flow over capacity (each carrying an id), travel-time labels laid along
' those bands, node squares, the reach time of each node, and zone numbers. Geometry, flows, times
' and working variables are all shared fields of Form1, so they must hold values before the call.
' The method writes the closing svg tag and closes the writer itself.
Option Explicit On
Option Strict On
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'x et y partent en haut a gauche

    'x1 y1 pour first point du segment de droite
    'x2 et y2 pour deuxieme extremite de segment de droite

    Public Sub Dessin_du_reseau_en_charge_isochrones_sens_depart(ByVal fichier As String)

        ' Any earlier file at this path is removed so the drawing starts from an empty file.
        If File.Exists(fichier) Then
            File.Delete(fichier)    'ON EFFACE LE FICHIER
        End If

        Dim objWriter As New System.IO.StreamWriter(fichier)
        ' The header helper writes through the same writer, and the writer stays open until after
        ' the closing svg tag at the end.
        En_tete_du_fichier_svg_inkscape(objWriter, fichier)

        ' Legend: pipo_int_1 takes the values 10, 20, ... 120, and each value draws one 400-wide,
        ' 80px-thick bar at y = margin + 10*value. That spaces the bars 100 units apart with a
        ' 20-unit gap between them.
        pipo_int_1 = 0
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + 10
            ' The thresholds are tested from the highest down, so the first match wins: 10 stays
            ' gainsboro, 20 is palegreen, 100 is red, 110 is darkred and 120 is black. These are
            ' the same bands the load layer uses, so the legend matches it.
            If pipo_int_1 > 110 Then
                couleur_trait = "black"
            ElseIf pipo_int_1 > 100 Then
                couleur_trait = "darkred"
            ElseIf pipo_int_1 > 90 Then
                couleur_trait = "red"
            ElseIf pipo_int_1 > 80 Then
                couleur_trait = "tomato"
            ElseIf pipo_int_1 > 70 Then
                couleur_trait = "orange"
            ElseIf pipo_int_1 > 60 Then
                couleur_trait = "gold"
            ElseIf pipo_int_1 > 50 Then
                couleur_trait = "khaki"
            ElseIf pipo_int_1 > 40 Then
                couleur_trait = "yellow"
            ElseIf pipo_int_1 > 30 Then
                couleur_trait = "limegreen"
            ElseIf pipo_int_1 > 20 Then
                couleur_trait = "lawngreen"
            ElseIf pipo_int_1 > 10 Then
                couleur_trait = "palegreen"
            End If

            x1 = marge_des_graphes_en_metre + 0 : x2 = marge_des_graphes_en_metre + 400
            y1 = marge_des_graphes_en_metre + 10 * pipo_int_1 : y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
            demi_largeur_trait_dbl = 40.0#
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Math.Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Math.Truncate(y1)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Math.Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Math.Truncate(y2)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2.0 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            objWriter.WriteLine(ligne_as_string)
        Next i

        ' Capacity layer: one grey band per open link, with half width = capacity times the
        ' scenario's width coefficient, never below 1.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                demi_largeur_trait_dbl = link_1_fixe(i).capacity * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                couleur_trait = "Gainsboro"
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage : y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage : y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                ' (y1-y2, x2-x1) is the link direction turned by 90 degrees. After it is divided
                ' by the length and scaled by half width + 1, the band sits beside the
                ' node-to-node axis instead of on it. Example: from (0,0) to (100,0) with half
                ' width 4, the offset is (0,5), so the line moves 5 units down. The reverse link
                ' from (100,0) to (0,0) gets (0,-5), so two opposite links never overlap.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0#)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0#)
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y
                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Math.Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Math.Truncate(y1)) & Chr(34)
                ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Math.Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Math.Truncate(y2)) & Chr(34)
                ' The centre of the stroke is half width + 1 off the axis, so the band covers from
                ' 1 to 2*half width + 1 units beside the link.
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Math.Truncate(2.0# * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next i

        ' Load layer: drawn after the capacity layer, on the same side and from the same inner
        ' edge. Because it uses the same width coefficient, a link at half capacity covers about
        ' half of its grey band.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                ' Load percentage is truncated, then coloured with the legend thresholds. Example:
                ' flow 905 on capacity 1000 gives 90.5, which truncates to 90; 90 is not above 90
                ' but is above 80, so the band is tomato.
                pipo_double_0 = 100.0# * debits_uvp_link(scenario_i, 0, i)
                pipo_int_1 = CInt(Math.Truncate(pipo_double_0 / link_1_fixe(i).capacity))
                couleur_trait = "gainsboro"
                If pipo_int_1 > 110 Then
                    couleur_trait = "black"
                ElseIf pipo_int_1 > 100 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 > 90 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 > 80 Then
                    couleur_trait = "tomato"
                ElseIf pipo_int_1 > 70 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 > 60 Then
                    couleur_trait = "gold"
                ElseIf pipo_int_1 > 50 Then
                    couleur_trait = "khaki"
                ElseIf pipo_int_1 > 40 Then
                    couleur_trait = "yellow"
                ElseIf pipo_int_1 > 30 Then
                    couleur_trait = "limegreen"
                ElseIf pipo_int_1 > 20 Then
                    couleur_trait = "lawngreen"
                ElseIf pipo_int_1 > 10 Then
                    couleur_trait = "palegreen"
                End If

                ' Endpoints are found by scanning every node id. This gives the same coordinates
                ' as the direct lookups used by the other layers.
                For noeud_i = 1 To num_id_noeud_max
                    If noeud_i = noeud_id_depart_du_row_link(i) Then
                        x1 = noeud(row_noeud_du_id_noeud(noeud_i)).x_pour_affichage : y1 = noeud(row_noeud_du_id_noeud(noeud_i)).y_pour_affichage
                    End If
                    If noeud_i = noeud_id_arrivee_du_row_link(i) Then
                        x2 = noeud(row_noeud_du_id_noeud(noeud_i)).x_pour_affichage : y2 = noeud(row_noeud_du_id_noeud(noeud_i)).y_pour_affichage
                    End If
                Next noeud_i
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2

                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)

                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0#)

                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0#)

                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                ' Coordinates are truncated here because CStr on a double would otherwise write
                ' decimals into the path data.
                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                ' The path id is the link row number, which the textPath of the label layer refers
                ' to as "#" & i. The path runs from the arrival node to the departure node, so the
                ' label text follows that direction.
                ligne_as_string = "<path" & " id=" & Chr(34) & CStr(i) & Chr(34) & " d="

                ligne_as_string = ligne_as_string & Chr(34) & "M " & CStr(x2) & "," & CStr(y2)
                ligne_as_string = ligne_as_string & " L " & CStr(x1) & "," & CStr(y1) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CInt(Math.Truncate(2.0# * demi_largeur_trait_dbl)) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next i

        ' Labels are written only for open links that carry a positive flow.
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso debits_uvp_link(scenario_i, 0, i) > 0.0# Then
                ' This half width (flow/60, minimum 1) is only used to lift the text above the
                ' line through dy. It does not match the band widths drawn above.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 60.0#
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage : y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage : y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                coord_x = x1 + x2 : coord_x = coord_x / 2.0# : coord_y = y1 + y2 : coord_y = coord_y / 2.0#
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1.0#)
                decalage_y = decalage_y / longueur_du_troncon_dbl : decalage_y = decalage_y * (demi_largeur_trait_dbl + 1.0#)

                coord_x = Math.Truncate(coord_x + 2.0# * decalage_x)
                coord_y = Math.Truncate(coord_y + 2.0# * decalage_y)

                ' Text size = 40 * (min(flow,500) + min(length,500)) / 1000, so it ranges from 0
                ' to 40. Example: flow 300 and length 200 give 20, so the label is 60px. Flow 100
                ' and length 100 give 8, which is not above 10, so no label is written.
                pippox_double = 0.0#
                If debits_uvp_link(scenario_i, 0, i) > 500.0# Then
                    pippox_double = 500
                Else
                    pippox_double = debits_uvp_link(scenario_i, 0, i)
                End If
                If link_1_fixe(i).longueur_reelle_en_m > 500 Then
                    pippox_double = pippox_double + 500
                Else
                    pippox_double = pippox_double + link_1_fixe(i).longueur_reelle_en_m
                End If
                pippox_double = pippox_double / 1000.0#
                pippox_double = 40.0# * pippox_double
                taille_texte = CInt(Math.Truncate(pippox_double))
                If taille_texte > 10 Then
                    ' Travel time is split into whole minutes and truncated seconds, and seconds
                    ' below 10 are padded with a 0. Example: 185 s becomes 3 and 5, written "
                    ' 3m05", where Str adds the leading space that it keeps for the sign.
                    pipo_double_1 = Math.Truncate(link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s / 60.0#)
                    pipo_double_2 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - 60.0# * pipo_double_1
                    pipo_double_2 = Math.Truncate(pipo_double_2)
                    If pipo_double_2 < 10 Then
                        duree_en_texte = Str(pipo_double_1) & "m0" & pipo_double_2
                    Else
                        duree_en_texte = Str(pipo_double_1) & "m" & pipo_double_2
                    End If
                    ' The negative dy raises the text off its path, and startOffset 50% with
                    ' text-anchor middle centres it along the link.
                    ligne_as_string = "<text stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CInt(3 * taille_texte) & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CInt(Math.Truncate(demi_largeur_trait_dbl)) & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & "<textPath xlink:href=" & Chr(34) & "#" & CStr(i) & Chr(34) & " startOffset=" & Chr(34) & "50%" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & duree_en_texte & "</textPath></text>"
                    objWriter.WriteLine(ligne_as_string)
                End If
            End If
        Next i

        ' Node squares, looked up by id: grey side 12 by default, red side 20 for "feux", black
        ' side 12 for "gira". The zone test comes last, so a zone node is always a fuchsia square
        ' of side 20, whatever its intersection type.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If

                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "fuchsia"
                End If

                ligne_as_string = "<rect width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34)
                ' The square's corner is moved up and left by the half width, which centres the
                ' square on the node.
                ligne_as_string = ligne_as_string & " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next id

        ' Each existing node row gets its isochrone reach time, written with the same
        ' minutes/seconds format and placed 10 right of and 20 below the node.
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                pipo_double_1 = Math.Truncate(cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) / 60.0#)
                pipo_double_2 = cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) - 60.0# * pipo_double_1
                pipo_double_2 = Math.Truncate(pipo_double_2)
                If pipo_double_2 < 10 Then
                    duree_en_texte = Str(pipo_double_1) & "m0" & pipo_double_2
                Else
                    duree_en_texte = Str(pipo_double_1) & "m" & pipo_double_2
                End If

                ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage + 10) & Chr(34)
                ligne_as_string = ligne_as_string & " y=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage + 20) & Chr(34)
                ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud + 15) & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & duree_en_texte & "</text>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next row_i_noeud

        'AFFICHAGE DES NUMERO DE ZONE
        taille_texte = 50
        ' Zone numbers are written only for zones whose flag is set and that have a node row above
        ' 0. The label goes 50 units right of that node, clear of the time label.
        For j = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) = True AndAlso noeud_row_de_la_zone_row_zone(j) > 0 Then
                row_i_noeud = noeud_row_de_la_zone_row_zone(j)
                ligne_as_string = "<text x=" & Chr(34) & CStr(noeud(row_i_noeud).x_pour_affichage + 50) & Chr(34)
                ligne_as_string = ligne_as_string & " y=" & Chr(34) & CStr(noeud(row_i_noeud).y_pour_affichage + 20) & Chr(34)
                ligne_as_string = ligne_as_string & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                ligne_as_string = ligne_as_string & "Zone " & CStr(j) & "</text>"
                objWriter.WriteLine(ligne_as_string)
            End If
        Next j 'FIN DE AFFICHAGE DES NUMERO DE ZONE

        ' The root element is closed last, and Close flushes the writer so the file is complete on
        ' disk.
        ligne_as_string = "</svg>"
        objWriter.WriteLine(ligne_as_string)
        objWriter.Close()
    End Sub

End Class
