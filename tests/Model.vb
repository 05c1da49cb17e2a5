''' <summary>
''' Test helper: a fresh copy of example/ in a temporary folder, the form started from it, and the
''' result tables read back.
''' </summary>
Public Class Model

    Public ReadOnly Folder As String
    Public ReadOnly Form As StaTrAff.Form1

    Public Sub New(Optional change As Action(Of String) = Nothing)
        Dim source As String = Path.Combine(Repository(), "example")
        Folder = Path.Combine(Path.GetTempPath(), "qtraf_" & Guid.NewGuid().ToString("N"))
        For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            ' Only the model: not what a run of the program left there.
            If file.Contains("run_number") OrElse file.Contains("_out_results") OrElse file.Contains("calibrated_matrices") Then Continue For
            Dim target As String = Folder & file.Substring(source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            System.IO.File.Copy(file, target)
        Next
        If change IsNot Nothing Then change(Folder)
        Directory.SetCurrentDirectory(Folder)
        Form = New StaTrAff.Form1()
        Form.Show()
    End Sub

    ''' <summary>The checkout: the first folder above the tests that holds example/.</summary>
    Public Shared Function Repository() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(folder, "example"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function

    ''' <summary>Sets row <paramref name="row"/> of a parameters file to "label;value".</summary>
    Public Shared Sub SetParameter(folder As String, file As String, row As Integer, value As String)
        Dim name As String = Path.Combine(folder, "_in_traffic_model_data", "parameters_csv", file & ".csv")
        Dim lines As String() = System.IO.File.ReadAllLines(name)
        lines(row - 1) = lines(row - 1).Split(";"c)(0) & ";" & value
        System.IO.File.WriteAllLines(name, lines)
    End Sub

    ''' <summary>Clicks <paramref name="button"/>, closing each message box it opens as a user would.</summary>
    Public Shared Sub Click(button As Button)
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms
                                        If TypeOf box IsNot StaTrAff.Form1 Then box.Close() : Exit For
                                    Next
                                End Sub
        closer.Start()
        button.PerformClick()
        closer.Stop()
    End Sub

    Public Function Results() As String
        Return Directory.GetDirectories(Path.Combine(Folder, "_out_results_wkt"))(0)
    End Function

    ''' <summary>The cells of the first file whose name ends with <paramref name="suffix"/>.</summary>
    Public Function Table(suffix As String) As String()()
        Dim file As String = Directory.GetFiles(Results(), "*" & suffix, SearchOption.AllDirectories).Single()
        Return System.IO.File.ReadAllLines(file).Select(Function(l) l.Split(";"c)).ToArray()
    End Function

    ''' <summary>The cell of column <paramref name="column"/> on the row whose second cell is <paramref name="id"/>.</summary>
    Public Shared Function Cell(table As String()(), id As Integer, column As String) As String
        Dim index As Integer = Array.IndexOf(table(0), column)
        Return table.First(Function(r) r(1) = CStr(id))(index)
    End Function

End Class
