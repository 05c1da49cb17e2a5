' Writes SVG network maps for the current scenario_i: one sub uses flows in uvp and the other uses
' total vehicles (tv), and both follow the same layout steps. Each sub writes the header through
' En_tete_du_fichier_svg_inkscape and then a twelve-band colour legend. It then draws every link
' open to VL/PL traffic as a stroke shifted to the right of its travel direction, with width
' growing with flow and colour set by the flow/capacity percentage. Flow labels follow, attached
' to those strokes through textPath, then node circles, node numbers, zone labels and the closing
' svg tag. Node positions are read from noeud through row_noeud_du_id_noeud, so the ID-to-row
' tables must be filled before drawing, and working values pass through form-level fields such as
' x1, couleur_trait and taille_texte, which each call overwrites.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Public Class Form1
	Inherits System.Windows.Forms.Form

	Private Const demi_largeur_trait_legende_40 As Integer = 40


	' #code_mettre_les_tableaux_symetriques_return_row

	' pour traduire ID node -> row node, ID veh -> row veh, ID runway -> row runway, id zone -> row_zone 
	' noter que sur cette mise à jour, les id_node et row_node restent symétriques mais ce n'est 
	' pas le cas pour ID veh -> row veh, ID runway -> row runway 


	'dessin du réseau

	' semble ok
	Public Sub Dessin_du_reseau_des_charges_et_cond_circ_uvp(ByVal fichier As String)

		' Scenario-specific scale that turns a flow into a half stroke width; it is read once here
		' and used for every link below.
		coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

		' Any existing file at this path is removed first, so the output holds only this drawing.
		If System.IO.File.Exists(fichier) = True Then
			System.IO.File.Delete(fichier)
		End If
		Dim writer As New System.IO.StreamWriter(fichier)

		' The header is written first; every element below follows it, and the file ends with the
		' </svg> line written at the end.
		En_tete_du_fichier_svg_inkscape(writer, fichier)

		' Legend with twelve horizontal bars for percentages 10, 20, ... 120, each coloured by the
		' same thresholds as the links, so a link colour can be matched to its load band.
		pipo_int_1 = 0
		For i = 1 To 12
			couleur_trait = "gainsboro" ' gainsboro = color #DCDCDC
			pipo_int_1 = pipo_int_1 + 10

			' Thresholds are strict: exactly 10 stays gainsboro, 20 gives palegreen, 110 gives
			' darkred, and only 120 reaches black.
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
			' Bars are 100 units apart vertically (10 times the percentage) and each is 80 units
			' thick, which leaves a 20 unit gap; the 50 bar sits at margin + 500.
			y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
			y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
			demi_largeur_trait_dbl = 40

			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
			ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
			ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
			writer.WriteLine(ligne_as_string)
		Next

		' dessins des traits de roulement
		For i = 1 To row_max_link
			' Only links open to VL/PL traffic in this scenario get a stroke; the label loop below
			' uses the same test, and each label's textPath points at the path id written here.
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

				' Half width grows linearly with flow and is floored at 1 so empty links stay
				' visible: flow 1200 with coefficient 0.01 gives 12, hence a 24px stroke.
				demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
				If demi_largeur_trait_dbl < 1 Then
					demi_largeur_trait_dbl = 1
				End If

				couleur_trait = "gainsboro" ' gainsboro = color #DCDCDC

				' Load is an integer percentage of capacity, truncated: flow 850 on capacity 1000
				' gives 85, which falls in the >80 band, tomato.
				pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
				pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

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

				' Links attached to a zone are drawn grey whatever their load; this overrides the
				' band colour just chosen.
				If link_1_fixe(i).connecte_une_zone Then
					couleur_trait = "Gainsboro"
				End If

				' Link ends are looked up by node ID and then translated to a row in noeud;
				' display coordinates are used, not real ones.
				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				' calcul de largeur du trait
				decalage_x = -y2 + y1
				' (y1 - y2, x2 - x1) is the link direction turned by a quarter turn. With SVG's
				' downward y axis, it points to the right of travel from the departure node to the
				' arrival node.
				decalage_y = -x1 + x2

				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

				' décalage car le trait de roulement n'est pas au centre : solution : vers la droite lorsqu'on circule de 1 à 2 =  rouler à droite
				decalage_x = decalage_x / longueur_du_troncon_dbl
				' The unit normal times (1 + half width) moves the stroke so that its inner edge
				' sits one unit off the node axis. A link (0,0)->(100,0) with half width 5 shifts
				' by (0,6), and its reverse link shifts by (0,-6), so the two directions do not
				' overlap. The division expects the two end nodes at distinct display positions.
				decalage_x = decalage_x * (1 + demi_largeur_trait_dbl)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (1 + demi_largeur_trait_dbl)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x
				y1 = y1 + decalage_y
				y2 = y2 + decalage_y

				' Coordinates are truncated so the path data is written as whole numbers.
				x1 = Math.Truncate(x1)
				x2 = Math.Truncate(x2)
				y1 = Math.Truncate(y1)
				y2 = Math.Truncate(y2)

				' The path id is the link row i, which the flow label refers to as #i. The path
				' runs from the arrival node back to the departure node, and the label text
				' follows that direction.
				ligne_as_string = "<path id=""" & i & """ d="
				ligne_as_string = ligne_as_string & """M " & x2 & "," & y2
				ligne_as_string = ligne_as_string & " L " & x1 & "," & y1 & """"
				' Stroke width is twice the half width, truncated; butt caps keep the stroke from
				' running past the shifted end points.
				ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
				writer.WriteLine(ligne_as_string)

			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit cette fois les chiffres du volume 
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' dessins des chiffres de roulement
		For i = 1 To row_max_link
			' Labels are written after all link paths, and only for open links with a positive
			' flow.
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
				If debits_uvp_link(scenario_i, 0, i) > 0 Then

					' Same half width as in the stroke loop; it is reused as the label's vertical
					' offset.
					demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
					If demi_largeur_trait_dbl < 1 Then
						demi_largeur_trait_dbl = 1
					End If

					x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
					y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
					x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
					y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

					' Midpoint of the link, moved below by twice the right-hand offset.
					coord_x = x1 + x2
					coord_x = coord_x / 2
					coord_y = y1 + y2
					coord_y = coord_y / 2

					' calcul de largeur du trait
					decalage_x = -y2 + y1
					decalage_y = -x1 + x2

					longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
					longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

					' décalage car le trait de roulement n'est pas au centre : solution : vers la droite lorsqu'on circule de 1 à 2 =  rouler à droite
					decalage_x = decalage_x / longueur_du_troncon_dbl
					decalage_x = decalage_x * (1 + demi_largeur_trait_dbl)
					decalage_y = decalage_y / longueur_du_troncon_dbl
					decalage_y = decalage_y * (1 + demi_largeur_trait_dbl)

					coord_x = Math.Truncate(coord_x + 2 * decalage_x)
					coord_y = Math.Truncate(coord_y + 2 * decalage_y)

					' Label size grows with both flow and real length, each capped at 500, as
					' Fix(40 * (min(flow,500) + min(length,500)) / 1000), so it is at most 40.
					' Flow 300 on an 800 m link gives 300 + 500 = 800, then 32, which is written
					' as a 96px font.
					pippox_double = debits_uvp_link(scenario_i, 0, i)
					If pippox_double > 500 Then
						pippox_double = 500
					End If
					If link_1_fixe(i).longueur_reelle_en_m > 500 Then
						pippox_double = pippox_double + 500
					Else
						pippox_double = pippox_double + link_1_fixe(i).longueur_reelle_en_m
					End If

					pippox_double = pippox_double / 1000
					pippox_double = 40 * pippox_double
					taille_texte = CInt(Fix(pippox_double))
					' maximum 50 = 1 cm

					If taille_texte < 10 Then
						' A link longer than 200 m with a smaller size is raised to 10, but 10
						' still fails the strictly-greater test below, so such a link also gets no
						' label.
						If link_1_fixe(i).longueur_reelle_en_m > 200 Then
							taille_texte = 10
						End If
					End If

					' A label needs size 11 or more, which means the capped flow plus the capped
					' length must reach 275; flow 100 on a 150 m link gives 10 and stays
					' unlabelled.
					If taille_texte > 10 Then
						' Font size is three times taille_texte. A dy of minus the half width
						' lifts the number off the path baseline, and text-anchor middle with
						' startOffset 50% centres it along the link.
						ligne_as_string = "<text stroke=""red"" font-size=""" & 3 * taille_texte & "px"" style=""text-anchor: middle"" dy=""" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
						ligne_as_string = ligne_as_string & "><textPath xlink:href=""#" & i & """ startOffset=""50%"">"
						' The flow is truncated to an integer for display.
						ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, 0, i))) & ""
						ligne_as_string = ligne_as_string & "</textPath></text>"
						writer.WriteLine(ligne_as_string)
					End If

				End If
			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit les noeuds 
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------

		For id = 1 To num_id_noeud_max

			' Node IDs run from 1 to num_id_noeud_max and are translated to rows. Nodes that do
			' not exist or whose de_construction flag is set are skipped, both here and in the
			' numbering loop.
			If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
				If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
					' Default is a small grey dot; "feux" nodes become red with radius 10, "gira"
					' nodes black with radius 6, and zone nodes fuchsia with radius 10. The zone
					' test comes last, so it wins over the intersection type.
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
					If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
						demi_largeur_du_noeud = 10
						couleur_du_noeud = "fuchsia"
					End If

					' Node circles are written after the links, so they are painted on top of
					' them.
					ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage & """ cy=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
					writer.WriteLine(ligne_as_string)
				End If
			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit cette fois le numéro des noeuds 
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------

		For id = 1 To num_id_noeud_max

			If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
				If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
					' The node number sits 10 to the right of and 20 below the node centre, using
					' the global taille_texte_numero_noeud font size.
					ligne_as_string = "<text " & "x=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & """ y=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & """ stroke=""grey"" font-size=""" & taille_texte_numero_noeud & "px"">"
					ligne_as_string = ligne_as_string & id & ""
					ligne_as_string = ligne_as_string & "</text>"
					writer.WriteLine(ligne_as_string)
				End If
			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit le numéro des zones  
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------

		taille_texte = 50

		' Zone labels use a fixed 50px font. They are written only for flagged zones whose node ID
		' is above zero, and each sits 50 to the right of and 20 below that node.
		For j = 1 To row_max_zone
			If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) Then
				If noeud_id_de_la_zone_row_zone(j) > 0 Then
					id_noeud = noeud_id_de_la_zone_row_zone(j)

					ligne_as_string = "<text " & "x=""" & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & """ y=""" & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & """ stroke=""grey"" font-size=""" & taille_texte & "px"">"
					ligne_as_string = ligne_as_string & "Zone " & j & ""
					ligne_as_string = ligne_as_string & "</text>"
					writer.WriteLine(ligne_as_string)
				End If
			End If
		Next

		' The closing tag ends the document; Close flushes the writer and releases the file.
		ligne_as_string = "</svg>"
		writer.WriteLine(ligne_as_string)
		writer.Close()

	End Sub


	' semble ok car taille_texte_numero_noeud globale et delta ok à 1 en tout debut 
	Public Sub Dessin_du_reseau_des_charges_et_cond_circ_tv(ByVal fichier As String)

		' Same drawing as the uvp sub, with debits_tv_link in place of debits_uvp_link for width,
		' colour and labels; a layout change made in one sub has to be repeated here to keep both
		' maps alike.
		coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)

		If System.IO.File.Exists(fichier) = True Then
			System.IO.File.Delete(fichier)
		End If
		Dim writer As New System.IO.StreamWriter(fichier)

		En_tete_du_fichier_svg_inkscape(writer, fichier)

		pipo_int_1 = 0
		' The legend bands are identical to the uvp map, so both maps share one colour key.
		For i = 1 To 12
			couleur_trait = "gainsboro" ' gainsboro = color #DCDCDC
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

			x1 = marge_des_graphes_en_metre + 0
			x2 = marge_des_graphes_en_metre + 400
			y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
			y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
			demi_largeur_trait_dbl = 40

			ligne_as_string = "<line"
			ligne_as_string = ligne_as_string & " x1=""" & CInt(Fix(x1)) & """ y1=""" & CInt(Fix(y1)) & """"
			ligne_as_string = ligne_as_string & " x2=""" & CInt(Fix(x2)) & """ y2=""" & CInt(Fix(y2)) & """"
			ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & 2 * demi_largeur_trait_dbl & "px"" stroke-linecap=""butt""/>"
			writer.WriteLine(ligne_as_string)

		Next

		' dessins des traits de roulement
		For i = 1 To row_max_link
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

				' Half width comes from the total-vehicle flow with the same scenario coefficient
				' and floor of 1.
				demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
				If demi_largeur_trait_dbl < 1 Then
					demi_largeur_trait_dbl = 1
				End If

				couleur_trait = "gainsboro" ' gainsboro = color #DCDCDC

				pipo_double_0 = 100 * debits_tv_link(scenario_i, 0, i)
				' The load percentage divides total vehicles by the same capacity field used for
				' uvp.
				pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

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

				If link_1_fixe(i).connecte_une_zone Then
					couleur_trait = "Gainsboro"
				End If

				x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
				y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
				x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
				y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

				' calcul de largeur du trait
				decalage_x = -y2 + y1
				' Same quarter-turn normal as above, so each direction of a two-way link is drawn
				' on its own right-hand side.
				decalage_y = -x1 + x2

				longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
				longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

				' décalage car le trait de roulement n'est pas au centre : solution : vers la droite lorsqu'on circule de 1 à 2 =  rouler à droite
				decalage_x = decalage_x / longueur_du_troncon_dbl
				decalage_x = decalage_x * (1 + demi_largeur_trait_dbl)
				decalage_y = decalage_y / longueur_du_troncon_dbl
				decalage_y = decalage_y * (1 + demi_largeur_trait_dbl)

				x1 = x1 + decalage_x
				x2 = x2 + decalage_x
				y1 = y1 + decalage_y
				y2 = y2 + decalage_y

				x1 = Math.Truncate(x1)
				x2 = Math.Truncate(x2)
				y1 = Math.Truncate(y1)
				y2 = Math.Truncate(y2)

				' Path ids are again link rows, which the tv labels below reference.
				ligne_as_string = "<path id=""" & i & """ d="
				ligne_as_string = ligne_as_string & """M " & x2 & "," & y2
				ligne_as_string = ligne_as_string & " L " & x1 & "," & y1 & """"
				ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(Fix(2 * demi_largeur_trait_dbl)) & "px"" stroke-linecap=""butt""/>"
				writer.WriteLine(ligne_as_string)

			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit cette fois les chiffres du volume 
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' dessins des chiffres de roulement
		For i = 1 To row_max_link
			If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
				If debits_tv_link(scenario_i, 0, i) > 0 Then

					demi_largeur_trait_dbl = debits_tv_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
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

					' calcul de largeur du trait
					decalage_x = -y2 + y1
					decalage_y = -x1 + x2

					longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
					longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)

					' décalage car le trait de roulement n'est pas au centre : solution : vers la droite lorsqu'on circule de 1 à 2 =  rouler à droite
					decalage_x = decalage_x / longueur_du_troncon_dbl
					decalage_x = decalage_x * (1 + demi_largeur_trait_dbl)
					decalage_y = decalage_y / longueur_du_troncon_dbl
					decalage_y = decalage_y * (1 + demi_largeur_trait_dbl)

					coord_x = Math.Truncate(coord_x + 2 * decalage_x)
					coord_y = Math.Truncate(coord_y + 2 * decalage_y)

					' Label size uses the tv flow capped at 500 plus the length capped at 500,
					' scaled to at most 40, with the same 11 minimum for a label to appear.
					pippox_double = debits_tv_link(scenario_i, 0, i)
					If pippox_double > 500 Then
						pippox_double = 500
					End If
					If link_1_fixe(i).longueur_reelle_en_m > 500 Then
						pippox_double = pippox_double + 500
					Else
						pippox_double = pippox_double + link_1_fixe(i).longueur_reelle_en_m
					End If

					pippox_double = pippox_double / 1000
					pippox_double = 40 * pippox_double
					taille_texte = CInt(Fix(pippox_double))
					' maximum 50 = 1 cm

					If taille_texte < 10 Then
						If link_1_fixe(i).longueur_reelle_en_m > 200 Then
							taille_texte = 10
						End If
					End If

					If taille_texte > 10 Then
						ligne_as_string = "<text stroke=""red"" font-size=""" & 3 * taille_texte & "px"" style=""text-anchor: middle"" dy=""" & "-" & CInt(Fix(demi_largeur_trait_dbl)) & """"
						ligne_as_string = ligne_as_string & "><textPath xlink:href=""#" & i & """ startOffset=""50%"">"
						ligne_as_string = ligne_as_string & CInt(Fix(debits_tv_link(scenario_i, 0, i))) & ""
						ligne_as_string = ligne_as_string & "</textPath></text>"
						writer.WriteLine(ligne_as_string)
					End If

				End If
			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit cette fois les noeuds 
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------

		For id = 1 To num_id_noeud_max

			' Node drawing does not depend on flows, so this part matches the uvp map exactly.
			If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
				If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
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
					If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
						demi_largeur_du_noeud = 10
						couleur_du_noeud = "fuchsia"
					End If

					ligne_as_string = "<circle r=""" & demi_largeur_du_noeud & """ cx=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage & """ cy=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage & """ fill=""" & couleur_du_noeud & """/>"
					writer.WriteLine(ligne_as_string)
				End If
			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit cette fois le numéro des noeuds 
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------

		For id = 1 To num_id_noeud_max

			If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
				If noeud(row_noeud_du_id_noeud(id)).de_construction = False Then
					ligne_as_string = "<text " & "x=""" & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & """ y=""" & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & """ stroke=""grey"" font-size=""" & taille_texte_numero_noeud & "px"">"
					ligne_as_string = ligne_as_string & id & ""
					ligne_as_string = ligne_as_string & "</text>"
					writer.WriteLine(ligne_as_string)
				End If
			End If
		Next

		' ----------------------------------------------------------------
		' ----------------------------------------------------------------
		' on écrit cette fois le numéro des zones  
		' ----------------------------------------------------------------
		' ----------------------------------------------------------------

		taille_texte = 50

		' Zone labels are written last, after the nodes and node numbers, so they are painted on
		' top of them.
		For j = 1 To row_max_zone
			If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) Then
				If noeud_id_de_la_zone_row_zone(j) > 0 Then
					id_noeud = noeud_id_de_la_zone_row_zone(j)

					ligne_as_string = "<text " & "x=""" & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & """ y=""" & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & """ stroke=""grey"" font-size=""" & taille_texte & "px"">"
					ligne_as_string = ligne_as_string & "Zone " & j & ""
					ligne_as_string = ligne_as_string & "</text>"
					writer.WriteLine(ligne_as_string)
				End If
			End If
		Next

		' Ends the svg document and closes the file.
		ligne_as_string = "</svg>"
		writer.WriteLine(ligne_as_string)
		writer.Close()

	End Sub


End Class
