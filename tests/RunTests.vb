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
        Dim uvp = documents(Array.FindIndex(drawings, Function(d) d.EndsWith("scen_1_net_base_mat_2025_hpm_truck_loads_traffic_conditions.svg")))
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
    End Sub

End Class
