Imports System.IO
Imports System.Reflection
Imports dalnoNex.QUANELIN
Imports Microsoft.Office.Interop.Access.Dao
Imports RulesHost

''' <summary>
''' 021: does the host's part for the statistics rules plug-in. Uses the project database and the
''' library (SQLite, in the folder given by --folder, default a temporary folder) as they are, and
''' makes each one that is missing with two contaminants at eight boreholes; hands them to the host
''' stand-in, and starts the named procedure
''' through clsStats.StartClass; prints the host's Success and ErrorMessage. The host's licence level
''' is refused, so the licensed procedures stop at the licence check. --auto closes each
''' dialog the procedure opens (printing its text) instead of waiting for a click.
''' </summary>
Public Class Part021

    Public Shared Function Run(ByVal args() As String) As Integer
        Dim folderAt As Integer = Array.IndexOf(args, "--folder")
        Dim procedure As String = If(args.Where(Function(a, i) Not a.StartsWith("--") AndAlso (folderAt < 0 OrElse i <> folderAt + 1)).FirstOrDefault(), "VersionEditionInfo")
        Dim folder As String = If(folderAt >= 0, args(folderAt + 1), Path.Combine(Path.GetTempPath(), "part021"))
        Dim host As RulesData = MakeProject(folder)
        host.ProcedureName = procedure
        If args.Contains("--auto") Then CloseDialogs(AddressOf Console.WriteLine)

        Dim stats As New clsStats
        stats.StartClass(host)
        Console.WriteLine("{0}: Success = {1}, ErrorMessage = '{2}'", procedure, host.Success, host.ErrorMessage)
        For Each script As String In host.Scripts
            Console.WriteLine("Script handed to the host:" & script)
        Next
        host.CurrentProject.Close()
        Return 0
    End Function

    ''' <summary>
    ''' Project database and library of the folder, each made where it is missing with two contaminants
    ''' at eight boreholes of one site; a file that is there is used as it is.
    ''' </summary>
    Public Shared Function MakeProject(ByVal folder As String) As RulesData
        Directory.CreateDirectory(folder)
        Dim schema As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(clsStats).Assembly.CodeBase).LocalPath), "Schema")
        Dim projectFile As String = Path.Combine(folder, "project.db")
        Dim libraryFile As String = Path.Combine(folder, "library.db")

        If Not File.Exists(libraryFile) Then
            Dim library As New Database(libraryFile)
            RunScript(library, Path.Combine(schema, "Library.sql"))
            For Each sql As String In {"INSERT INTO AGS_CHEMICALS VALUES ('Pb', 'Lead', 'Metals')", "INSERT INTO AGS_CHEMICALS VALUES ('As', 'Arsenic', 'Metals')",
                                       "INSERT INTO AGS_CHEM_GROUP VALUES ('Metals', '1')", "INSERT INTO QUANELIN_CROSSTAB_RPTS VALUES ('Standard', 8, 40, 0)",
                                       "INSERT INTO QUANELIN_FORMATTING VALUES ('E', '<b>', '</b>')", "INSERT INTO QUANELIN_FORMATTING VALUES ('O', '<i>', '</i>')",
                                       "INSERT INTO QUANELIN_FORMATTING VALUES ('X', '<u>', '</u>')"}
                library.Execute(sql)
            Next
            library.Close()
        End If

        If File.Exists(projectFile) Then Return New RulesData(New Database(projectFile), libraryFile)
        Dim project As New Database(projectFile)
        RunScript(project, Path.Combine(schema, "Project.sql"))
        project.Execute("INSERT INTO LDUS VALUES ('Residential', 1)")
        project.Execute("INSERT INTO LOCA VALUES ('SITE-A', 'Residential', 'Planning')")
        project.Execute("INSERT INTO SGVL (ItemKey, SGVL_TTYP, SGVL_LDUS, SGVL_UNIT, SGVL_SGV) VALUES ('Pb', 'Total', 'Residential', 'mg/kg', 200)")
        project.Execute("INSERT INTO SGVL (ItemKey, SGVL_TTYP, SGVL_LDUS, SGVL_UNIT, SGVL_SGV) VALUES ('As', 'Total', 'Residential', 'mg/kg', 37)")
        project.Execute("INSERT INTO CSET (PROJ_NOCALCS, PROJ_STGPBYTY, PROJ_USNO, PROJ_CRA, PROJ_MINN, PROJ_EXOUT, CSET_AUTO_EXCLUDE, ExcludeNonDetects, " &
                        "CSET_NDT_PCT, PROJ_SPMB, PROJ_SPCALC, QUANELIN_TEST_SCENARIO) VALUES (0, 'Standard', 95, 5, 5, -1, -1, 0, 50, 0, 0, 'Planning')")
        Dim lead As String() = {"120", "95", "140", "110", "130", "105", "980", "125"}
        Dim arsenic As String() = {"12", "15", "9", "11", "<5", "14", "10", "13"}
        Dim points As Recordset = project.OpenRecordset("POINT", RecordsetTypeEnum.dbOpenDynaset)
        Dim results As Recordset = project.OpenRecordset("CNMT", RecordsetTypeEnum.dbOpenDynaset)
        Dim columns As String() = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF", "ItemKey", "CNMT_TTYP", "CNMT_METH", "CNMT_UNIT", "CNMT_RESL"}
        For i As Integer = 0 To 7
            Dim point As String = "BH0" & (i + 1)
            points.AddNew()
            points.Fields("PointID").Value = point
            points.Fields("HOLE_LOCA").Value = "SITE-A"
            points.Update()
            For Each sample As String() In {New String() {"Pb", lead(i)}, New String() {"As", arsenic(i)}}
                Dim values As Object() = {point, 0.5, "1", "ES", 0.5, "1", sample(0), "Total", "ICP", "mg/kg", sample(1)}
                results.AddNew()
                For c As Integer = 0 To columns.Length - 1
                    results.Fields(columns(c)).Value = values(c)
                Next
                results.Update()
            Next
        Next
        points.Close()
        results.Close()
        Return New RulesData(project, libraryFile)
    End Function

    Private Shared Sub RunScript(ByVal db As Database, ByVal file As String)
        For Each line As String In IO.File.ReadAllLines(file)
            If line.StartsWith("CREATE") Then db.Execute(line.TrimEnd(";"c))
        Next
    End Sub

    ''' <summary>Reports and closes every dialog the procedure opens, as a user clicking it away would.</summary>
    Public Shared Function CloseDialogs(ByVal report As Action(Of String)) As Windows.Forms.Timer
        Dim timer As New Windows.Forms.Timer With {.Interval = 500}
        AddHandler timer.Tick,
            Sub()
                For Each form As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
                    Dim message As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Dim texts As IEnumerable(Of String) = If(message IsNot Nothing, {CStr(message.GetValue(form))},
                        AllControls(form).OfType(Of Windows.Forms.Label)().Select(Function(l) l.Text).Concat(
                        AllControls(form).OfType(Of Windows.Forms.ListBox)().SelectMany(Function(l) l.Items.Cast(Of Object)().Select(Function(o) o.ToString()))))
                    report(String.Format("[dialog '{0}'] {1}", form.Text, String.Join(" / ", texts.Where(Function(t) Not String.IsNullOrEmpty(t)))))
                    form.DialogResult = Windows.Forms.DialogResult.Cancel
                    form.Close()
                Next
            End Sub
        timer.Start()
        Return timer
    End Function

    Private Shared Function AllControls(ByVal parent As Windows.Forms.Control) As IEnumerable(Of Windows.Forms.Control)
        Return parent.Controls.Cast(Of Windows.Forms.Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

End Class
