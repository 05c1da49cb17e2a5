' Writes the road network to an SVG drawing file, in two variants. Each routine deletes any file
' already at the path and has En_tete_du_fichier_svg_inkscape write the header. It then emits
' elements in a fixed order: links, link labels, node squares, node numbers, zone names, and
' finally the closing svg tag. SVG paints later elements over earlier ones, so this order decides
' what hides what. The first variant lays a 100/500 grid under everything and sizes links by
' priority; the second sizes links by capacity times a per-scenario coefficient and colours them
' by category. Both read shared form state (noeud through row_noeud_du_id_noeud, link_1_fixe, and
' link_2_suite at scenario_i) and overwrite shared scratch fields such as x1, coord_x,
' ligne_as_string and taille_texte.
Option Strict Off
Option Explicit On
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' déclaration de nouvelle variable pour améliorer la visibilité des figures d'évacuation tsunami


#Region "Tunnel de Toulon"

#End Region


#Region "version préparée pour Tunnel de Toulon"

    ''' <summary>
    ''' Draws the grid, priority-sized links with their category numbers, typed node squares, node
    ''' ids and zone names into the SVG file at fichier.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_categories_des_noeuds_et_troncons_et_grille(ByVal fichier As String)
        ' Any earlier drawing at this path is removed before a new writer opens the file.
        If File.Exists(fichier) Then File.Delete(fichier)
        Dim writer As New StreamWriter(fichier)
        ' Everything below is written after this header and before the closing </svg> line at the
        ' end of the routine.
        En_tete_du_fichier_svg_inkscape(writer, fichier)


#Region " Dessin de la grille "
        ' Do...Loop While tests after the body, so a line at 0 is written even when the frame
        ' height is 0 or negative. Lines then follow every 100 units up to and including the last
        ' multiple not above the height; a height of 1250 gives 13 minor lines, 0 to 1200.
        ordonnee_ligne = 0
        Do '======================== Grille minor horizonatle
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CStr(cadre_reseau_x1_egal_0) & """ y1=""" & CStr(ordonnee_ligne) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CStr(cadre_reseau_x2_positif) & """ y2=""" & CStr(ordonnee_ligne) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 100
        Loop While ordonnee_ligne <= cadre_reseau_y2_positif

        abscisse_ligne = 0
        Do '======================== Grille minor vertical
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CStr(abscisse_ligne) & """ y1=""" & CStr(cadre_reseau_y1_egal_0) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CStr(abscisse_ligne) & """ y2=""" & CStr(cadre_reseau_y2_positif) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""1px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 100
        Loop While abscisse_ligne <= cadre_reseau_x2_positif

        ' Major lines come after the minor ones, so the 5px lines at multiples of 500 lie over the
        ' 1px lines at the same places; a height of 1250 gives major lines at 0, 500 and 1000.
        ordonnee_ligne = 0
        Do '======================== Grille major horizonatle
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CStr(cadre_reseau_x1_egal_0) & """ y1=""" & CStr(ordonnee_ligne) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CStr(cadre_reseau_x2_positif) & """ y2=""" & CStr(ordonnee_ligne) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            ordonnee_ligne = ordonnee_ligne + 500
        Loop While ordonnee_ligne <= cadre_reseau_y2_positif

        abscisse_ligne = 0
        Do '======================== Grille major vertical
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CStr(abscisse_ligne) & """ y1=""" & CStr(cadre_reseau_y1_egal_0) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CStr(abscisse_ligne) & """ y2=""" & CStr(cadre_reseau_y2_positif) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""silver"" stroke-width=""5px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
            abscisse_ligne = abscisse_ligne + 500
        Loop While abscisse_ligne <= cadre_reseau_x2_positif
#End Region

#Region " Dessin des troncons "

        ' Resets the shared width coefficient to 1; this routine takes its link widths from
        ' priority, not capacity.
        coeff_largeur_trait_troncons_dbl = 1
        ' Links are written after the grid, so they cover it.
        For i = 1 To row_max_link '===================== Dessin des links, gros trait
            demi_largeur_trait_dbl = 15
            couleur_trait = "grey"
            ' Priority 2 gives half-width 20 (a 40px stroke), and every other priority gives 15. A
            ' link closed to VL/PL traffic is orange at 15 whatever its priority, because that
            ' test comes last.
            If link_2_suite(scenario_i, i).priority = 2 Then demi_largeur_trait_dbl = 20
            If link_2_suite(scenario_i, i).priority = 1 Then demi_largeur_trait_dbl = 15
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then
                couleur_trait = "orange"
                demi_largeur_trait_dbl = 15

            End If
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            ' (y1−y2, x2−x1) is the link direction turned a quarter turn. Normalising it and
            ' scaling by half-width+1 shifts the whole line sideways. Example: a link
            ' (0,0)→(100,0) gives vector (0,100), length 100, shift (0,16) for half-width 15, so
            ' it is drawn at y=16. The reverse link (100,0)→(0,0) gets (0,−100) and is drawn at
            ' y=−16, so the two directions of a street show side by side.
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2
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
            ' With the centre shifted half+1 and a stroke 2×half wide, the band runs from 1 to 31
            ' units off the node axis for half 15. That leaves a 1-unit gap between opposite
            ' directions. Fix truncates the ends toward zero before they are written as integers.
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CStr(CInt(Fix(x1))) & """ y1=""" & CStr(CInt(Fix(y1))) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CStr(CInt(Fix(x2))) & """ y2=""" & CStr(CInt(Fix(y2))) & """"
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CStr(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
        Next i

        ' The shared font size is set back to 20 because the zone loop below and the other routine
        ' leave it at 50.
        taille_texte = 20 'on remet cette valeur

        ' Recomputes the same half-width as the stroke loop so each label lands just outside its
        ' own band; keep both rule sets in step.
        For i = 1 To row_max_link '===================== Dessin des links, categorie
            demi_largeur_trait_dbl = 15
            If link_2_suite(scenario_i, i).priority = 2 Then demi_largeur_trait_dbl = 20
            If link_2_suite(scenario_i, i).priority = 1 Then demi_largeur_trait_dbl = 15
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = False Then demi_largeur_trait_dbl = 15
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            ' Midpoint of the link, before any sideways shift.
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
            ' The midpoint moves by twice the band offset: for half 15 the anchor sits 32 units
            ' off the axis, just past the band's outer edge at 31.
            coord_x = Fix(coord_x + 2 * decalage_x)
            coord_y = Fix(coord_y + 2 * decalage_y)
            ' The label is the link's row_category from the fixed link data, so it is the same in
            ' every scenario; only the width depends on scenario_i.
            ligne_as_string = "<text x=""" & CStr(CInt(coord_x)) & """ y=""" & CStr(CInt(coord_y)) & """ stroke=""red"" font-size=""" & CStr(taille_texte) & "px"">"
            ligne_as_string = ligne_as_string & CStr(link_1_fixe(i).row_category)
            ligne_as_string = ligne_as_string & "</text>"
            writer.WriteLine(ligne_as_string)
        Next i
#End Region

#Region " Dessin des noeuds "

        ' Loops over node ids, not rows. row_noeud_du_id_noeud maps each id to its row, and
        ' noeud_existe skips ids with no node. Squares are drawn after the links, so they cover
        ' the link ends.
        For id = 1 To num_id_noeud_max '===================== Dessin des nodes
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                ' The tests run in order and each match overwrites the earlier one: the
                ' under-construction flag beats the intersection type, and the zone flag beats
                ' both. A type matching none of the four stays grey with half-size 7.
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then demi_largeur_du_noeud = 10 : couleur_du_noeud = "red"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then demi_largeur_du_noeud = 5 : couleur_du_noeud = "black"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then demi_largeur_du_noeud = 8 : couleur_du_noeud = "lime"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then demi_largeur_du_noeud = 3 : couleur_du_noeud = "silver"
                If noeud(row_noeud_du_id_noeud(id)).de_construction = True Then demi_largeur_du_noeud = 8 : couleur_du_noeud = "orange"
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then demi_largeur_du_noeud = 12 : couleur_du_noeud = "fuchsia"
                ' Scales by coeff_taille_noeud/10: a coefficient of 10 keeps the size, and 15
                ' turns a signalled node's 10 into 15, a 30-unit square. CInt rounds halves to
                ' even, so 2.5 becomes 2.
                demi_largeur_du_noeud = CInt(coeff_taille_noeud / 10 * demi_largeur_du_noeud)
                ' rect places its top-left corner at x, y, so subtracting the half-size centres
                ' the square on the node.
                ligne_as_string = "<rect width=""" & CStr(2 * demi_largeur_du_noeud) & """ height=""" & CStr(2 * demi_largeur_du_noeud) & """"
                ligne_as_string = ligne_as_string & " x=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & """"
                ligne_as_string = ligne_as_string & " fill=""" & couleur_du_noeud & """/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next id

        ' Numbers are written after every square, so no later square can hide them.
        For id = 1 To num_id_noeud_max '===================== Numero des nodes
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ' Numbers sit 10 right of the node centre and 20 below it,
                ' whatever the node's size.
                ligne_as_string = "<text x=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & CStr(taille_texte_numero_noeud) & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next id
#End Region


        ' Zone names use 50px text, and taille_texte keeps this value after the routine returns.
        taille_texte = 50
        For j = 1 To row_max_zone '===================== Nom des zones sur le réseau
            ' A zone is labelled only when its existence flag is set and it has a positive node
            ' id. The text is "Zone" plus the zone row j, placed 50 right of and 20 below the
            ' zone's node.
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) = True AndAlso noeud_id_de_la_zone_row_zone(j) > 0 Then
                id_noeud = noeud_id_de_la_zone_row_zone(j)
                ligne_as_string = "<text x=""" & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & CStr(taille_texte) & "px"">"
                ligne_as_string = ligne_as_string & "Zone " & j
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next j
        ' Closes the document; Close flushes the buffered text to disk and releases the file.
        ligne_as_string = "</svg>"
        writer.WriteLine(ligne_as_string)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Draws links coloured by category, with widths set by capacity, plus category numbers on open
    ''' links, node squares, node ids and zone names; there is no grid.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_categorie_des_troncons(ByVal fichier As String)

        ' The per-scenario multiplier is stored in the shared field and reused by the label loop
        ' below.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)


        If File.Exists(fichier) Then File.Delete(fichier)
        Dim writer As New StreamWriter(fichier)
        En_tete_du_fichier_svg_inkscape(writer, fichier)
        For i = 1 To row_max_link '===================== Dessin des links, trait colore selon la categorie
            If Not link_1_fixe(i).connecte_une_zone Then
                ' Half-width is Truncate(capacity × coefficient): capacity 1800 with coefficient
                ' 0.01 gives 18, a 36px stroke. Links connecting a zone get a fixed half-width of
                ' 20 whatever their capacity.
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20 'FIX1 sur la variation de la largeur des connecteurs
            End If

            demi_largeur_trait_dbl = System.Math.Truncate(pippox_double)
            ' Values under 1, such as zero capacity, are raised to 1, so such a link is still
            ' drawn with a 2px stroke.
            If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
            ' Gainsboro remains for closed links and for open links whose category matches no
            ' branch below, such as 0 or negative values.
            couleur_trait = "gainsboro"
            pipo_int_1 = link_1_fixe(i).row_category
            ' Open links take one colour per category from 1 to 32. Category 32 is caught by the
            ' Teal branch, so Thistle applies only from 33 upward.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True Then
                If pipo_int_1 = 1 Then
                    couleur_trait = "black"
                ElseIf pipo_int_1 = 2 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 = 3 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 = 4 Then
                    couleur_trait = "tomato"
                ElseIf pipo_int_1 = 5 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 = 6 Then
                    couleur_trait = "gold"
                ElseIf pipo_int_1 = 7 Then
                    couleur_trait = "khaki"
                ElseIf pipo_int_1 = 8 Then
                    couleur_trait = "yellow"
                ElseIf pipo_int_1 = 9 Then
                    couleur_trait = "Chocolate"
                ElseIf pipo_int_1 = 10 Then
                    couleur_trait = "Coral"
                ElseIf pipo_int_1 = 11 Then
                    couleur_trait = "DarkBlue"
                ElseIf pipo_int_1 = 12 Then
                    couleur_trait = "DarkGoldenRod"
                ElseIf pipo_int_1 = 13 Then
                    couleur_trait = "DarkKhaki"
                ElseIf pipo_int_1 = 14 Then
                    couleur_trait = "DarkMagenta"
                ElseIf pipo_int_1 = 15 Then
                    couleur_trait = "DarkOliveGreen"
                ElseIf pipo_int_1 = 16 Then
                    couleur_trait = "DarkOrchid"
                ElseIf pipo_int_1 = 17 Then
                    couleur_trait = "DarkSeaGreen"
                ElseIf pipo_int_1 = 18 Then
                    couleur_trait = "DarkSlateBlue"
                ElseIf pipo_int_1 = 19 Then
                    couleur_trait = "DarkSlateGray"
                ElseIf pipo_int_1 = 20 Then
                    couleur_trait = "DeepPink"
                ElseIf pipo_int_1 = 21 Then
                    couleur_trait = "DeepSkyBlue"
                ElseIf pipo_int_1 = 22 Then
                    couleur_trait = "IndianRed"
                ElseIf pipo_int_1 = 23 Then
                    couleur_trait = "Indigo"
                ElseIf pipo_int_1 = 24 Then
                    couleur_trait = "Khaki"
                ElseIf pipo_int_1 = 25 Then
                    couleur_trait = "LightBlue"
                ElseIf pipo_int_1 = 26 Then
                    couleur_trait = "LightSeaGreen"
                ElseIf pipo_int_1 = 27 Then
                    couleur_trait = "LightSteelBlue"
                ElseIf pipo_int_1 = 28 Then
                    couleur_trait = "MediumPurple"
                ElseIf pipo_int_1 = 29 Then
                    couleur_trait = "MediumSeaGreen"
                ElseIf pipo_int_1 = 29 Then
                    couleur_trait = "OliveDrab"
                ElseIf pipo_int_1 = 30 Then
                    couleur_trait = "Peru"
                ElseIf pipo_int_1 = 31 Then
                    couleur_trait = "Plum"
                ElseIf pipo_int_1 = 32 Then
                    couleur_trait = "Teal"
                ElseIf pipo_int_1 >= 32 Then
                    couleur_trait = "Thistle"
                End If
            End If
            ' Same sideways shift as in the first routine, but with the capacity-based half-width,
            ' so wider links sit further from the node axis.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2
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
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=""" & CStr(CInt(Fix(x1))) & """ y1=""" & CStr(CInt(Fix(y1))) & """"
            ligne_as_string = ligne_as_string & " x2=""" & CStr(CInt(Fix(x2))) & """ y2=""" & CStr(CInt(Fix(y2))) & """"
            ' The half-width is already a whole number, so CInt of twice it is exact.
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CStr(CInt(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
        Next i

        ' Labels in this variant use 60px text.
        taille_texte = 60
        For i = 1 To row_max_link '===================== Dessin des links, categorie
            ' Only open links with a positive category are labelled. The half-width is recomputed
            ' exactly as in the stroke loop so the label clears the band.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL = True AndAlso link_1_fixe(i).row_category > 0 Then
                If Not link_1_fixe(i).connecte_une_zone Then
                    pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                Else
                    pippox_double = 20 'FIX1 sur la variation de la largeur des connecteurs
                End If
                demi_largeur_trait_dbl = System.Math.Truncate(pippox_double)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                pipo_int_2 = link_1_fixe(i).row_category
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
                ' Twice the offset puts the anchor past the band edge: half 18 gives an anchor 38
                ' off the axis, with the band's outer edge at 37.
                coord_x = Fix(coord_x + 2 * decalage_x)
                coord_y = Fix(coord_y + 2 * decalage_y)
                '.........................................................................(label courant)
                '.............................................................................(couleur)
                ligne_as_string = "<text x=""" & CStr(CInt(coord_x)) & """ y=""" & CStr(CInt(coord_y)) & """ stroke=""red"" font-size=""" & CStr(taille_texte) & "px"">"
                ligne_as_string = ligne_as_string & CStr(pipo_int_2)
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next i

        ' Unlike the first routine, sizes are not scaled by coeff_taille_noeud and there is no
        ' under-construction case. A signalled node has half-size 8 here, not 10.
        For id = 1 To num_id_noeud_max '===================== Dessin des nodes
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then demi_largeur_du_noeud = 8 : couleur_du_noeud = "red"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then demi_largeur_du_noeud = 5 : couleur_du_noeud = "black"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then demi_largeur_du_noeud = 8 : couleur_du_noeud = "lime"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then demi_largeur_du_noeud = 3 : couleur_du_noeud = "silver"
                ' Tested last, so a zone node is fuchsia with half-size 12 whatever its
                ' intersection type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone = True Then demi_largeur_du_noeud = 12 : couleur_du_noeud = "fuchsia"
                ligne_as_string = "<rect width=""" & CStr(2 * demi_largeur_du_noeud) & """ height=""" & CStr(2 * demi_largeur_du_noeud) & """"
                ligne_as_string = ligne_as_string & " x=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & """"
                ligne_as_string = ligne_as_string & " fill=""" & couleur_du_noeud & """/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next id

        ' Node ids are placed as in the first routine: 10 right of and 20 below the centre, drawn
        ' over the squares.
        For id = 1 To num_id_noeud_max '===================== Numero des nodes
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe = True Then
                ligne_as_string = "<text x=""" & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & CStr(taille_texte_numero_noeud) & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next id
        ' Zone names use the same rule and placement as the first routine, in 50px text that stays
        ' in taille_texte afterwards.
        taille_texte = 50
        For j = 1 To row_max_zone '===================== Nom des zones sur le réseau
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) = True AndAlso noeud_id_de_la_zone_row_zone(j) > 0 Then
                id_noeud = noeud_id_de_la_zone_row_zone(j)
                ligne_as_string = "<text x=""" & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50) & """ y=""" & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20) & """ stroke=""black"" font-size=""" & CStr(taille_texte) & "px"">"
                ligne_as_string = ligne_as_string & "Zone " & j
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next j
        ' Closes the svg element opened by the header and releases the file.
        ligne_as_string = "</svg>"
        writer.WriteLine(ligne_as_string)
        writer.Close()
    End Sub

#End Region

End Class
