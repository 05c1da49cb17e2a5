Partial Public Class Form1
    Inherits Form

#Region "Déclarations des variables au niveau de la classe"

    'Déclarations des variables ***********************************************************************************

    'pour bouger les infos sur l'IHM

    'indices de parcours de boucles For

    ' pour dessin du reseau

#End Region

#Region "Dessin du Réseau des liens et du Reseau des noeuds"

    ''' <summary>
    ''' Writes the SVG for scenario_i, which must be set beforehand along with its width
    ''' coefficient. arbo picks the route tree to highlight. Paint order follows file order: silver
    ''' links, then red tree links, then tree flow labels, then node squares on top. Widths here use
    ''' twice the scenario coefficient, so strokes are twice as thick per vehicle as in the
    ''' difference drawing.
    ''' </summary>
    Public Sub Dessin_du_reseau_et_de_l_arborescence(ByVal fichier As String, ByVal arbo As Integer)

        'le dessin se fait en 3 étapes
        '1) les liens sans emergents de zones sauf politique leur  épaisseur dépend de leur charge relative du scénario icible par rapport au scneario null
        '2) les liens avec emergents de zones
        '3) les noeuds 

        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i) * 2
        If IO.File.Exists(fichier) Then IO.File.Delete(fichier) 'pour le supprimer s'il existe

        Dim ecriture_svg As New IO.StreamWriter(fichier)

        'écriture des entetes
        En_tete_du_fichier_svg_inkscape(ecriture_svg, fichier)

        '---1---affichage de tous les liens

        'pour dessiner les traits gris des liens
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                'calul des coordonnées partie gauche<- milieu
                'calcul de la largeur du trait
                Me.demi_largeur_trait_dbl = debits_uvp_link(scenario_i, 0, i) * coeff_largeur_trait_troncons_dbl
                ' The floor of 1 keeps open links with zero or tiny flow visible as a 2 px stroke.
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                'calcul de la couleur du trait
                pipo_double_0 = 100 * debits_uvp_link(scenario_i, 0, i)
                ' Link capacity must be non-zero. Dividing by zero gives infinity, and CInt then
                ' throws an OverflowException.
                pipo_int_1 = CInt(Fix(pipo_double_0 / link_1_fixe(i).capacity))

                couleur_trait = "silver"

                'calcul des coordonnées de départ et arrivee des traits.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage


                'calcul des coordonnées partie qui sort du noeud
                'le principe : repartir du point A ajouter un vecteur v1 normé perpendiculaire au vecteur AB
                'également normé de grande longueur puis de le diviser par le nombre de liens qui partent du noeud et 
                'D1 (vecteur normé v1) posé en A et parallèle à D2 (le vecteeur AB) passent par les points Aa ou Ab pour  de A vers D2
                'c'est les segments A Aa et A Ab

                decalage_x = -y2 + y1
                ' The offset is the link direction turned a quarter turn. With SVG's downward y
                ' axis it points to the right of travel from departure to arrival, so the two
                ' directions of a two-way road land on opposite sides. Example: A(0,0), B(30,40),
                ' half width 4: (-40, 30) has length 50, and scaling by 4 + 1 gives an offset of
                ' (-4, 3).
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                ' The two end nodes of an open link must have distinct display coordinates. A zero
                ' length makes the offset NaN, and the integer conversion when the line is written
                ' then throws an OverflowException.
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                ' Moving the centreline by half width plus 1 leaves the stroke's inner edge 1 px
                ' from the node-to-node line. Opposite directions therefore keep a 2 px gap and
                ' never overlap.
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                'affichage d'un tronçon gris entre 2 noeuds
                ligne_as_string = "<line"
                ' Fix truncates toward zero before CInt, so coordinates are cut rather than
                ' rounded: 12.7 becomes 12 and -3.6 becomes -3.
                ligne_as_string += " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                ecriture_svg.WriteLine(ligne_as_string)
                'fin boucle de traçage d'un troncon gris
            End If
        Next
        'fin boucle de parcours des barvo

        '---2---affichage des liens avec emeergents de zones, il sont rouges et plus épais 

        'On a oublié que l'on a le dernier arbor de calage
        'qui n'est pas réparti par rapport à 1 mais par rapport à la compta
        '===> à la fin arbo est pris égal à 0 sur les indicateurs
        For i = 1 To row_max_link
            ' arbo is the middle index of debits_uvp_link, where 0 holds the link's total flow
            ' used by the silver layer. Only links with positive flow for that index are drawn.
            ' They are written after the silver ones so they paint on top.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso debits_uvp_link(scenario_i, arbo, i) > 0 Then

                'calcul de la largeur du trait

                Me.demi_largeur_trait_dbl = debits_uvp_link(scenario_i, arbo, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                couleur_trait = "red"
                'calcul des coordonnées de départ et arrivee des traits.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage


                'calcul des coordonnées partie qui sort du noeud
                'le principe : repartir du point A ajouter un vecteur v1 normé perpendiculaire au vecteur AB
                'également normé de grande longueur puis de le diviser par le nombre de liens qui partent du noeud et 
                'D1 (vecteur normé v1) posé en A et parallèle à D2 (le vecteeur AB) passent par les points Aa ou Ab pour  de A vers D2
                'c'est les segments A Aa et A Ab

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                'affichage d'un tronçon rouge entre 2 noeuds
                ligne_as_string = "<line"
                ligne_as_string += " x1=" & Chr(34) & CStr(CInt(x1)) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(y1)) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CStr(CInt(x2)) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(y2)) & Chr(34)

                ' Only the link stored as row_link_de_l_arbo(arbo) is purple. Every other link
                ' carrying the tree flow stays red.
                If row_link_de_l_arbo(arbo) = i Then
                    ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & "purple" & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                Else
                    ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                End If

                ecriture_svg.WriteLine(ligne_as_string)
                'fin boucle de traçage d'un tronçon rouge
            End If

        Next
        'fin boucle de parcours des liens

        '---3---affichage des débits arbo **********************************************

        taille_texte = 20

        'on a oublié que l'on a le dernier arbor de calage qui n'est pas
        'réparti par rapport à 1 mais par rapport à la compta
        'à la fin arbo =0
        For i = 1 To row_max_link
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL AndAlso debits_uvp_link(scenario_i, arbo, i) > 0 Then

                'calcul du demi trait épais
                Me.demi_largeur_trait_dbl = debits_uvp_link(scenario_i, arbo, i) * coeff_largeur_trait_troncons_dbl
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                'calcul des coordonnées de départ et arrivee des traits noirs épais de l'arbo.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                coord_x = x1 + x2
                coord_x /= 2
                coord_y = y1 + y2
                coord_y /= 2

                'on va déal'ler x2 sur la droite en ajoutant 1 vecteor normé perpendiculaire à AB
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                ' The label sits at the link midpoint plus twice the offset, 2w+2 from the
                ' node-to-node line. That is just past the stroke's outer edge at 2w+1, on the
                ' same side. Example: an offset of (-4, 3) puts the label 8 left of and 6 below
                ' the midpoint.
                coord_x = Math.Truncate(coord_x + 2 * decalage_x)
                coord_y = Math.Truncate(coord_y + 2 * decalage_y)

                'ajout du débit au milieu du tronçon
                ligne_as_string = "<text" & " x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34) & " stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"
                'on affiche le nombre de vehicules
                ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, arbo, i)))
                ligne_as_string += "</text>"

                ecriture_svg.WriteLine(ligne_as_string)
            End If
        Next
        'fin boucle de parcours des barvo

        '---4---affichage des noeuds

        'et des noms des noeuds
        For id = 1 To num_id_noeud_max
            ' Each id from 1 to num_id_noeud_max must map to a row inside noeud. Nodes under
            ' construction are skipped.
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Not noeud(row_noeud_du_id_noeud(id)).de_construction Then

                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"


                ' Later tests override earlier ones. A zone that is also a "feux" intersection is
                ' drawn as a red 16 px square.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "grey"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If

                'affichage de la bounding box du noeud
                ligne_as_string = "<rect" & " width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34)
                ' The square is centred on the node, with its corner at the node position minus
                ' the half width.
                ligne_as_string += " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                ecriture_svg.WriteLine(ligne_as_string)
            End If
        Next id

        ' écriture de la fin du fichier SVG
        ligne_as_string = "</svg>"
        ecriture_svg.WriteLine(ligne_as_string)
        ecriture_svg.Close()


        'pour conversion des mm en pixels : 56.67px = 15 mm on a la valeur 48 pour fsize, radius 18, stroke-width : 10
        'pour un disque de rayon 18mm la plus petite distance entre 2 centres de noeud noirs est px =2* 18 * 56.67  / 15
        'Il faut metter une épaisseur de 10mm alors stroke-width vaut 10 * 56.67/15  dont l'arrondi est 38 px
    End Sub

    ''' <summary>
    ''' Compares scenario_i with scenario 1, the reference. Paint order: silver reference flows,
    ''' legend, difference paths, difference labels, then node squares. The width per vehicle uses
    ''' the scenario coefficient without the factor 2.
    ''' </summary>
    Public Sub Dessin_du_reseau_diff_charges(ByVal fichier As String)
        If IO.File.Exists(fichier) Then IO.File.Delete(fichier) 'pour le supprimer s'il existe

        Dim ecriture_svg As New IO.StreamWriter(fichier)

        'écriture des entetes
        En_tete_du_fichier_svg_inkscape(ecriture_svg, fichier)

        '---1---affichage de tous les liens

        'pour dessiner les traits gris des liens
        For i = 1 To row_max_link
            ' The silver base shows scenario 1 only. Links closed there get no silver stroke even
            ' when open in scenario_i.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                'calcul de la largeur du trait

                'le tribt correspond à la charge du scnéario null : à la compta
                Me.demi_largeur_trait_dbl = debits_uvp_link(1, 0, i) * Me.coeff_mult_largeur_trait_dbl(scenario_i)

                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1
                couleur_trait = "silver"

                'calcul des coordonnées de départ et arrivee des traits.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage


                'calcul des coordonnées partie qui sort du noeud
                'le principe : repartir du point A ajouter un vecteur v1 normé perpendiculaire au vecteur AB
                'également normé de grande longueur puis de le diviser par le nombre de liens qui partent du noeud et 
                'D1 (vecteur normé v1) posé en A et parallèle à D2 (le vecteeur AB) passent par les points Aa ou Ab pour  de A vers D2
                'c'est les segments A Aa et A Ab

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                'affichage d'un tronçon gris entre 2 noeuds
                ligne_as_string = "<line"
                ligne_as_string += " x1=" & Chr(34) & CStr(CInt(Fix(x1))) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(Fix(y1))) & Chr(34)
                ligne_as_string += " x2=" & Chr(34) & CStr(CInt(Fix(x2))) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(Fix(y2))) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                ecriture_svg.WriteLine(ligne_as_string)

                'fin boucle de traçage d'un troncon gris
            End If
        Next
        'fin boucle de parcours des barvo

        '---1b---affichage de la légende de l'épaisseur du trait

        pipo_int_1 = 0
        ' The legend has twelve bars for values 10 to 120 in steps of 10. Each bar is 80 px thick
        ' and 400 long, and bars sit 100 px apart starting 100 below the margin, leaving 20 px
        ' between them. The value 10 passes every test and keeps the colour set at the top of the
        ' loop.
        i = 1
        Do
            couleur_trait = "gainsboro"
            pipo_int_1 += 10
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
                'Else : silver >0 et <=10
            End If

            x1 = CInt(marge_des_graphes_en_metre + 0)
            x2 = CInt(marge_des_graphes_en_metre + 400)
            y1 = marge_des_graphes_en_metre + 10 * pipo_int_1
            y2 = marge_des_graphes_en_metre + 10 * pipo_int_1
            demi_largeur_trait_dbl = 40

            'affichage d'un tronçon gris entre 2 noeuds
            ligne_as_string = "<line"
            ligne_as_string += " x1=" & Chr(34) & CStr(CInt(x1)) & Chr(34) & " y1=" & Chr(34) & CStr(CInt(y1)) & Chr(34)
            ligne_as_string += " x2=" & Chr(34) & CStr(CInt(x2)) & Chr(34) & " y2=" & Chr(34) & CStr(CInt(y2)) & Chr(34)
            ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(2.0 * demi_largeur_trait_dbl) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
            ecriture_svg.WriteLine(ligne_as_string)
            'fin boucle de traçage d'un troncon gris

            i += 1
        Loop Until i > 12

        '---2---affichage des liens avec emeergents de zones, il sont rouges et plus épais 

        'On a oublié que l'on a le dernier arbor de calage
        'qui n'est pas réparti par rapport à 1 mais par rapport à la compta
        For i = 1 To row_max_link
            ' A link is drawn when it is open in either scenario, so both closures and openings
            ' show. Or evaluates both sides, which has no effect here.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Or
               link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                'calcul de la largeur du trait

                'le trait correspond à la différence des charges du scenario icible

                Me.demi_largeur_trait_dbl = Math.Abs((debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) * Me.coeff_mult_largeur_trait_dbl(scenario_i))
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                'le trait correspond à la différence des charges du scenario icible et de la compta
                ' la couleur est "gold" plus rouge si positif, plus vert si charge plus faible que celle de la compta composé pour les points
                pipo_int_1 = CInt(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i))
                ' Difference bands: above 550 darkred, then red, tomato and orange down to above
                ' 250, gold above 150, yellow above 50. From -49 to 50 the link is gainsboro.
                ' Palegreen runs from -149 to -50, lawngreen from -249 to -150, and limegreen
                ' covers -250 and below. The branches cover every integer, so the initial blue
                ' never survives this chain. Example: a difference of 120 gives yellow.
                couleur_trait = "blue"
                If pipo_int_1 > 550 Then
                    couleur_trait = "darkred"
                ElseIf pipo_int_1 > 450 Then
                    couleur_trait = "red"
                ElseIf pipo_int_1 > 350 Then
                    couleur_trait = "tomato"
                ElseIf pipo_int_1 > 250 Then
                    couleur_trait = "orange"
                ElseIf pipo_int_1 > 150 Then
                    couleur_trait = "gold"
                ElseIf pipo_int_1 > 50 Then
                    couleur_trait = "yellow"
                ElseIf pipo_int_1 > -50 Then
                    couleur_trait = "gainsboro"
                ElseIf pipo_int_1 > -150 Then
                    couleur_trait = "palegreen"
                ElseIf pipo_int_1 > -250 Then
                    couleur_trait = "lawngreen"
                ElseIf pipo_int_1 <= -250 Then
                    couleur_trait = "limegreen"
                End If

                ' Changes of openness override the band colour: royalblue when a link is open in
                ' scenario 1 and closed in scenario_i, blue for the reverse.
                If (link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL And Not link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL) Then
                    couleur_trait = "royalblue"
                ElseIf Not (link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL) And link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then
                    'si de troncon fermé rouvre on affiche les débit en bleu
                    couleur_trait = "blue"
                End If

                'calcul des coordonnées de départ et arrivee des traits.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage


                'calcul des coordonnées partie qui sort du noeud
                'le principe : repartir du point A ajouter un vecteur v1 normé perpendiculaire au vecteur AB
                'également normé de grande longueur puis de le diviser par le nombre de liens qui partent du noeud et 
                'D1 (vecteur normé v1) posé en A et parallèle à D2 (le vecteeur AB) passent par les points Aa ou Ab pour  de A vers D2
                'c'est les segments A Aa et A Ab

                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                x1 += decalage_x
                x2 += decalage_x
                y1 += decalage_y
                y2 += decalage_y

                ' Every coordinate becomes a whole number before CStr builds the path data. In a
                ' culture that writes decimals with a comma, a fractional value would break the
                ' "x,y" pairs.
                x1 = Math.Truncate(x1)
                x2 = Math.Truncate(x2)
                y1 = Math.Truncate(y1)
                y2 = Math.Truncate(y2)

                'affichage d'un tronçon rouge entre 2 noeuds
                ligne_as_string = "<path id=" & Chr(34) & CStr(i) & Chr(34) & " d="
                ' The path runs from the arrival node back to the departure node. The offset lies
                ' to the right of travel from departure to arrival, so with this direction the
                ' text's upward side points away from the link centreline. The negative dy on the
                ' label then pushes it out to the outer edge of the stroke. Reversing the path
                ' would put the text upside down on the inner side.
                ligne_as_string += Chr(34) & "M " & CStr(x2) & "," & CStr(y2)
                ligne_as_string += " L " & CStr(x1) & "," & CStr(y1) & Chr(34)
                ligne_as_string += " fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & couleur_trait & Chr(34) & " stroke-width=" & Chr(34) & CStr(CInt(Fix(2.0 * demi_largeur_trait_dbl))) & "px" & Chr(34) & " stroke-linecap=" & Chr(34) & "butt" & Chr(34) & "/>"
                ecriture_svg.WriteLine(ligne_as_string)

                'fin boucle de traçage d'un tronçon rouge
            End If
        Next
        'fin boucle de parcours des liens

        '---3---affichage des débits arbo **********************************************

        For i = 1 To row_max_link
            ' Only links open in scenario 1 get labels. Each of them always has a path written in
            ' step 2 under id equal to the link row, and the textPath refers to that path. Links
            ' open only in scenario_i get no label.
            If link_2_suite(1, i).est_ouvert_a_la_circulation_des_veh_VL_PL Then

                'calcul du demi trait épais
                'le trait correspond à la différence des charges du scenario icible

                Me.demi_largeur_trait_dbl = Math.Abs((debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) * Me.coeff_mult_largeur_trait_dbl(scenario_i))
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                'calcul des coordonnées de départ et arrivee des traits noirs épais de l'arbo.
                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage
                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

                coord_x = x1 + x2
                coord_x /= 2
                coord_y = y1 + y2
                coord_y /= 2

                'on va déal'ler x2 sur la droite en ajoutant 1 vecteor normé perpendiculaire à AB
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Math.Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x *= demi_largeur_trait_dbl + 1
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y *= demi_largeur_trait_dbl + 1

                coord_x = Math.Truncate(coord_x + 2 * decalage_x)
                coord_y = Math.Truncate(coord_y + 2 * decalage_y)

                'ajout du débit au milieu du tronçon
                pippox_double = 0
                ' Font size grows with both the flow difference and the link length, each capped
                ' at 500. Short links with small changes therefore get no label.
                If Math.Abs(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)) > 500 Then
                    pippox_double = 500
                Else
                    pippox_double = Math.Abs(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i))
                End If

                If link_1_fixe(i).longueur_reelle_en_m > 500 Then
                    pippox_double += 500
                Else
                    pippox_double += link_1_fixe(i).longueur_reelle_en_m
                End If
                pippox_double /= 1000

                pippox_double = 40 * pippox_double 'rapport de 1/25  entre SVG et SAO
                taille_texte = CInt(Fix(pippox_double))

                ' A label needs a size above 6, which means capped difference plus capped length
                ' of at least 175. Example: difference 200 and length 300 give (200 + 300) / 1000
                ' * 40 = 20, written as 3 * 20 = 60 px. The written size ranges from 21 px to 120
                ' px.
                If taille_texte > 6 Then
                    ' dy of minus the half width lifts the baseline from the stroke centre to its
                    ' outer edge. startOffset 50% with text-anchor middle centres the label along
                    ' the link. xlink:href needs the xlink prefix declared in the file header.
                    ligne_as_string = "<text stroke=" & Chr(34) & "red" & Chr(34) & " font-size=" & Chr(34) & CStr(3 * taille_texte) & "px" & Chr(34) & " style=" & Chr(34) & "text-anchor: middle" & Chr(34) & " dy=" & Chr(34) & "-" & CStr(CInt(Fix(demi_largeur_trait_dbl))) & Chr(34)
                    ligne_as_string += "><textPath xlink:href=" & Chr(34) & "#" & CStr(i) & Chr(34) & " startOffset=" & Chr(34) & "50%" & Chr(34) & ">"
                    ligne_as_string = ligne_as_string & CInt(Fix(debits_uvp_link(scenario_i, 0, i) - debits_uvp_link(1, 0, i)))
                    ligne_as_string = ligne_as_string + "</textPath></text>"

                    ecriture_svg.WriteLine(ligne_as_string)
                End If
            End If
        Next
        'fin boucle de parcours des barvo


        '---4---affichage des noeuds

        'et des noms des noeuds
        ' les carrés noirs  dessus
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Not noeud(row_noeud_du_id_noeud(id)).de_construction Then
                demi_largeur_du_noeud = 6
                couleur_du_noeud = "grey"

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If

                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "black"
                End If

                ' The zone test comes last here, unlike in the tree drawing. Zones are therefore
                ' always fuchsia whatever their intersection type.
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 6
                    couleur_du_noeud = "fuchsia"
                End If

                'affichage de la bounding box du noeud

                ligne_as_string = "<rect" & " width=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34) & " height=" & Chr(34) & CStr(2 * demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud) & Chr(34)
                ligne_as_string = ligne_as_string & " fill=" & Chr(34) & couleur_du_noeud & Chr(34) & "/>"

                ecriture_svg.WriteLine(ligne_as_string)
            End If
        Next id

        '---4a---affichage des noms des noeuds
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe AndAlso Not noeud(row_noeud_du_id_noeud(id)).de_construction Then

                'affichage du numerodu noeud, plus petit que le texte de la zone
                ligne_as_string = "<text" & " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte_numero_noeud) & "px" & Chr(34) & ">"

                ligne_as_string = ligne_as_string & CStr(id) & "</text>"

            End If

        Next id


        '-------5----écriture des nom des zones
        ' ne peut pas faire le test avec la colonne noeud_existe car sur la colone zone on n'a pas
        ' le id détat du noeud (existant, de construction ou hors réseau ) mais la colonne E 
        ' 1 : existante ou de construction et donc active 

        taille_texte = 50

        For j = 1 To row_max_zone
            If (zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) AndAlso noeud_id_de_la_zone_row_zone(j) > 0) Then
                'nom de la zone iicle par id de noeud de la zone
                id_noeud = noeud_id_de_la_zone_row_zone(j)
                'affichage du numerodu noeud, plus petit que le texte de la zone
                ligne_as_string = "<text" & " x=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50) & Chr(34) & " y=" & Chr(34) & CStr(noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20) & Chr(34) & " stroke=" & Chr(34) & "grey" & Chr(34) & " font-size=" & Chr(34) & CStr(taille_texte) & "px" & Chr(34) & ">"

                ligne_as_string = ligne_as_string & "Zone " & CStr(j) & "</text>"

            End If
        Next j

        ' écriture de la fin du fichier SVG
        ligne_as_string = "</svg>"
        ecriture_svg.WriteLine(ligne_as_string)
        ecriture_svg.Close()

        'pour conversion des mm en pixels : 56.67px = 15 mm on a la valeur 48 pour fsize, radius 18, stroke-width : 10
        'pour un disque de rayon 18mm la plus petite distance entre 2 centres de noeud noirs est px =2* 18 * 56.67  / 15
        'Il faut metter une épaisseur de 10mm alors stroke-width vaut 10 * 56.67/15  dont l'arrondi est 38 px
    End Sub

#End Region


End Class
