' Writes an SVG picture of the road network for the current scenario that compares each open
' link's count (comptages_a_utiliser) with its flow stored at index 0 of debits_tv_link. After the
' header from En_tete_du_fichier_svg_inkscape, elements are written in a fixed order: count bands
' that exceed the flow, flow bands, a colour scale, count bands below the flow, numeric labels,
' node squares, node numbers, zone labels, and then the closing tag. SVG paints later elements
' over earlier ones, so this order decides which part of each band stays visible. The method reads
' shared state (scenario_i, row_max_link, the link, node and zone tables,
' coeff_mult_largeur_trait_dbl, marge_des_graphes_en_metre). It overwrites drawing variables that
' are declared outside it, such as coordinates, widths, colours and text sizes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math

Imports System
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Fabrication du dessin du réseau et des poids respectifs des troncons, indépendamment des calculs."

    ''' <summary>
    ''' Needs display coordinates already set on the nodes and the link-to-node lookups filled for
    ''' scenario_i. The file at fichier is replaced by the new drawing.
    ''' </summary>
    Public Sub Dessin_du_reseau_base_et_comptages(ByVal fichier As String)

        ' Width factor shared by the count bands and the label placement below; the flow band loop
        ' recomputes the same product inline.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(1) * 2


        ' Removes any earlier drawing so the writer starts from an empty file.
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If

        Dim sw As StreamWriter
        sw = New StreamWriter(fichier)

        ' The header has to be written before any element, because every line written later
        ' belongs inside the svg element that is closed at the end.
        En_tete_du_fichier_svg_inkscape(sw, fichier)

        For i = 1 To row_max_link

            ' Red bands are for links whose count is greater than the flow; the green loop below
            ' takes counts that are smaller. A count equal to the flow, or a count of zero or
            ' less, gets neither colour.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True _
            And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 _
            AndAlso link_2_suite(scenario_i, i).comptages_a_utiliser > debits_tv_link(scenario_i, 0, i) Then

                ' Half the stroke width is proportional to the count. It is raised to 1 so that
                ' small counts still show.
                demi_largeur_trait_dbl = Abs(link_2_suite(scenario_i, i).comptages_a_utiliser * coeff_largeur_trait_troncons_dbl)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                couleur_trait = "red"
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                ' (y1 - y2, x2 - x1) is the link direction turned a quarter turn. For example,
                ' nodes (0,0) to (100,0) give (0,100), which points down the screen because SVG y
                ' grows downward. A link running the other way between the same nodes gets the
                ' opposite vector, so the two bands fall on opposite sides.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = sqrt(longueur_du_troncon_dbl)
                ' Dividing by the length makes the vector a unit vector. The two end nodes must
                ' therefore sit at different display points, or the length is zero.
                decalage_x = decalage_x / longueur_du_troncon_dbl
                ' Shifting by half width plus 1 puts the near edge of the stroke 1 unit off the
                ' centerline. With a half width of 5, the example line moves to y = 6 and covers y
                ' = 1 to 11.
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                ligne_as_string = "<line"
                ' Fix then CInt truncates toward zero, so 6.9 is written as 6.
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
                ' Butt caps end the stroke exactly at the shifted end points, with no extension
                ' past the nodes.
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """" _
                                                  & " stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                sw.WriteLine(ligne_as_string)

            End If

        Next i

        For i = 1 To row_max_link

            ' Every open link gets a silver flow band, whatever its count.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then

                ' Unlike the count bands, there is no Abs here, so a negative flow produces a
                ' negative half width that the next test raises to 1.
                demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(1) * 2

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                ' Silver is drawn over the red band from the same offset. If the count is 300, the
                ' flow is 200 and the factor is 0.01, red covers 1 to 7 from the centerline and
                ' silver covers 1 to 5, leaving a red strip from 5 to 7 that shows the excess
                ' count.
                couleur_trait = "silver"
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """" _
                                                  & " stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                sw.WriteLine(ligne_as_string)

            End If

        Next i

        'Echelle en mètre.

        pipo_int_1 = 0

        ' Draws 12 horizontal bars for pipo_int_1 = 10, 20, up to 120, each bar with its own
        ' colour.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + 10
            ' Thresholds are tested from the top down. The value 10 matches none of them and keeps
            ' gainsboro, 20 gives palegreen, 110 gives darkred and 120 gives black.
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

            x1 = marge_des_graphes_en_metre + 0
            x2 = marge_des_graphes_en_metre + 400
            ' Bars sit 100 units apart, from marge + 100 to marge + 1200, and are 80 wide, so a
            ' 20-unit gap separates them.
            y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
            y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
            demi_largeur_trait_dbl = 40

            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """" _
                                              & " stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
            sw.WriteLine(ligne_as_string)
        Next i


        For i = 1 To row_max_link

            ' Green bands are for counts smaller than the flow. They are drawn after the silver
            ' flow band, so they lie on top of it and leave silver showing beyond their outer edge
            ' where the flow exceeds the count.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True _
            And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 _
            AndAlso link_2_suite(scenario_i, i).comptages_a_utiliser < debits_tv_link(scenario_i, 0, i) Then

                demi_largeur_trait_dbl = Abs(link_2_suite(scenario_i, i).comptages_a_utiliser * coeff_largeur_trait_troncons_dbl)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If
                couleur_trait = "lawngreen"
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y

                ligne_as_string = "<line"
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """" _
                                                  & " stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                sw.WriteLine(ligne_as_string)

            End If

        Next i

        taille_texte = 20

        For i = 1 To row_max_link

            ' Both sides of the Or test the same field, so a label is written for every open link
            ' with a positive count.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True _
            And (link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Or _
                 link_2_suite(scenario_i, i).comptages_a_utiliser > 0) Then

                ' This width only places the label; it matches the half width of the flow band.
                demi_largeur_trait_dbl = Abs(debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                ' Midpoint of the link, before the sideways shift.
                coord_x = x1 + x2
                coord_x = coord_x / 2
                coord_y = y1 + y2
                coord_y = coord_y / 2
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                ' The label moves twice the band offset, 2 × (half + 1), which lands beyond the
                ' outer edge of the flow band at 2 × half + 1. With a half width of 2, the band
                ' ends 5 units out and the label sits 6 units out.
                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=""" & CInt(coord_x) & """ y=""" & CInt(coord_y) & """ stroke=""" & "red" & """ font-size=""" & taille_texte & "px"">"
                ' Writes the flow for the link, truncated toward zero.
                ligne_as_string = ligne_as_string & (CInt(Fix(debits_tv_link(scenario_i, 0, i))))
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)

            End If
        Next i

        taille_texte = 40

        For i = 1 To row_max_link

            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True _
            And link_2_suite(scenario_i, i).comptages_a_utiliser > 0 Then

                ' The factor 3/2 pushes this label further out than the flow label. With a flow
                ' half width of 2, this one is 3, so the label sits 8 units from the centerline
                ' instead of 6.
                demi_largeur_trait_dbl = Abs(3 / 2 * debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl)

                If demi_largeur_trait_dbl < 1 Then
                    demi_largeur_trait_dbl = 1
                End If

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                coord_x = x1 + x2
                coord_x = coord_x / 2
                coord_y = y1 + y2
                coord_y = coord_y / 2
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=""" & CInt(coord_x) & """ y=""" & CInt(coord_y) & """ stroke=""" & "red" & """ font-size=""" & taille_texte & "px"">"
                ' Writes flow minus count. A flow of 200 and a count of 300 give -100, so a
                ' negative number marks a count above the flow.
                ligne_as_string = ligne_as_string & (CInt(Fix(debits_tv_link(scenario_i, 0, i) - link_2_suite(scenario_i, i).comptages_a_utiliser)))
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)

            End If
        Next i


        ' Every id from 1 to num_id_noeud_max is looked up, so an id with no node must map to a
        ' row whose noeud_existe is False.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"
                ' Signal-controlled nodes are drawn larger, 20 units wide against 12 for the
                ' others.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 10
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If
                ' The zone test comes last, so a zone node is fuchsia whatever its intersection
                ' type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If
                ' Subtracting the half width centres the square on the node position.
                ligne_as_string = "<rect" _
                                  & " width=""" & 2 * demi_largeur_du_noeud & """" _
                                  & " height=""" & 2 * demi_largeur_du_noeud & """" _
                                  & " x=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & """" _
                                  & " y=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & """" _
                                  & " fill=""" & couleur_du_noeud & """" _
                                  & "/>"
                sw.WriteLine(ligne_as_string)
            End If
        Next id

        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                'Dans cette boucle 'for', on inscrit le numero du noeud
                ligne_as_string = "<text" _
                                  & " x=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & """" _
                                  & " y=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & """" _
                                  & " stroke=""grey" & """" _
                                  & " font-size=""" & taille_texte_numero_noeud & "px"">"
                ' The node id is added as text, offset 10 right and 20 down from the node.
                ligne_as_string = ligne_as_string & (id)
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)
            End If
        Next id

        taille_texte = 50

        For j = 1 To row_max_zone
            ' Labels only zones whose flag is set and which have a node id above 0, using that
            ' node's position shifted 50 right.
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) = True _
            AndAlso noeud_id_de_la_zone_row_zone(j) > 0 Then
                id_noeud = noeud_id_de_la_zone_row_zone(j)
                ligne_as_string = "<text" _
                                  & " x=""" & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & """" _
                                  & " y=""" & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & """" _
                                  & " stroke=""grey" & """" _
                                  & " font-size=""" & taille_texte & "px"">"
                ligne_as_string = ligne_as_string & ("Zone ") & (j)
                ligne_as_string = ligne_as_string & "</text>"
                sw.WriteLine(ligne_as_string)
            End If
        Next j

        ' Closes the svg element opened by the header. Close then flushes the writer and releases
        ' the file.
        ligne_as_string = "</svg>"
        sw.WriteLine(ligne_as_string)

        sw.Close()


    End Sub

#End Region

End Class
