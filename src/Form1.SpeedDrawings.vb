' Writes SVG drawings of the road network in which each link is a line coloured by a speed band
' and sized by its capacity. One routine uses each link's free-flow speed and the other uses the
' loaded speed for the current scenario_i. Both follow the same path: remove any previous file,
' open a StreamWriter and call En_tete_du_fichier_svg_inkscape for the header. They then write the
' links, link speed labels, node squares, node numbers and zone names in that order before closing
' the svg element. Because SVG paints later elements over earlier ones, node squares and labels
' sit on top of the links. Coordinates, widths and colours pass through class-level working
' variables that both routines share and overwrite on every link.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region "Variables_globales_a_la_classe_Form1"






#End Region

#Region "variables par tableau"



#End Region

    ''' <summary>
    ''' Draws link speeds at free flow. Colour and label come from
    ''' link_1_fixe(i).vitesse_en_ms_a_vide, which is not indexed by scenario, while openness to
    ''' traffic and the width factor still come from scenario_i; fichier is the output path.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_vitesses_a_vide_des_troncons(ByVal fichier As String)

        ' The width factor is read once per call from the scenario's entry, so every link in this
        ' drawing is scaled by the same number.
        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)


        ' Removing an existing file first means the output holds only this drawing.
        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If
        ' The writer is opened before the header call and closed at the end; each write between
        ' them adds one SVG element on its own line.
        Dim writer As New StreamWriter(fichier)
        En_tete_du_fichier_svg_inkscape(writer, fichier)
        ' First pass: one line for each link row, including closed links and zone connectors,
        ' which keep the default colour.
        For i = 1 To row_max_link
            ' voir simulation 1
            If Not link_1_fixe(i).connecte_une_zone Then
                ' Half the stroke width grows with capacity. For example, capacity 1800 with a
                ' factor of 0.005 gives 9, hence an 18px stroke; links attached to a zone ignore
                ' capacity and use a fixed 20.
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            ' Truncation drops the fraction (9.8 becomes 9), and the floor of 1 keeps low-capacity
            ' links visible with at least a 2px stroke.
            demi_largeur_trait_dbl = Truncate(pippox_double)
            If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

            ' gainsboro stays on links that are closed to VL_PL traffic or connect a zone, because
            ' the speed bands below are only tested for the other links.
            couleur_trait = "gainsboro"
            ' Multiplying m/s by 3.6 gives km/h, the unit the colour bands use; 12.5 m/s becomes
            ' 45 km/h.
            pipo_int_1 = link_1_fixe(i).vitesse_en_ms_a_vide * 3.6

            ' Bands are tested from slowest upward and the first match wins, so 45 km/h falls in
            ' the under-50 band and is drawn orange; anything from 120 up is palegreen.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And Not link_1_fixe(i).connecte_une_zone Then
                If (pipo_int_1 < 10) Then
                    couleur_trait = "black"
                ElseIf (pipo_int_1 < 20) Then
                    couleur_trait = "darkred"
                ElseIf (pipo_int_1 < 30) Then
                    couleur_trait = "red"
                ElseIf (pipo_int_1 < 40) Then
                    couleur_trait = "tomato"
                ElseIf (pipo_int_1 < 50) Then
                    couleur_trait = "orange"
                ElseIf (pipo_int_1 < 60) Then
                    couleur_trait = "gold"
                ElseIf (pipo_int_1 < 70) Then
                    couleur_trait = "khaki"
                ElseIf (pipo_int_1 < 80) Then
                    couleur_trait = "yellow"
                ElseIf (pipo_int_1 < 100) Then
                    couleur_trait = "limegreen"
                ElseIf (pipo_int_1 < 120) Then
                    couleur_trait = "lawngreen"
                ElseIf (pipo_int_1 >= 120) Then
                    couleur_trait = "palegreen"
                End If
            End If


            ' Link ends are found in two steps: the link row gives a node id, and
            ' row_noeud_du_id_noeud turns that id into the row of the noeud array holding its
            ' display coordinates.
            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

            ' (y1 − y2, x2 − x1) is the link direction turned a quarter turn, so it is
            ' perpendicular to the link. Reversing the link reverses this vector, which puts the
            ' two directions of a two-way road on opposite sides of the centreline instead of on
            ' top of each other.
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2

            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y

            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
            ' Dividing by the length gives a unit vector, which is then scaled to half the stroke
            ' plus 1. Example: from (0,0) to (100,0) gives (0,100), length 100, unit (0,1); with
            ' half-width 9 the shift is (0,10), so the line runs at y=10 and its 18px stroke spans
            ' y=1 to 19, leaving a 1px gap from the centreline.
            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
            ' Both ends move by the same shift, so the drawn line stays parallel to the link.
            x1 = x1 + decalage_x
            x2 = x2 + decalage_x
            y1 = y1 + decalage_y
            y2 = y2 + decalage_y
            ligne_as_string = "<line"
            ' Coordinates are truncated to whole pixels before writing; Chr(34) supplies the
            ' double quotes around each attribute value.
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Truncate(y1)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Truncate(y2)) & Chr(34)
            ' Butt caps end the stroke exactly at the end points, so the line does not extend past
            ' them by half its width.
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
        Next i

        ' Second pass writes the speed as a number beside each link; the size 60 set here applies
        ' to every speed label.
        taille_texte = 60
        ' Only links open to VL_PL traffic with a free-flow speed above zero get a label. Zone
        ' connectors are not excluded here, and when they qualify they use the fixed half-width of
        ' 20.
        For i = 1 To row_max_link
            ' voir simulation 1
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_1_fixe(i).vitesse_en_ms_a_vide > 0 Then
                If Not link_1_fixe(i).connecte_une_zone Then
                    pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                Else
                    pippox_double = 20
                End If
                demi_largeur_trait_dbl = Truncate(pippox_double)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                ' The width is recomputed because the label is placed relative to the stroke edge
                ' of the same link.
                pipo_int_2 = link_1_fixe(i).vitesse_en_ms_a_vide * 3.6

                x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
                y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

                x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
                y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage
                ' The label position starts at the link's midpoint.
                coord_x = x1 + x2
                coord_x = coord_x / 2
                coord_y = y1 + y2
                coord_y = coord_y / 2


                ' This is the same perpendicular shift as in the first pass, rebuilt from the
                ' unshifted node coordinates.
                decalage_x = -y2 + y1
                decalage_y = -x1 + x2
                longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                ' Moving by twice the shift puts the label just outside the drawn stroke. With
                ' midpoint (50,0) and shift (0,10), the label anchor is (50,20), while the stroke
                ' covers y=1 to 19.
                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ' The text is outlined in red through its stroke attribute, and the value written
                ' is the km/h held in pipo_int_2.
                ligne_as_string = "<text x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34) & " stroke=""red"" font-size=""" & taille_texte & "px"">"
                ligne_as_string = ligne_as_string & pipo_int_2
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If

        Next i

        ' Third pass: one square for each existing node id. Ids whose noeud_existe is false are
        ' skipped, so gaps in the numbering produce nothing.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                ' The defaults give a 14px grey square. Each intersection type then overrides size
                ' and colour in turn, and the zone test comes last, so a zone node is a 24px
                ' fuchsia square whatever its type; an unrecognised type keeps the default.
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If
                'carre
                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34) & " fill=""" & couleur_du_noeud & """/>"
                ' The rect's x and y are the node position minus the half-width, so a 14px square
                ' for a node at (200,300) spans 193–207 by 293–307 and is centred on the node.
                writer.WriteLine(ligne_as_string)
            End If
        Next

        ' Fourth pass writes each existing node's id 10px right of and 20px below its position
        ' (SVG y grows downward). It runs after the squares so the numbers are not covered by
        ' them, and its size comes from taille_texte_numero_noeud.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & Chr(34) & " stroke=""black"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next

        ' Zone labels use a smaller 50px size, which also leaves taille_texte at 50 when the
        ' routine returns.
        taille_texte = 50

        ' Fifth pass names each zone row that is flagged as existing and has a node id above zero;
        ' a zone without such a node has no position to draw at and is skipped.
        For j = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ' The zone name is placed 50px right of the zone node, further out than the
                    ' node number at +10, so the two labels do not start at the same point.
                    ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & Chr(34) & " stroke=""black"" font-size=""" & taille_texte & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j
                    ligne_as_string = ligne_as_string & "</text>"
                    writer.WriteLine(ligne_as_string)
                End If
            End If
        Next j

        ' Closes the svg root element; the output is only well-formed if the header call opened
        ' that element.
        ligne_as_string = "</svg>"
        writer.WriteLine(ligne_as_string)
        ' Close flushes any buffered text to the file and releases it.
        writer.Close()

    End Sub


    ''' <summary>
    ''' Produces the same drawing as the free-flow routine, except that link colours and labels use
    ''' link_2_suite(scenario_i, i).vitesse_en_ms_en_charge, the loaded speed stored for the current
    ''' scenario, so the output changes with scenario_i.
    ''' </summary>
    Public Sub Dessin_du_reseau_avec_vitesses_en_charge_des_troncons(ByVal fichier As String)

        coeff_largeur_trait_troncons_dbl = coeff_mult_largeur_trait_dbl(scenario_i)


        If File.Exists(fichier) Then
            File.Delete(fichier)
        End If
        Dim writer As New StreamWriter(fichier)
        En_tete_du_fichier_svg_inkscape(writer, fichier)
        For i = 1 To row_max_link
            ' voir simulation 1
            If Not link_1_fixe(i).connecte_une_zone Then
                pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
            Else
                pippox_double = 20
            End If
            demi_largeur_trait_dbl = Truncate(pippox_double)
            If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

            couleur_trait = "gainsboro"
            ' The loaded speed in m/s comes from the scenario's link record and is converted to
            ' km/h for the same bands as the free-flow drawing.
            pipo_int_1 = link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6

            ' The same colour rule applies: closed links and zone connectors stay gainsboro, and 8
            ' m/s gives 28.8 km/h, which is under 30 and drawn red.
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And Not link_1_fixe(i).connecte_une_zone Then
                If (pipo_int_1 < 10) Then
                    couleur_trait = "black"
                ElseIf (pipo_int_1 < 20) Then
                    couleur_trait = "darkred"
                ElseIf (pipo_int_1 < 30) Then
                    couleur_trait = "red"
                ElseIf (pipo_int_1 < 40) Then
                    couleur_trait = "tomato"
                ElseIf (pipo_int_1 < 50) Then
                    couleur_trait = "orange"
                ElseIf (pipo_int_1 < 60) Then
                    couleur_trait = "gold"
                ElseIf (pipo_int_1 < 70) Then
                    couleur_trait = "khaki"
                ElseIf (pipo_int_1 < 80) Then
                    couleur_trait = "yellow"
                ElseIf (pipo_int_1 < 100) Then
                    couleur_trait = "limegreen"
                ElseIf (pipo_int_1 < 120) Then
                    couleur_trait = "lawngreen"
                ElseIf (pipo_int_1 >= 120) Then
                    couleur_trait = "palegreen"
                End If
            End If


            x1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).x_pour_affichage
            y1 = noeud(row_noeud_du_id_noeud(noeud_id_depart_du_row_link(i))).y_pour_affichage

            x2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).x_pour_affichage
            y2 = noeud(row_noeud_du_id_noeud(noeud_id_arrivee_du_row_link(i))).y_pour_affichage

            ' The perpendicular shift is identical to the free-flow drawing, so both files place
            ' each link at the same spot and can be laid over one another.
            decalage_x = -y2 + y1
            decalage_y = -x1 + x2

            longueur_du_troncon_dbl = decalage_x * decalage_x + decalage_y * decalage_y

            longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
            decalage_x = decalage_x / longueur_du_troncon_dbl
            decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
            decalage_y = decalage_y / longueur_du_troncon_dbl
            decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)
            x1 = x1 + decalage_x
            x2 = x2 + decalage_x
            y1 = y1 + decalage_y
            y2 = y2 + decalage_y
            ligne_as_string = "<line"
            ligne_as_string = ligne_as_string & " x1=" & Chr(34) & CInt(Truncate(x1)) & Chr(34) & " y1=" & Chr(34) & CInt(Truncate(y1)) & Chr(34)
            ligne_as_string = ligne_as_string & " x2=" & Chr(34) & CInt(Truncate(x2)) & Chr(34) & " y2=" & Chr(34) & CInt(Truncate(y2)) & Chr(34)
            ligne_as_string = ligne_as_string & " fill=""none"" stroke=""" & couleur_trait & """ stroke-width=""" & CInt(2 * demi_largeur_trait_dbl) & "px"" stroke-linecap=""butt""/>"
            writer.WriteLine(ligne_as_string)
        Next i

        taille_texte = 60
        ' Labels go only on open links whose loaded speed is above zero, so an open, non-zone link
        ' left at 0 is drawn black but gets no number.
        For i = 1 To row_max_link
            ' voir simulation 1
            If link_2_suite(scenario_i, i).est_ouvert_a_la_circulation_des_veh_VL_PL And link_2_suite(scenario_i, i).vitesse_en_ms_en_charge > 0 Then
                If Not link_1_fixe(i).connecte_une_zone Then
                    pippox_double = link_1_fixe(i).capacity * coeff_largeur_trait_troncons_dbl
                Else
                    pippox_double = 20
                End If
                demi_largeur_trait_dbl = Truncate(pippox_double)
                If demi_largeur_trait_dbl < 1 Then demi_largeur_trait_dbl = 1

                ' pipo_int_1 is reused here for the label value; the first pass no longer needs
                ' it.
                pipo_int_1 = link_2_suite(scenario_i, i).vitesse_en_ms_en_charge * 3.6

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
                longueur_du_troncon_dbl = Sqrt(longueur_du_troncon_dbl)
                decalage_x = decalage_x / longueur_du_troncon_dbl
                decalage_x = decalage_x * (demi_largeur_trait_dbl + 1)
                decalage_y = decalage_y / longueur_du_troncon_dbl
                decalage_y = decalage_y * (demi_largeur_trait_dbl + 1)

                ' As in the free-flow drawing, the label sits at twice the shift from the
                ' midpoint, just beyond the stroke edge.
                coord_x = Truncate(coord_x + 2 * decalage_x)
                coord_y = Truncate(coord_y + 2 * decalage_y)

                ligne_as_string = "<text x=" & Chr(34) & CInt(coord_x) & Chr(34) & " y=" & Chr(34) & CInt(coord_y) & Chr(34) & " stroke=""red"" font-size=""" & taille_texte & "px"">"
                ligne_as_string = ligne_as_string & pipo_int_1
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If

        Next i

        ' Node squares, node numbers and zone names below match the free-flow drawing and do not
        ' depend on any link speed.
        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                demi_largeur_du_noeud = 7
                couleur_du_noeud = "grey"
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "feux" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "red"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "gira" Then
                    demi_largeur_du_noeud = 5
                    couleur_du_noeud = "black"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "prio" Then
                    demi_largeur_du_noeud = 8
                    couleur_du_noeud = "lime"
                End If
                If noeud(row_noeud_du_id_noeud(id)).type_intersection = "rien" Then
                    demi_largeur_du_noeud = 3
                    couleur_du_noeud = "silver"
                End If
                If noeud(row_noeud_du_id_noeud(id)).est_une_zone Then
                    demi_largeur_du_noeud = 12
                    couleur_du_noeud = "fuchsia"
                End If
                'carre
                ligne_as_string = "<rect width=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " height=" & Chr(34) & 2 * demi_largeur_du_noeud & Chr(34) & " x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage - demi_largeur_du_noeud & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage - demi_largeur_du_noeud & Chr(34) & " fill=""" & couleur_du_noeud & """/>"
                writer.WriteLine(ligne_as_string)
            End If
        Next

        For id = 1 To num_id_noeud_max
            If noeud(row_noeud_du_id_noeud(id)).noeud_existe Then
                ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).x_pour_affichage + 10 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id)).y_pour_affichage + 20 & Chr(34) & " stroke=""black"" font-size=""" & taille_texte_numero_noeud & "px"">"
                ligne_as_string = ligne_as_string & id
                ligne_as_string = ligne_as_string & "</text>"
                writer.WriteLine(ligne_as_string)
            End If
        Next

        taille_texte = 50

        For j = 1 To row_max_zone
            If zone_existe_row_ne_sert_a_rien_faire_par_scenario(j) Then
                If noeud_id_de_la_zone_row_zone(j) > 0 Then
                    id_noeud = noeud_id_de_la_zone_row_zone(j)
                    ligne_as_string = "<text x=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).x_pour_affichage + 50 & Chr(34) & " y=" & Chr(34) & noeud(row_noeud_du_id_noeud(id_noeud)).y_pour_affichage + 20 & Chr(34) & " stroke=""black"" font-size=""" & taille_texte & "px"">"
                    ligne_as_string = ligne_as_string & "Zone " & j
                    ligne_as_string = ligne_as_string & "</text>"
                    writer.WriteLine(ligne_as_string)
                End If
            End If
        Next j

        ' Ends the document; as in the other routine, the svg element must have been opened by the
        ' header written at the start.
        ligne_as_string = "</svg>"
        writer.WriteLine(ligne_as_string)
        writer.Close()

    End Sub


End Class
