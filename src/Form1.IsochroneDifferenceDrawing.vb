' Writes an SVG drawing that compares one traffic scenario, chosen by scenario_i, with scenario 1:
' links are coloured and labelled by the change in loaded travel time and drawn over grey capacity
' bands, with node markers and zone names on top. Each SVG element is built as a text line and
' written straight to a StreamWriter in layer order, because later SVG elements paint over earlier
' ones. Coordinates come from each node's x_pour_affichage and y_pour_affichage, reached from a
' link row through its departure or arrival node id and row_noeud_du_id_noeud. Scratch values such
' as coordinates, colours, sizes and the line text live in form fields shared with the rest of
' Form1, so after the call they hold whatever the last element left; taille_texte, for instance,
' ends at 50.
Option Strict Off
Option Explicit On

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Expects the network, the flows in debits_uvp_link and the travel times in link_2_suite to be
	''' filled for scenario_i and for scenario 1; only links open to VL_PL traffic in scenario_i are
	''' drawn.
	''' </summary>
	Public Sub Dessin_diff_isochrones_sens_depart(ByVal fichier As String)
		'===================================================================================================================================================================

		If System.IO.File.Exists(fichier) Then
			' Any earlier file at this path is removed, so the drawing starts from an empty file.
			System.IO.File.Delete(fichier)
		End If

		Dim writer As New System.IO.StreamWriter(fichier)

		' The header is written before any element; the method itself only adds the closing svg
		' tag at the very end.
		En_tete_du_fichier_svg_inkscape(writer, fichier)
		'
		'=========================================================================================================
		' Dessin du repère. EN HAUT. Pour que toutes les annotation sur le graphe y soient en dessous
		pipo_int_1 = 0
		' Each pass raises pipo_int_1 by 10, giving twelve bands for the values 10 to 120, each
		' drawn at y = margin + 10 × value; e.g. the fifth pass gives 50, so y = margin + 500 and
		' the colour test stops at "> 40", yellow.
		For i = 1 To 12
			' Définition des couleurs des valeurs
			couleur_trait = "gainsboro"
			pipo_int_1 = pipo_int_1 + 10
			' The thresholds are tested from the top down and the first match wins: 10 matches
			' none and keeps gainsboro, 110 gets darkred, and only 120 is above 110 and gets
			' black.
			If pipo_int_1 > 110 Then
				couleur_trait = "black"
			ElseIf pipo_int_1 > 100 Then
				Me.couleur_trait = "darkred"
			ElseIf pipo_int_1 > 90 Then
				Me.couleur_trait = "red"
			ElseIf pipo_int_1 > 80 Then
				Me.couleur_trait = "tomato"
			ElseIf pipo_int_1 > 70 Then
				Me.couleur_trait = "orange"
			ElseIf pipo_int_1 > 60 Then
				Me.couleur_trait = "gold"
			ElseIf pipo_int_1 > 50 Then
				Me.couleur_trait = "khaki"
			ElseIf pipo_int_1 > 40 Then
				Me.couleur_trait = "yellow"
			ElseIf pipo_int_1 > 30 Then
				Me.couleur_trait = "limegreen"
			ElseIf pipo_int_1 > 20 Then
				couleur_trait = "lawngreen"
			ElseIf pipo_int_1 > 10 Then
				couleur_trait = "palegreen"
			End If
			' Dessin de la ligne 
			x1 = marge_des_graphes_en_metre + 0
			x2 = marge_des_graphes_en_metre + 400
			y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
			y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
			' A half-width of 40 gives 80 px strokes on bands 100 apart, which leaves a 20-unit
			' gap between neighbouring bands.
			demi_largeur_trait_dbl = 40
			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string + " x1=" & """" & CInt(Fix(x1)) & """" & " y1=" & """" & CInt(Fix(y1)) & """"
			ligne_as_string = ligne_as_string + " x2=" & """" & CInt(Fix(x2)) & """" & " y2=" & """" & CInt(Fix(y2)) & """"
			ligne_as_string = ligne_as_string + " fill=" & """" & "none" & """" & " stroke=" & """" & couleur_trait & """" & " stroke-width=" & """" & 2 * demi_largeur_trait_dbl & "px" & """" & " stroke-linecap=" & """" & "butt" & """" & "/>"
			writer.WriteLine(ligne_as_string)
		Next i

		'=========================================================================================================
		' Dessin des liens noirs 
		For i = 1 To row_max_link
			' Grey capacity layer. Both link layers shift their line by half-width + 1, so each
			' band starts 1 unit from the node-to-node axis and grows outward; the flow band drawn
			' later covers the inner part of this band, leaving grey visible where flow is below
			' capacity.
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
				'=============================================================================================================
				' Dessin des liens vierges
				demi_largeur_trait_dbl = link_1_fixe(i).capacity / 70
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
				couleur_trait = "Gainsboro"

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				'=============================================================================================================
				' on déplace le vecteur à dessiner dans la direction perpendiculaire à celle du vecteur
				decalage_x = (-y2 + y1)
				decalage_y = (-x1 + x2)

				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				' The length is a divisor, so the two end nodes of a drawn link must not share the
				' same display position.
				longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)

				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x

				y1 = y1 + decalage_y
				y2 = y2 + decalage_y

				'=============================================================================================================
				' Dessin du trait
				ligne_as_string = "<line"
				' CInt(Fix()) truncates toward zero, so every attribute is written as an integer.
				ligne_as_string = ligne_as_string + " x1=" & """" & CInt(Fix(x1)) & """" & " y1=" & """" & CInt(Fix(y1)) & """"
				ligne_as_string = ligne_as_string + " x2=" & """" & CInt(Fix(x2)) & """" & " y2=" & """" & CInt(Fix(y2)) & """"
				ligne_as_string = ligne_as_string + " fill=" & """" & "none" & """" & " stroke=" & """" & couleur_trait & """" & " stroke-width=" & """" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & """" & " stroke-linecap=" & """" & "butt" & """" & "/>"
				writer.WriteLine(ligne_as_string)
			End If
		Next i

		' Dessin des liens colorés
		For i = 1 To row_max_link
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
				'=============================================================================================================
				' Largeur du trait selon le débit
				demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 70
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
				pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

				couleur_trait = "gainsboro"

				' The difference is in seconds, scenario_i minus scenario 1. Slower by more than
				' 15 s is red, faster by more than 15 s is green, and anything within ±15 s,
				' including exactly 15, is grey; when scenario_i is 1, every link is grey.
				pipo_double_1 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - link_2_suite(1, i).tps_parcours_en_charge_en_s

				If pipo_double_1 > 15 Then
					couleur_trait = "red"
				ElseIf pipo_double_1 < -15 Then
					couleur_trait = "green"
				Else
					couleur_trait = "grey"
				End If

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				'=============================================================================================================
				' on déplace le vecteur à dessiner dans la direction perpendiculaire à celle du vecteur

				decalage_x = (-y2 + y1)
				decalage_y = (-x1 + x2)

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

				'=============================================================================================================
				' Dessin du chemin
				x1 = System.Math.Truncate(x1)
				x2 = System.Math.Truncate(x2)
				y1 = System.Math.Truncate(y1)
				y2 = System.Math.Truncate(y2)

				' id = i is the target of the textPath labels written in the next loop. The path
				' runs from the arrival node to the departure node, and text placed on it follows
				' that direction.
				ligne_as_string = "<path id=" & """" & i & """" & " d="
				ligne_as_string = ligne_as_string & """" & "M " & x2 & "," & y2
				ligne_as_string = ligne_as_string & " L " & x1 & "," & y1 & """"
				ligne_as_string = ligne_as_string & " fill=" & """" & "none" & """" & " stroke=" & """" & couleur_trait & """" & " stroke-width=" & """" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px" & """" & " stroke-linecap=" & """" & "butt" & """" & "/>"
				writer.WriteLine(ligne_as_string)
			End If
		Next i

		' ON dessine le texte des écarts de temps
		For i = 1 To row_max_link
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso debits_uvp_link(scenario_i, 0, i) > 0 Then
				'=============================================================================================================
				' Largeur du trait selon le débit
				demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) / 60
				If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				coord_x = x1 + x2
				coord_x = coord_x / 2
				coord_y = y1 + y2
				coord_y = coord_y / 2

				decalage_x = (-y2 + y1)
				decalage_y = (-x1 + x2)

				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = System.Math.Sqrt(longueur_du_troncon_dbl)

				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)

				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

				coord_x = System.Math.Truncate(coord_x + 2 * decalage_x)
				coord_y = System.Math.Truncate(coord_y + 2 * decalage_y)

				' Flow and real length each count up to 500, so the sum ranges from 0 to 1000 and
				' taille_texte from 0 to 40. E.g. flow 300 and length 800 give (300 + 500) / 1000
				' × 40 = 32, written as font-size 96px.
				pippox_double = 0
				If debits_uvp_link(scenario_i, 0, i) > 500 Then
					pippox_double = 500
				Else
					pippox_double = debits_uvp_link(scenario_i, 0, i)
				End If
				If link_1_fixe(i).longueur_reelle_en_m > 500 Then
					pippox_double = pippox_double + 500
				Else
					pippox_double = pippox_double + link_1_fixe(i).longueur_reelle_en_m
				End If
				pippox_double = pippox_double / 1000
				pippox_double = 40 * pippox_double
				taille_texte = CInt(Fix(pippox_double))

				' A label is written only when taille_texte exceeds 10, which needs a sum of at
				' least 275, so short, lightly loaded links stay unlabelled.
				If taille_texte > 10 Then
					pipo_double_1 = link_2_suite(scenario_i, i).tps_parcours_en_charge_en_s - link_2_suite(1, i).tps_parcours_en_charge_en_s
					' Minutes and seconds are both truncated toward zero, so they share the sign
					' of the difference. −75 s gives −1 and −15, written "-1m 15" once the
					' seconds' sign is dropped; Str puts a leading space before non-negative
					' numbers, so 125 s becomes " 2m0 5". Under one minute only the seconds are
					' written, e.g. −40 s gives "-40".
					pipo_double_2 = System.Math.Truncate(pipo_double_1 / 60)
					pipo_double_3 = pipo_double_1 - pipo_double_2 * 60
					pipo_double_3 = System.Math.Truncate(pipo_double_3)
					If pipo_double_2 = 0 Then
						duree_en_texte = Str(pipo_double_3)
					Else
						If pipo_double_1 >= 0 Then
							If pipo_double_3 < 10 Then
								duree_en_texte = Str(pipo_double_2) + "m" + "0" + Str(pipo_double_3)
							Else
								duree_en_texte = Str(pipo_double_2) + "m" + Str(pipo_double_3)
							End If
						End If
						If pipo_double_1 < 0 Then
							If pipo_double_3 > -10 Then
								duree_en_texte = Str(pipo_double_2) + "m" + "0" + Str(-pipo_double_3)
							Else
								duree_en_texte = Str(pipo_double_2) + "m" + Str(-pipo_double_3)
							End If
						End If
					End If

					' The label colours use the same ±15 s thresholds as the path, and the
					' negative dy lifts the text by the half-width so it sits off the stroke.
					If pipo_double_1 < -15 Then
						ligne_as_string = "<text " + "stroke=" & """" & "green" & """" & " font-size=" & """" & 3 * taille_texte & "px" & """" & " style=" & """" & "text-anchor: middle" & """" & " dy=" & """" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
					ElseIf pipo_double_1 > 15 Then
						ligne_as_string = "<text " + "stroke=" & """" & "red" & """" & " font-size=" & """" & 3 * taille_texte & "px" & """" & " style=" & """" & "text-anchor: middle" & """" & " dy=" & """" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
					Else
						ligne_as_string = "<text " + "stroke=" & """" & "grey" & """" & " font-size=" & """" & 3 * taille_texte & "px" & """" & " style=" & """" & "text-anchor: middle" & """" & " dy=" & """" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
					End If

					' startOffset 50% with text-anchor middle centres the label along the path of
					' the same link.
					ligne_as_string = ligne_as_string + ">" & "<textPath xlink:href=" & """" & "#" & i & """" & " startOffset=" & """" & "50%" & """" + ">"

					ligne_as_string = ligne_as_string + duree_en_texte & ""
					ligne_as_string = ligne_as_string + "</textPath></text>"
					writer.WriteLine(ligne_as_string)
				End If

			End If

		Next i

		'=========================================================================================================
		'=========================================================================================================
		' Pour faire un carré autour des noeuds (fuchsia pour les ZONES)
		For id = 1 To num_id_noeud_max
			If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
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

				' x and y are moved back by the half-width, which centres the square on the node's
				' display position.
				ligne_as_string = "<rect " & _
				 "width=" & """" & (2 * demi_largeur_du_noeud) & """" & " height=" & """" & (2 * demi_largeur_du_noeud) & """" & _
				 " x=" & """" & (noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & """" & " y=" & """" & (noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & """" & _
				 " fill=" & """" & couleur_du_noeud & """" & "/>"
				writer.WriteLine(ligne_as_string)
			End If

		Next id

		'=========================================================================================================
		' DESSIN DES ECARTS DE TEMPS AUX NOEUDS
		'=========================================================================================================
		For row_i_noeud = 1 To row_max_noeud
			If noeud(row_i_noeud).noeud_existe Then
				pipo_double_1 = cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud) - cout_tps_pour_isochrone_atteinte_du_row_noeud(row_i_noeud)
				pipo_double_2 = System.Math.Truncate(pipo_double_1 / 60)
				pipo_double_3 = pipo_double_1 - 60 * pipo_double_2
				pipo_double_3 = System.Math.Truncate(pipo_double_3)
				If pipo_double_2 = 0 Then
					duree_en_texte = Str(pipo_double_3)
				Else
					If pipo_double_1 >= 0 Then
						If pipo_double_3 < 10 Then
							duree_en_texte = Str(pipo_double_2) + "m" + "0" + Str(pipo_double_3)
						Else
							duree_en_texte = Str(pipo_double_2) + "m" + Str(pipo_double_3)
						End If
					End If
					If pipo_double_1 < 0 Then
						If pipo_double_3 > -10 Then
							duree_en_texte = Str(pipo_double_2) + "m" + "0" + Str(-pipo_double_3)
						Else
							duree_en_texte = Str(pipo_double_2) + "m" + Str(-pipo_double_3)
						End If
					End If
				End If
				' Node labels use a wider ±30 s colour band than the links' ±15 s. They sit 10
				' right and 20 below the node and are written after the squares, so they paint
				' over them.
				If pipo_double_1 > 30 Then
					ligne_as_string = "<text " + "x=" & """" & noeud(row_i_noeud).x_pour_affichage + 10 & """" & " y=" & """" & noeud(row_i_noeud).y_pour_affichage + 20 & """" + " stroke=" & """" & "red" & """" + " font-size=" & """" & taille_texte_numero_noeud + 15 & "px" & """" + ">"
				ElseIf pipo_double_1 < -30 Then
					ligne_as_string = "<text " + "x=" & """" & noeud(row_i_noeud).x_pour_affichage + 10 & """" & " y=" & """" & noeud(row_i_noeud).y_pour_affichage + 20 & """" + " stroke=" & """" & "green" & """" + " font-size=" & """" & taille_texte_numero_noeud + 15 & "px" & """" + ">"
				Else
					ligne_as_string = "<text " + "x=" & """" & noeud(row_i_noeud).x_pour_affichage + 10 & """" & " y=" & """" & noeud(row_i_noeud).y_pour_affichage + 20 & """" + " stroke=" & """" & "grey" & """" + " font-size=" & """" & taille_texte_numero_noeud + 15 & "px" & """" + ">"
				End If
				ligne_as_string = ligne_as_string + duree_en_texte & ""
				ligne_as_string = ligne_as_string + "</text>"
				writer.WriteLine(ligne_as_string)
			End If
		Next row_i_noeud

		taille_texte = 50
		For j = 1 To row_max_zone
			' A zone is labelled only when its flag is set and it maps to a node row above 0. The
			' label "Zone j" is placed 50 right and 20 below that node, in lightgrey at 50 px.
			If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) AndAlso noeud_row_de_la_zone_row_zone(j) > 0 Then
				row_i_noeud = noeud_row_de_la_zone_row_zone(j)
				ligne_as_string = "<text " + "x=" & """" & noeud(row_i_noeud).x_pour_affichage + 50 & """" & " y=" & """" & noeud(row_i_noeud).y_pour_affichage + 20 & """" + " stroke=" & """" & "lightgrey" & """" + " font-size=" & """" & taille_texte & "px" & """" + ">"
				ligne_as_string = ligne_as_string + "Zone " & j & ""
				ligne_as_string = ligne_as_string + "</text>"
				writer.WriteLine(ligne_as_string)
			End If
		Next j

		' This is the last element written, so every drawing line above falls inside the svg
		' element.
		ligne_as_string = "</svg>"

		writer.WriteLine(ligne_as_string)
		' Close flushes the buffered text and releases the file.
		writer.Close()

	End Sub
End Class
