<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RunTests

    <Fact>
    Public Sub Form_gives_the_folder_names_of_each_language()
        Dim model As New Model()
        Dim f As StaTrAff.Form1 = model.Form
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
    Public Sub Run_En_assigns_both_scenarios_and_writes_the_tables()
        Dim model As New Model()
        model.Form.Button6.PerformClick()
        Assert.EndsWith("Calculation completed" & vbCrLf & "The results are in the directory : ""_out_results_wkt""" & vbCrLf, model.Form.texte_complet_de_la_fenetre_verbose)
        Dim base As String()() = model.Table("scen1_net_base_mat_2025_hpm_run1_TV.csv")
        Dim closed As String()() = model.Table("scen2_net_closed_mat_2025_hpm_run1_TV.csv")
        ' Zone 1 sends 300 + 200 cars and 40 trucks, all on link 1; zone 2 sends 150 + 100 cars.
        Assert.Equal("540", Model.Cell(base, 1, "Flow_TV_all"))
        Assert.Equal("40", Model.Cell(base, 1, "Class_truck"))
        Assert.Equal("540", Model.Cell(base, 3, "Flow_TV_all"))
        Assert.Equal("250", Model.Cell(base, 27, "Flow_TV_all"))
        ' Link 3 is closed on the second network: its traffic goes round through the middle.
        Assert.Equal("", Model.Cell(closed, 3, "Flow_TV_all"))
        Assert.Equal("540", Model.Cell(closed, 25, "Flow_TV_all"))
        Assert.True(CInt(Model.Cell(closed, 7, "Flow_TV_all")) > 0)
        ' Counts: cars under Debit_VL, trucks under Debit_PL, the count after them.
        Dim counts As String()() = model.Table("_counts_base.csv")
        Assert.Equal({"540", "500", "40", "260"}, counts.First(Function(r) r(1) = "1").Skip(2).Take(4).ToArray())
        ' Global zones table: a POINT and E, A, T for each scenario in turn.
        Dim zones As String()() = model.Table("zones_results_TV_run_1.csv")
        Assert.Equal({"POINT (900 1900)", "1", "500", "270", "770", "500", "270", "770"}, zones(1))
        Assert.True(File.Exists(Path.Combine(model.Folder, "run_number", "2.txt")))
        Assert.Single(Directory.GetFiles(model.Results(), "log_1_*.txt"))
    End Sub

    <Fact>
    Public Sub Run_Fr_writes_under_the_french_names()
        Dim model As New Model()
        model.Form.Button2.PerformClick()
        Assert.True(Directory.Exists(Path.Combine(model.Results(), "troncons_hpm")))
        Assert.Equal("540", Model.Cell(model.Table("scen1_res_base_mat_2025_hpm_run1_TV.csv"), 1, "Flow_TV_all"))
    End Sub

End Class
