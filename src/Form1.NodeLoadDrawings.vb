' Writes three SVG maps of the road network for the current scenario scenario_i: link flows drawn
' in red, node loads drawn as coloured circles with labels, and the change in node load relative
' to scenario 1. Each procedure deletes and recreates its target file, has
' En_tete_du_fichier_svg_inkscape write the header, draws the same twelve-bar colour legend, then
' offset link lines, then any node shapes, and finally writes the closing svg tag and closes the
' writer. All data comes from form-level state: scenario_i, coeff_mult_largeur_trait_dbl, the
' noeud array and its id-to-row map, the link arrays, charge_row_noeud and
' nombre_de_branches_du_carrefour. Scratch fields such as x1, y1, pipo_int_1 and ligne_as_string
' are shared and overwritten by each procedure, so their values mean nothing between calls. Flows
' and node loads for scenario_i, and for scenario 1 in the delta map, must be filled in before
' these procedures are called.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws each link open to traffic as a red line whose width grows with its flow, so a thicker
    ''' line means a larger flow on that link in scenario_i.
    ''' </summary>
    Public Sub Dessin_du_reseau_des_charges_en_rouge(ByVal fichier As String)
        ' Copies this scenario's width coefficient into a form-level field, which the link loop
        ' below reads. The other two procedures read coeff_mult_largeur_trait_dbl(scenario_i)
        ' directly and do not rely on this field.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)
        '********************************
        If System.IO.File.Exists(fichier) = True Then
            ' Removing an existing file first means the drawing always starts from an empty file
            ' and is never appended to an earlier run.
            System.IO.File.Delete(fichier)
        End If
        ' The writer stays open until the final Close, so everything written between the header
        ' and the closing tag ends up inside the same svg element.
        Dim writer As New System.IO.StreamWriter(fichier)
        'L'en-tête du fichier SVG est écrit par la procédure en-tete_du_fichier_svg
        En_tete_du_fichier_svg_inkscape(writer, fichier)
        '---------
        'dessin des doubles traits pour la légende
        pipo_int_1 = 0
        ' Legend: twelve horizontal bars, with pipo_int_1 taking the values 10, 20, … 120. The
        ' first branch that passes picks the colour. For example, 30 fails every test down to ">
        ' 20" and becomes lawngreen, 110 becomes darkred, 120 becomes black, and 10 passes no
        ' test, so it keeps gainsboro.
        For i = 1 To 12
            ' Only the first bar, where pipo_int_1 is 10, keeps this default colour.
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + 10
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
            '---------
            x1 = marge_des_graphes_en_metre + 0
            ' Each bar runs 400 units from the left margin. Its y grows by 100 per step, for
            ' example margin+100 for the first bar and margin+1200 for the last.
            x2 = marge_des_graphes_en_metre + 400
            y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
            y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
            '---------
            demi_largeur_trait_dbl = 40
            ' A half width of 40 gives 80-unit-thick bars. With a 100-unit pitch, this leaves a
            ' 20-unit gap between neighbouring bars.
            ligne_as_string = "<line"
            'x1
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
            'x2
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
            ' CStr(2 * 40) writes "80". A butt linecap makes each bar stop exactly at x1 and x2
            ' instead of extending past them.
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CStr(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
        Next i
        '=========================================================
        'Boucle AFFICHAGE DES TRAITS DE LINKS BIRDIRECTIONNELS
        For i = 1 To row_max_link
            ' Link rows run from 1 to row_max_link, and only links flagged open to traffic are
            ' drawn. Closed links leave no mark at all.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' The half width is the flow in column 0 of debits_uvp_link times the coefficient,
                ' clamped to at least 1 so that a link with zero flow is still visible. For
                ' example, a flow of 500 with a coefficient of 0.02 gives a half width of 10 and a
                ' 20px stroke.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                couleur_trait = "red"
                '---------
                'avec le décalage transversal .VL et .PL confondus du décalage transversal des PL
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                ' The link row stores the ids of its start and end nodes. Each id goes through
                ' row_noeud_du_id_noeud to reach the node's row and its display coordinates.
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                'cette méthode marche aussi dans le quadrant : x augmente y augmente
                decalage_x = -y2 + y1
                ' (y1 - y2, x2 - x1) is the link direction rotated by 90 degrees. For a link from
                ' (0,0) to (100,0), it gives (0, 100).
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                ' The length of the perpendicular vector equals the link's length. It is used as a
                ' divisor, so the two end nodes need distinct display positions.
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                '*******************************************************************************************************************************
                decalage_x = decalage_x / longueur_du_troncon_dbl
                ' The unit perpendicular is scaled to half width + 1, so the whole stroke lies on
                ' one side of the node-to-node axis with a 1-unit gap. For (0,0) to (100,0) with a
                ' half width of 10, the offset is (0, 11) and the stroke covers y from 1 to 21. A
                ' link going the opposite way gets the opposite perpendicular, so the two
                ' directions of a pair are drawn side by side.
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                '---------
                x1 = x1 + decalage_x
                ' The same offset is applied to both ends, so the line is moved sideways without
                ' changing its length or direction.
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                y2 = y2 + decalage_y
                '---------
                ligne_as_string = "<line"
                'x1
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
                'x2
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
                ' Fix truncates the coordinates and the stroke width toward zero before they are
                ' written. A half width of 10.7 therefore gives a width of 21px.
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next i
        '=========================================================
        '=========================================================
        ligne_as_string = "</svg>"
        ' This tag closes the svg element opened by the header procedure, so nothing may be
        ' written after it.
        writer.WriteLine(ligne_as_string)
        ' Closing the writer flushes the buffered lines to disk. Until then the file may be
        ' incomplete.
        writer.Close()
    End Sub

    ''' <summary>
    ''' Draws the node-load map: the same legend, all open links in pale grey as a backdrop, a small
    ''' dot for every eligible node, a circle sized and coloured by the node's load, and the load as
    ''' a text label. Later elements are painted on top of earlier ones.
    ''' </summary>
    Public Sub Dessin_des_charges_des_noeuds(ByVal fichier As String)
        '********************************
        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New System.IO.StreamWriter(fichier)
        'L'en-tête du fichier SVG est écrit par la procédure en-tete_du_fichier_svg
        En_tete_du_fichier_svg_inkscape(writer, fichier)
        '---------
        'dessin des doubles traits pour la légende
        pipo_int_1 = 0
        ' Same twelve-bar legend as in the link map: bar n has pipo_int_1 = 10n and the same
        ' colour bands.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + 10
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
            '---------
            x1 = marge_des_graphes_en_metre + 0
            ' Bars are 400 units long, and the bar for value v sits at y = margin + 10v.
            x2 = marge_des_graphes_en_metre + 400
            y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
            y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
            '---------
            demi_largeur_trait_dbl = 40
            ' The legend bars are 80 units thick.
            ligne_as_string = "<line"
            'x1
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
            'x2
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CStr(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"
            ' One line element is written per legend bar.
            writer.WriteLine(ligne_as_string)
        Next i
        '=========================================================
        '=========================================================
        'Boucle AFFICHAGE DES TRAITS DE LINKS BIRDIRECTIONNELS
        For i = 1 To row_max_link
            ' Only open links are drawn as backdrop, in the same loop form as the link map.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' The half width comes from the flow times the coefficient, read straight from the
                ' array rather than from coeff_largeur_trait_troncons_dbl, with the same minimum
                ' of 1.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                ' All links are Gainsboro here, so that the coloured node circles drawn afterwards
                ' stand out against them.
                couleur_trait = "Gainsboro"
                '---------
                'avec le décalage transversal .VL et .PL confondus du décalage transversal des PL
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                ' The end points are looked up through the id-to-row map, as in the link map.
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                'cette méthode marche aussi dans le quadrant : x augmente y augmente
                decalage_x = -y2 + y1
                ' Builds the perpendicular (y1 - y2, x2 - x1) used for the sideways offset.
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                ' The link length is the divisor used to normalise the offset.
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                '*******************************************************************************************************************************
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                ' The offset is half width + 1 along the unit perpendicular, which keeps the two
                ' directions of a pair apart.
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                '---------
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                ' The whole line is shifted by the offset.
                y2 = y2 + decalage_y
                '---------
                ligne_as_string = "<line"
                'x1
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
                'x2
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
                ' The stroke width is truncated to an integer before being written.
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CStr(CInt(Fix(2 * demi_largeur_trait_dbl))) & "px"" stroke-linecap=""butt""/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next i
        '=========================================================
        '=========================================================
        'AFFICHAGE DES PETITS POINTS POUR VISUALISER LES NOEUDS
        For id = 1 To num_id_noeud_max
            ' This loop walks node ids from 1 to num_id_noeud_max and maps each id to its row,
            ' while the later loops walk rows directly. A node is drawn only if it exists and is
            ' not a construction node, a zone or a dead end. The same four filters guard every
            ' node loop in this file.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
                    If noeud(row_noeud_du_id_noeud(id)).est_une_zone = False Then
                        If noeud(row_noeud_du_id_noeud(id)).est_impasse = False Then
                            ' A fixed 6-unit grey dot marks the node's position. It is written
                            ' before the load circles, so a load circle with a radius above 6
                            ' covers it.
                            demi_largeur_du_noeud = 6
                            couleur_du_noeud = "grey"
                            ' Unlike the line coordinates, the circle centre is written from CStr
                            ' of the stored value without truncation.
                            ligne_as_string = "<circle r=""" & CStr(demi_largeur_du_noeud) & """ cx=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage) & """ cy=""" & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage) & """ fill=""" & couleur_du_noeud & """/>"
                            writer.WriteLine(ligne_as_string)
                        End If
                    End If
                End If
            End If
        Next id
        '=========================================================
        '=========================================================
        'AFFICHAGE DES RONDS DONT LEUR DIAMETRE INDIQUE LA CHARGE DE TRAFIC DES NOEUDS
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            ' Nodes with a load of zero or less get no circle and no label.
                            If charge_row_noeud(row_i_noeud, scenario_i) > 0 Then
                                ' The radius follows the square root of the load, so the circle's
                                ' area grows in proportion to the load. For example, a load of
                                ' 2500 with a coefficient of 0.01 gives sqrt 50, times 100 is
                                ' 5000, times 0.01 is 50.
                                pipo_double_0 = Math.Sqrt(charge_row_noeud(row_i_noeud, scenario_i))
                                pipo_double_0 = pipo_double_0 * 100
                                ' CInt rounds to the nearest integer, and the radius is then
                                ' clamped to at least 1.
                                demi_largeur_du_noeud = CInt(pipo_double_0 * coeff_mult_largeur_trait_dbl(scenario_i))
                                If demi_largeur_du_noeud < 1 Then demi_largeur_du_noeud = 1
                                couleur_du_noeud = "grey"
                                ' Colour bands are 500 wide, from palegreen above 5 up to black
                                ' above 5000. For example, 2600 fails every test down to "> 2500"
                                ' and becomes gold. A load between 0 and 5 stays grey.
                                If charge_row_noeud(row_i_noeud, scenario_i) > 5000 Then
                                    couleur_du_noeud = "black"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 4500 Then
                                    couleur_du_noeud = "darkred"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 4000 Then
                                    couleur_du_noeud = "red"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 3500 Then
                                    couleur_du_noeud = "tomato"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 3000 Then
                                    couleur_du_noeud = "orange"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 2500 Then
                                    couleur_du_noeud = "gold"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 2000 Then
                                    couleur_du_noeud = "khaki"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 1500 Then
                                    couleur_du_noeud = "yellow"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 1000 Then
                                    couleur_du_noeud = "limegreen"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 500 Then
                                    couleur_du_noeud = "lawngreen"
                                ElseIf charge_row_noeud(row_i_noeud, scenario_i) > 5 Then
                                    couleur_du_noeud = "palegreen"
                                End If
                                ' The circle is written after all the grey dots, so it is painted
                                ' over the dot at the same centre.
                                ligne_as_string = "<circle r=""" & CStr(demi_largeur_du_noeud) & """ cx=""" & CStr(noeud(row_i_noeud).x_pour_affichage) & """ cy=""" & CStr(noeud(row_i_noeud).y_pour_affichage) & """ fill=""" & couleur_du_noeud & """/>"
                                writer.WriteLine(ligne_as_string)
                            End If
                        End If
                    End If
                End If
            End If
        Next row_i_noeud
        '=========================================================
        '=========================================================
        'AFFICHAGE DES CHARGES TEXTES DES NOEUDS
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            If charge_row_noeud(row_i_noeud, scenario_i) > 0 Then
                                ' The font size also follows the square root of the load, at half
                                ' the circle's factor. A load of 2500 with a coefficient of 0.01
                                ' gives 25px, and a very small load can truncate to 0px.
                                pippox_double = Math.Sqrt(charge_row_noeud(row_i_noeud, scenario_i))
                                pippox_double = pippox_double * 50
                                pippox_double = pippox_double * coeff_mult_largeur_trait_dbl(scenario_i)
                                ' Fix truncates the font size toward zero.
                                taille_texte = CInt(Fix(pippox_double))
                                ' The label is anchored 30 units left of and above the node
                                ' centre, so it sits near the node's upper left.
                                ligne_as_string = "<text x=""" & CStr(noeud(row_i_noeud).x_pour_affichage - 30) & """ y=""" & CStr(noeud(row_i_noeud).y_pour_affichage - 30) & """ stroke=""grey"" font-size=""" & CStr(taille_texte) & "px"">"
                                ' The label shows the load truncated to an integer, with no unit.
                                ligne_as_string = ligne_as_string & CStr(CInt(Fix(charge_row_noeud(row_i_noeud, scenario_i)))) & ""
                                ligne_as_string = ligne_as_string & "</text>"
                                writer.WriteLine(ligne_as_string)
                            End If
                        End If
                    End If
                End If
            End If
        Next row_i_noeud
        '=========================================================
        ligne_as_string = "</svg>"
        ' Closes the svg element opened by the header.
        writer.WriteLine(ligne_as_string)
        ' Closing the writer flushes and releases the file.
        writer.Close()
    End Sub

    ''' <summary>
    ''' Draws the change in node load between scenario_i and scenario 1. Circles are sized by the
    ''' size of the change and coloured red for a rise or limegreen for a drop, and each carries a
    ''' signed percentage label, over the same legend, grey links and node dots.
    ''' </summary>
    Public Sub Dessin_des_delta_charges_des_noeuds(ByVal fichier As String)
        '********************************
        If System.IO.File.Exists(fichier) = True Then
            System.IO.File.Delete(fichier)
        End If
        Dim writer As New System.IO.StreamWriter(fichier)
        'L'en-tête du fichier SVG est écrit par la procédure en-tete_du_fichier_svg
        En_tete_du_fichier_svg_inkscape(writer, fichier)
        '---------
        'dessin des doubles traits pour la légende
        pipo_int_1 = 0
        ' Same twelve-bar legend as in the other two maps.
        For i = 1 To 12
            couleur_trait = "gainsboro"
            pipo_int_1 = pipo_int_1 + 10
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
            '---------
            x1 = marge_des_graphes_en_metre + 0
            ' The legend geometry matches the other maps: bars 400 long, stepping down by 100.
            x2 = marge_des_graphes_en_metre + 400
            y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
            y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
            '---------
            demi_largeur_trait_dbl = 40
            ' Legend bars are again 80 units thick.
            ligne_as_string = "<line"
            'x1
            ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
            'x2
            ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CStr(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"
            ' One line element is written per legend bar.
            writer.WriteLine(ligne_as_string)
        Next i
        '=========================================================
        '=========================================================
        'Boucle AFFICHAGE DES TRAITS DE LINKS BIRDIRECTIONNELS
        For i = 1 To row_max_link
            ' Only open links are drawn, in grey, as a backdrop for the delta circles.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                ' The half width is the flow times the coefficient, with a minimum of 1.
                demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_mult_largeur_trait_dbl(scenario_i)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                ' Links are neutral grey so that the red and green circles read clearly.
                couleur_trait = "Gainsboro"
                '---------
                'avec le décalage transversal .VL et .PL confondus du décalage transversal des PL
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                ' The end points are found through the id-to-row map.
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                'cette méthode marche aussi dans le quadrant : x augmente y augmente
                decalage_x = -y2 + y1
                ' Builds the perpendicular (y1 - y2, x2 - x1) for the sideways offset.
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                ' The link length is the divisor for the unit offset.
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                '*******************************************************************************************************************************
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                ' The line is offset by half width + 1, as in the other maps.
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
                '---------
                x1 = x1 + decalage_x
                x2 = x2 + decalage_x
                y1 = y1 + decalage_y
                ' The whole line is shifted by the offset.
                y2 = y2 + decalage_y
                '---------
                ligne_as_string = "<line"
                'x1
                ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
                'x2
                ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
                ' The stroke width is truncated to an integer.
                ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next i
        '=========================================================
        '=========================================================
        'AFFICHAGE DES PETITS POINTS POUR VISUALISER LES NOEUDS
        For row_i_noeud = 1 To row_max_noeud
            ' This dot loop walks node rows directly, while the node-load map walks ids. It uses
            ' the same four filters.
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            ' A fixed 6-unit grey dot is drawn at each eligible node.
                            demi_largeur_du_noeud = 6
                            couleur_du_noeud = "grey"
                            ligne_as_string = "<circle r=""" & CStr(demi_largeur_du_noeud) & """ cx=""" & CStr(noeud(row_i_noeud).x_pour_affichage) & """ cy=""" & CStr(noeud(row_i_noeud).y_pour_affichage) & """ fill=""" & couleur_du_noeud & """/>"
                            ' One circle element is written per eligible node.
                            writer.WriteLine(ligne_as_string)
                        End If
                    End If
                End If
            End If
        Next row_i_noeud
        '=========================================================
        '=========================================================
        'AFFICHAGE DES RONDS DONT LEUR DIAMETRE INDIQUE LA CHARGE DE TRAFIC DES NOEUDS
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            ' Takes the absolute load change against scenario 1, rounded by CInt.
                            ' A change of 0.4 therefore rounds to 0 and is treated as no change.
                            pipo_int_1 = CInt(charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1))
                            If pipo_int_1 < 0 Then pipo_int_1 = 0 - pipo_int_1
                            ' The jump to the label just before Next acts as a continue, skipping
                            ' nodes whose load did not change.
                            If pipo_int_1 = 0 Then GoTo noeud_suivant_pour_les_cercles
                            ' nombre_de_branches_du_carrefour, like charge_row_noeud, is indexed
                            ' by row. Nodes with two branches or fewer get no delta circle.
                            If nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) <= 2 Then GoTo noeud_suivant_pour_les_cercles
                            ' The radius grows with the square root of the change. For example, a
                            ' change of 400 with a coefficient of 0.01 gives 20, times 350 is
                            ' 7000, times 0.01 is 70.
                            pipo_double_0 = Math.Sqrt(pipo_int_1)
                            pipo_double_0 = pipo_double_0 * 350
                            demi_largeur_du_noeud = CInt(pipo_double_0 * coeff_mult_largeur_trait_dbl(scenario_i))
                            If demi_largeur_du_noeud < 1 Then demi_largeur_du_noeud = 1
                            couleur_du_noeud = "grey"
                            ' A higher load in scenario_i than in scenario 1 gives red, otherwise
                            ' limegreen. Equal loads never reach here, so the grey set just above
                            ' is always overwritten.
                            If charge_row_noeud(row_i_noeud, scenario_i) > charge_row_noeud(row_i_noeud, 1) Then
                                couleur_du_noeud = "red"
                            Else
                                couleur_du_noeud = "limegreen"
                            End If
                            ligne_as_string = "<circle r=""" & CStr(demi_largeur_du_noeud) & """ cx=""" & CStr(noeud(row_i_noeud).x_pour_affichage) & """ cy=""" & CStr(noeud(row_i_noeud).y_pour_affichage) & """ fill=""" & couleur_du_noeud & """/>"
                            writer.WriteLine(ligne_as_string)
                        End If
                    End If
                End If
            End If
' Target of the continue jumps in the circle loop.
noeud_suivant_pour_les_cercles:
        Next row_i_noeud
        '=========================================================
        '=========================================================
        'AFFICHAGE DES CHARGES TEXTES DES NOEUDS
        For row_i_noeud = 1 To row_max_noeud
            If noeud(row_i_noeud).noeud_existe = True Then
                If noeud(row_i_noeud).de_construction = False Then
                    If noeud(row_i_noeud).est_une_zone = False Then
                        If noeud(row_i_noeud).est_impasse = False Then
                            ' Recomputes the same rounded absolute change so that labels appear on
                            ' exactly the nodes that received a circle.
                            pipo_int_1 = CInt(charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1))
                            If pipo_int_1 < 0 Then pipo_int_1 = 0 - pipo_int_1
                            If pipo_int_1 = 0 Then GoTo noeud_suivant_pour_les_textes
                            ' Applies the same more-than-two-branches rule as the circle loop.
                            If nombre_de_branches_du_carrefour(row_i_noeud, scenario_i) <= 2 Then GoTo noeud_suivant_pour_les_textes
                            ' The font size grows with the square root of the change. A change of
                            ' 400 with a coefficient of 0.01 gives 20, times 120 is 2400, times
                            ' 0.01 is 24px.
                            pippox_double = Math.Sqrt(pipo_int_1)
                            pippox_double = pippox_double * 120
                            demi_largeur_du_noeud = CInt(Fix(pippox_double * coeff_mult_largeur_trait_dbl(scenario_i)))
                            taille_texte = demi_largeur_du_noeud
                            ' The label sits 40 units left of and 20 units below the node centre,
                            ' offset differently from the load labels in the other map.
                            ligne_as_string = "<text x=""" & CStr(noeud(row_i_noeud).x_pour_affichage - 40) & """ y=""" & CStr(noeud(row_i_noeud).y_pour_affichage + 20) & """ stroke=""grey"" font-size=""" & CStr(taille_texte) & "px"">"
                            ' The signed change as a percentage of the scenario 1 load, truncated
                            ' toward zero. For example, 1200 against 1000 gives "20 %", and 900
                            ' against 1000 gives "-10 %". The scenario 1 load must be nonzero for
                            ' the result to be a finite number.
                            ligne_as_string = ligne_as_string & CStr(Math.Truncate(100 * ((charge_row_noeud(row_i_noeud, scenario_i) - charge_row_noeud(row_i_noeud, 1)) / charge_row_noeud(row_i_noeud, 1)))) & " %"
                            ligne_as_string = ligne_as_string & "</text>"
                            writer.WriteLine(ligne_as_string)
                        End If
                    End If
                End If
            End If
' Target of the continue jumps in the label loop.
noeud_suivant_pour_les_textes:
        Next row_i_noeud
        '=========================================================
        ligne_as_string = "</svg>"
        ' Closes the svg element opened by the header.
        writer.WriteLine(ligne_as_string)
        ' Closing the writer flushes the file.
        writer.Close()
    End Sub

End Class
