<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One Run (En) of the example model, shared by the tests of its outputs.</summary>
Public Class ExampleRun
    Public ReadOnly Model As New Model()
    Public Sub New()
        Model.Form.Button6.PerformClick()
    End Sub
End Class

Public Class RunTests
    Implements IClassFixture(Of ExampleRun)

    Private ReadOnly model As Model

    Public Sub New(run As ExampleRun)
        model = run.Model
    End Sub

    <Fact>
    Public Sub Run_En_assigns_both_scenarios_and_writes_the_tables()
        Assert.EndsWith("Calculation completed" & vbCrLf & "The results are in the directory : ""_out_results_wkt""" & vbCrLf, model.Form.texte_complet_de_la_fenetre_verbose)
        Dim base As String()() = model.Table("scen1_net_base_mat_2025_hpm_run1_TV.csv")
        Dim closed As String()() = model.Table("scen2_net_closed_mat_2025_hpm_run1_TV.csv")
        ' Zone 1 sends 300 + 200 cars, all over links 1 and 3; trucks go from zone 2 to zone 3.
        Assert.Equal("500", Model.Cell(base, 1, "Flow_TV_all"))
        Assert.Equal("500", Model.Cell(base, 3, "Flow_TV_all"))
        Assert.Equal("40", Model.Cell(base, 21, "Class_truck"))
        Assert.Equal("410", Model.Cell(base, 28, "Flow_TV_all"))
        ' Link 3 is closed on the second network: its traffic goes round through the middle.
        Assert.Equal("", Model.Cell(closed, 3, "Flow_TV_all"))
        Assert.Equal("500", Model.Cell(closed, 25, "Flow_TV_all"))
        Assert.True(CInt(Model.Cell(closed, 7, "Flow_TV_all")) > 0)
        ' Counts: cars under Debit_VL, trucks under Debit_PL, then the count.
        Dim counts As String()() = model.Table("_counts_base.csv")
        Assert.Equal({"340", "300", "40", ""}, counts.First(Function(r) r(1) = "21").Skip(2).Take(4).ToArray())
        Assert.Equal({"500", "500", "", "260"}, counts.First(Function(r) r(1) = "1").Skip(2).Take(4).ToArray())
        ' Global zones table: a POINT, then E, A and T for each scenario in turn.
        Dim zones As String()() = model.Table("zones_results_TV_run_1.csv")
        Assert.Equal({"POINT (900 1900)", "1", "500", "270", "770", "500", "270", "770"}, zones(1))
        Assert.True(File.Exists(Path.Combine(model.Folder, "run_number", "2.txt")))
        Assert.Single(Directory.GetFiles(model.Results(), "log_1_*.txt"))
    End Sub

    <Fact>
    Public Sub Drawings_are_well_formed_and_load_widths_follow_the_flows()
        Dim drawings As String() = Directory.GetFiles(Path.Combine(model.Folder, "_out_results_svg"), "*.svg", SearchOption.AllDirectories)
        Assert.Equal(19, drawings.Length)
        Dim documents = drawings.Select(Function(d) Xml.Linq.XDocument.Load(d)).ToArray()
        Dim drawing = Function(suffix As String) documents(Array.FindIndex(drawings, Function(d) d.EndsWith(suffix)))
        Dim uvp = drawing("scen_1_net_base_mat_2025_hpm_truck_loads_traffic_conditions.svg")
        Dim base As String()() = model.Table("scen1_net_base_mat_2025_hpm_run1_TV.csv")
        ' A link's stroke is Fix(2 x uvp flow x one scale): both links must give the same scale.
        Dim lowest As Double = 0, highest As Double = 1
        For Each link As Integer In {1, 21}
            Dim line = uvp.Descendants().First(Function(e) e.Name.LocalName = "path" AndAlso CStr(e.Attribute("id")) = CStr(link))
            Dim width As Integer = CInt(CStr(line.Attribute("stroke-width")).Replace("px", ""))
            Dim flow As Integer = CInt(Model.Cell(base, link, "Flow_uvp_pce"))
            Assert.True(width > 2)
            lowest = Math.Max(lowest, width / (2 * flow))
            highest = Math.Min(highest, (width + 1) / (2 * flow))
        Next
        Assert.True(lowest < highest)
        ' Both load drawings name the nodes and the zones.
        For Each loads As String In {"car", "truck"}
            Dim texts = drawing("scen_1_net_base_mat_2025_hpm_" & loads & "_loads_traffic_conditions.svg").Descendants().Where(Function(e) e.Name.LocalName = "text").Select(Function(e) e.Value)
            Assert.Contains("12", texts)
            Assert.Contains("Zone 3", texts)
        Next
        ' Node delta labels: one at each changed node's circle, sized from that node's change
        ' (120 times its root, the circle 350 times).
        Dim delta = drawing("scen_2_net_closed_mat_2025_hpm_truck_node_load_differences.svg").Descendants()
        Dim circles = delta.Where(Function(e) e.Name.LocalName = "circle" AndAlso {"red", "limegreen"}.Contains(CStr(e.Attribute("fill")))).ToArray()
        Dim labels = delta.Where(Function(e) e.Name.LocalName = "text" AndAlso e.Value.EndsWith("%")).ToArray()
        Assert.Equal(4, circles.Length)
        Assert.Equal(circles.Length, labels.Length)
        For Each circle In circles
            Dim label = labels.Single(Function(t) CInt(t.Attribute("x")) = CInt(circle.Attribute("cx")) - 40 AndAlso CInt(t.Attribute("y")) = CInt(circle.Attribute("cy")) + 20)
            Dim size As Double = CInt(circle.Attribute("r")) * 120 / 350
            Assert.InRange(CInt(CStr(label.Attribute("font-size")).Replace("px", "")), size - 1, size + 1)
        Next
    End Sub

    <Fact>
    Public Sub Arbo_link_table_holds_the_trips_of_the_OD_pairs_that_use_it()
        ' Link 3 carries the cars from zone 1 to zones 2 (300) and 3 (200), and nothing else.
        Assert.Contains("<< with arbo >>", model.Form.texte_complet_de_la_fenetre_verbose)
        Dim table As String()() = model.Table("car_link_3.csv")
        Dim flows = table.Skip(1).ToDictionary(Function(r) r(1), Function(r) r(2))
        Assert.Equal(New Dictionary(Of String, String) From {{"1", "500"}, {"3", "500"}, {"21", "200"}, {"23", "200"}, {"25", "500"}, {"28", "300"}, {"30", "200"}}, flows)
    End Sub

    <Fact>
    Public Sub General_results_match_the_matrices_and_the_link_flows()
        Dim rows As String()() = model.Table("general_results_run_1.csv")
        Dim row = Function(label As String) rows.First(Function(r) r(0) = label).Skip(1).ToArray()
        Assert.Equal({"1020", "1020"}, row("Nombre de trajets TV"))
        Assert.Equal({"950", "950"}, row("Nombre de trajets VL"))
        Assert.Equal({"70", "70"}, row("Nombre de trajets PL"))
        For Each scenario As String In {"scen1_net_base", "scen2_net_closed"}
            ' Every link of the grid is 500 m long; links 25 to 30 are the zone connectors.
            Dim km As Double = model.Table(scenario & "_mat_2025_hpm_run1_TV.csv").Skip(1).Where(Function(r) CInt(r(1)) <= 24 AndAlso r(2) <> "").Sum(Function(r) CInt(r(2)) * 0.5)
            Assert.Equal(Math.Round(km), CDbl(row("Nombre total de km parcourus TV")(If(scenario.StartsWith("scen1"), 0, 1))))
        Next
        Assert.All(rows.Where(Function(r) r(0) <> "" AndAlso Not r(0).Contains("bande")), Sub(r) Assert.Equal(3, r.Length))
        Assert.NotEqual("0", row("longueur_moyenne d un trajet sur le réseau (en m) VL")(0))
    End Sub

End Class

Public Class OtherRunTests

    <Fact>
    Public Sub Form_gives_the_folder_names_of_each_language()
        Dim f As StaTrAff.Form1 = New Model().Form
        Assert.Equal("Q-Traf", f.Text)
        f.column_lang = 2
        f.Charge_les_noms_lang_des_repertoires_csv()
        Dim english As String() = CType(f.column_folder_text.Clone(), String())
        f.column_lang = 3
        f.Charge_les_noms_lang_des_repertoires_csv()
        Assert.Equal("out_results_wkt", english(10))
        Assert.Equal("links", english(16))
        Assert.Equal("troncons", f.column_folder_text(16))
        For Each row As Integer In {3, 4, 5, 7, 10, 96, 97, 98, 99, 109, 110, 111}
            Assert.NotEqual("", english(row))
            Assert.Equal(english(row), f.column_folder_text(row))
        Next
    End Sub

    <Fact>
    Public Sub Run_Fr_writes_under_the_french_names()
        Dim model As New Model()
        model.Form.Button2.PerformClick()
        Assert.True(Directory.Exists(Path.Combine(model.Results(), "troncons_hpm")))
        Assert.Equal("500", Model.Cell(model.Table("scen1_res_base_mat_2025_hpm_run1_TV.csv"), 1, "Flow_TV_all"))
    End Sub

    <Fact>
    Public Sub Calibration_moves_the_car_matrix_towards_the_counts()
        ' Scenario 1 alone: links 1 and 3 carry 500 cars of OD 1-2 and 1-3 against counts of 260
        ' and 240.
        Dim model As New Model(Sub(folder) Model.SetParameter(folder, "scenarios_parameters", 48, "0;;2;1"))
        model.Form.Button6.PerformClick()
        Dim calibrated = File.ReadAllLines(Path.Combine(model.Folder, "_in_traffic_model_data", "calibrated_matrices", "mat_2025_car_hpm.csv")).Select(Function(l) l.Split(";"c)).ToArray()
        Assert.Equal({"", "", "", "1", "2", "3"}, calibrated(1))
        Dim od12 As Integer = CInt(calibrated(3)(4)), od13 As Integer = CInt(calibrated(3)(5))
        Assert.InRange(od12 + od13, 251, 499)
        Assert.True(od12 < 300 AndAlso od13 < 200)
        Assert.Equal({"", "2", "", "150", "0", "100"}, calibrated(4))
        ' The totals of the calibrated matrix are its cell sums: 300 + 200 from zone 1, 150 + 120
        ' to it.
        Assert.Equal(500.0, model.Form.matrices_a_caler_input_total_Origine(1))
        Assert.Equal(270.0, model.Form.matrices_a_caler_input_total_Destination(1))
    End Sub

    <Fact>
    Public Sub Zones_table_sums_the_matrix_of_each_scenario()
        ' Scenario 2 reads matrix 2, horizon 2030: 600 cars from zone 1 to 2 instead of 300, and a
        ' zone 99 that the network lacks.
        Dim model As New Model(Sub(folder)
                                   Dim data As String = Path.Combine(folder, "_in_traffic_model_data")
                                   File.AppendAllText(Path.Combine(data, "parameters_csv", "scenarios_parameters.csv"), "matrix 2 horizon;2030" & vbCrLf)
                                   Model.SetParameter(folder, "scenarios_parameters", 48, "1;;2;2")
                                   Dim matrices As String = Path.Combine(data, "matrices")
                                   Dim car As String = File.ReadAllText(Path.Combine(matrices, "mat_2025_car_hpm.csv")).Replace("300", "600").Replace(";;;1;2;3", ";;;1;2;3;99")
                                   File.WriteAllText(Path.Combine(matrices, "mat_2030_car_hpm.csv"), car & ";99;;5;5;5;5" & vbCrLf)
                                   File.Copy(Path.Combine(matrices, "mat_2025_truck_hpm.csv"), Path.Combine(matrices, "mat_2030_truck_hpm.csv"))
                               End Sub)
        model.Form.Button6.PerformClick()
        Dim zones As String()() = model.Table("zones_results_TV_run_1.csv")
        Assert.Equal({"1", "500", "270", "770", "800", "270", "1070"}, zones(1).Skip(1).ToArray())
        Assert.Equal("800", Model.Cell(model.Table("scen2_net_closed_mat_2030_hpm_run1_TV.csv"), 25, "Flow_TV_all"))
    End Sub

    <Fact>
    Public Sub Loaders_take_each_row_of_their_file()
        ' Zones 7, 8 and 9 listed from the last with a blank line, a P&R row without a valid id,
        ' categories 0 and 5 (no row) among the others, and link 5 without its length.
        Dim model As New Model(Sub(folder)
                                   Dim data As String = Path.Combine(folder, "_in_traffic_model_data")
                                   File.WriteAllText(Path.Combine(data, "zones", "zones.csv"), "WKT;id;network_1;network_2" & vbCrLf & "POINT (2100 3100);9;12;12" & vbCrLf & vbCrLf & "POINT (2100 1900);8;12;12" & vbCrLf & "POINT (900 1900);7;12;12" & vbCrLf)
                                   Dim poles As String = Path.Combine(data, "zones", "park_and_ride.csv")
                                   File.WriteAllText(poles, File.ReadAllText(poles).Replace("POINT", "POINT (1000 1000);x;1;1" & vbCrLf & "POINT"))
                                   File.AppendAllText(Path.Combine(data, "link_categories", "link_categories.csv"), "0;0;30;;500;5000" & vbCrLf & "13;0;30;;500;5000" & vbCrLf & "5;0;30;;500;5000" & vbCrLf)
                                   For Each matrix As String In Directory.GetFiles(Path.Combine(data, "matrices"))
                                       Dim lines As String() = File.ReadAllLines(matrix)
                                       lines(1) = ";;;7;8;9"
                                       For row As Integer = 3 To 5
                                           lines(row) = ";" & (row + 4) & lines(row).Substring(2)
                                       Next
                                       File.WriteAllLines(matrix, lines)
                                   Next
                                   Dim network As String = Path.Combine(data, "network", "network.csv")
                                   File.WriteAllText(network, File.ReadAllText(network).Replace(";5;;;500;", ";5;;;;"))
                               End Sub)
        Model.Click(model.Form.Button6)
        Dim base As String()() = model.Table("scen1_net_base_mat_2025_hpm_run1_TV.csv")
        Assert.Equal("500", Model.Cell(base, 1, "Flow_TV_all"))
        Assert.Equal("500", Model.Cell(base, 3, "Flow_TV_all"))
        Assert.Equal("40", Model.Cell(base, 21, "Class_truck"))
        Assert.Equal({"POINT (900 1900)", "7", "500"}, model.Table("zones_results_TV_run_1.csv").First(Function(r) r(1) = "7").Take(3).ToArray())
        ' 1.15 times the 500 m between its ends, 41 s at 50 km/h.
        Assert.Equal("575", Model.Cell(model.Table("saved_network*.csv"), 5, "Longueur"))
        Assert.Equal("41", Model.Cell(model.Table("links_results_run_1.csv"), 5, "Tps_s_1_base_2025"))
        Assert.Equal(4, model.Form.row_max_category)
        Assert.Equal(4, model.Form.row_de_la_id_category(13))
        ' Junctions are counted by node row, as the delta drawing reads them.
        Dim delta As String = Directory.GetFiles(Path.Combine(model.Folder, "_out_results_svg"), "*scen_2*node_load_differences.svg", SearchOption.AllDirectories).Single()
        Assert.Equal(4, File.ReadAllLines(delta).Count(Function(l) l.EndsWith("%</text>")))
    End Sub

End Class
