' Shared test fixture: a fresh company database (stubs/db/start --fresh) and the add-on's code connected to it
' as Sub Main connects it, with the console client off (message boxes take their default button).

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestDb
    Private Const Any As Reflection.BindingFlags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic
    ' The add-on's module (Friend): reached by reflection, as the try harness does.
    Public ReadOnly SDOne As Type = GetType(SD_One.clsSDOne).Assembly.GetType("SD_One.modSDOne", True)

    ' Runs a member of modSDOne (Public or Private) by name.
    Public Function Run(name As String, ParamArray args() As Object) As Object
        Try
            Return SDOne.GetMethod(name, Any).Invoke(Nothing, args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ' The first column of the first row of a query, as text.
    Public Function Q(sql As String) As String
        Return Convert.ToString(Scalar(sql))
    End Function

    ' The user presses an item (a grid or matrix cell with row and column).
    Public Sub Click(f As SAPbouiCOM.Form, item As String, Optional row As Integer = -1, Optional col As String = "")
        SAPbouiCOM.Host.ClickItem(f.Items.Item(item), row, col)
    End Sub

    ' The user types v into the cell of a grid or matrix.
    Public Sub Cell(f As SAPbouiCOM.Form, grid As String, col As String, row As Integer, v As String)
        SAPbouiCOM.Host.TypeCell(f.Items.Item(grid), col, row, v)
    End Sub

    ' Files the add-on reads beside its exe (in a test, the test host's folder) are put there for the call.
    Public Sub Beside(names As String(), a As Action)
        Dim put As New List(Of String)
        For Each n In names
            Dim t = IO.Path.Combine(Windows.Forms.Application.StartupPath, n)
            If Not IO.File.Exists(t) Then IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, n), t) : put.Add(t)
        Next
        Try
            a()
        Finally
            put.ForEach(AddressOf IO.File.Delete)
        End Try
    End Sub

    ' The scripts the SQL install reads beside the exe.
    Public ReadOnly SqlScripts As String() = {"IXVINOR_SDOne_ValConso.sql", "IXVINOR_VentileFrets.sql", "IXVINOR_SDONE_MARGE.sql", "IXVINOR_SDOne_ReqTimeLine.sql", "IXVINOR_ListeDoc_Dossier.txt", "IXVINOR_ListeDoc_Dossier8_81.txt"}

    ' Creates database name_<process id> fresh from stubs/db/*.sql (parallel runs don't meet) and points every stand-in at it.
    Public Sub Fresh(name As String)
        name &= "_" & Process.GetCurrentProcess.Id
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "stubs", "db", "start"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c, "\"c))
        End While
        Dim cs As New MySqlConnector.MySqlConnectionStringBuilder(SAPbobsCOM.StandInDb.ConnectionString) With {.Database = name}
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(d, "stubs", "db", "start") & """ --fresh " & name) With {.UseShellExecute = False, .RedirectStandardError = True}
        psi.EnvironmentVariables("SDONE_DB") = cs.ConnectionString
        Using p As Process = Process.Start(psi)
            Dim err As String = p.StandardError.ReadToEnd
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("stubs/db/start --fresh " & name & ": " & err)
        End Using
        SAPbobsCOM.StandInDb.ConnectionString = cs.ConnectionString
        ' The user's local settings (ApplicationData, ~/.config under Mono) in a folder of this database's own.
        Dim cfg As String = Path.Combine(Path.GetTempPath(), name & "_config")
        If Directory.Exists(cfg) Then Directory.Delete(cfg, True)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(cfg).FullName)
        ' Databases of earlier runs whose process is gone are dropped.
        Dim old As New List(Of String)
        Using cn As MySqlConnector.MySqlConnection = SAPbobsCOM.StandInDb.Open(), cmd As New MySqlConnector.MySqlCommand("SHOW DATABASES LIKE 'sdone\_test\_%\_%'", cn), r = cmd.ExecuteReader
            While r.Read
                Dim pid As Integer
                If Integer.TryParse(r.GetString(0).Substring(r.GetString(0).LastIndexOf("_"c) + 1), pid) AndAlso Not Process.GetProcesses.Any(Function(x) x.Id = pid) Then old.Add(r.GetString(0))
            End While
        End Using
        For Each o In old
            Scalar("DROP DATABASE IF EXISTS `" & o & "`")
            If Directory.Exists(Path.Combine(Path.GetTempPath(), o & "_config")) Then Directory.Delete(Path.Combine(Path.GetTempPath(), o & "_config"), True)
        Next
    End Sub

    ' Starts SDOne.exe (beside the tests, where its files are) as its user does, on the current database: answers 1 to
    ' every message box, types the commands once the add-on is up (end with "quit"), returns what it printed.
    ' Start("quit") on a fresh database is the manager's first start: the install, as on the real client.
    Public Function Start(ParamArray commands() As String) As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(dir, "SDOne.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = dir}
        psi.EnvironmentVariables("SDONE_DB") = SAPbobsCOM.StandInDb.ConnectionString
        psi.EnvironmentVariables("SDONE_USER") = "manager"
        psi.EnvironmentVariables("SDONE_CONSOLE") = "1"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        For attempt As Integer = 1 To 2
            Dim out As New Text.StringBuilder
            Using p As Process = Process.Start(psi), killer As New Threading.Timer(Sub() p.Kill(), Nothing, 300000, -1)
                Do
                    Dim l As String = p.StandardOutput.ReadLine
                    If l Is Nothing Then Exit Do
                    out.AppendLine(l)
                    If l.StartsWith("MESSAGE:") Then p.StandardInput.WriteLine("1")
                    If l = "STATUS Success: SD-One initialisé" Then p.StandardInput.Write(String.Join(vbLf, commands) & vbLf)
                Loop
                p.WaitForExit()
                ' Mono now and then dies on a signal (exit code above 128) while the client starts: its user starts it again.
                If p.ExitCode > 128 AndAlso attempt = 1 Then Continue For
                Assert.Equal(0, p.ExitCode)
            End Using
            Return out.ToString
        Next
    End Function

    Private _company As String
    ' Connects the add-on's code to the current database as user, and sets what Sub Main sets.
    Public Sub Connect(Optional user As String = "manager")
        Environment.SetEnvironmentVariable("SDONE_CONSOLE", "0")
        If SBOTools.SBOapp Is Nothing AndAlso Not SBOTools.Connect("", False) Then Throw New Exception("Connect")
        SAPbouiCOM.Host.Answers.Clear() ' no answer left over from another test
        Dim c As New SAPbobsCOM.Company With {.UserName = user}
        If c.Connect() <> 0 Then Throw New Exception(c.GetLastErrorDescription)
        ' The client lists the user tables of the company it is on: another company refreshes its metadata (and closes the other's windows).
        If _company <> SAPbobsCOM.StandInDb.ConnectionString Then
            SBOTools.SBOapp.MetadataAutoRefresh = False : SBOTools.SBOapp.MetadataAutoRefresh = True
            _company = SAPbobsCOM.StandInDb.ConnectionString
        End If
        GetType(SBOTools).GetField("_comp", Any).SetValue(Nothing, c)
        GetType(SBOTools).GetField("_cn", Any).SetValue(Nothing, Nothing)
        Dim ado As ADODB.Connection = SBOTools.GetADOcnx()
        For Each kv In {({"SBOapp", SBOTools.SBOapp}), ({"SBOcomp", c}), ({"SBOforms", SBOTools.SBOforms}), ({"ADOcnSBO", ado}),
                        ({"AppPath", AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar})}
            Dim f As Reflection.FieldInfo = SDOne.GetField(CStr(kv(0)), Any)
            If f IsNot Nothing Then f.SetValue(Nothing, kv(1)) Else SDOne.GetProperty(CStr(kv(0)), Any).SetValue(Nothing, kv(1), Nothing)
        Next
        SD_One.clsSDOne.ADOcnSBO = ado : SD_One.clsSDOne.sbocomp = c : SD_One.clsSDOne.SBOforms = SBOTools.SBOforms
    End Sub

    ' First column of the first row of a query on the current database.
    Public Function Scalar(sql As String) As Object
        Using cn As MySqlConnector.MySqlConnection = SAPbobsCOM.StandInDb.Open(), cmd As New MySqlConnector.MySqlCommand(sql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The last open form of a type.
    Public Function Last(type As String) As SAPbouiCOM.Form
        Dim r As SAPbouiCOM.Form = Nothing
        For i As Integer = 0 To SBOTools.SBOapp.Forms.Count - 1
            If SBOTools.SBOapp.Forms.Item(i).TypeEx = type AndAlso Not SBOTools.SBOapp.Forms.Item(i).Closed Then r = SBOTools.SBOapp.Forms.Item(i)
        Next
        Return r
    End Function
End Module
