Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports EISCR2011Viewer.velreRix.EISApp.ControlFile

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What one start of the viewer left: exit code, standard output and application log.</summary>
Friend Class Run
    Public ExitCode As Integer
    Public Output As String
    Public Log As String
End Class

''' <summary>Starts the built viewer as a user would (mono, under the display that DISPLAY names), each in a fresh HOME and registry.</summary>
Friend Module Harness
    ' The run-log data source of the README's setup.
    Friend Const Dsn As String = "EIS", Database As String = "eis", User As String = "eis", Password As String = "eis-pass"

    ' This process's own registry and home, so that no test touches the machine's.
    Sub New()
        Dim home As String = NewHome()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(home, "registry"))
        Environment.SetEnvironmentVariable("HOME", home)
        Trace.AutoFlush = True
    End Sub

    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(Here, "..", "..", "..", "..", ".."))
    Private ReadOnly Exe As String = Path.Combine(Root, "src", "bin", Path.GetFileName(Path.GetDirectoryName(Here)), "net48", "EISCR2011Viewer.exe")
    Friend ReadOnly SampleReport As String = Path.Combine(Root, "stubs", "Sample.rpt")

    ''' <summary>A fresh HOME whose registry has the settings key (the installer's step), and the stored settings and Debug if given.</summary>
    Friend Function NewHome(Optional settings As String = Nothing, Optional debug As Boolean = False) As String
        Dim home As String = Path.Combine(Path.GetTempPath(), "eiscrv-" & Guid.NewGuid().ToString("N"))
        Dim key As String = Path.Combine(home, "registry", "LocalMachine", "software", "velrerix", "crystal reports viewer", "2011")
        Directory.CreateDirectory(Path.Combine(key, "altsettings"))
        If debug Then File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""Debug"" type=""int"">1</value></values>")
        If settings IsNot Nothing Then File.WriteAllText(Path.Combine(key, "altsettings", "values.xml"), "<values><value name="""" type=""string"">" & settings & "</value></values>")
        Return home
    End Function

    ''' <summary>A fresh HOME whose stored settings point at the run-log data source.</summary>
    Friend Function ConnectedHome() As String
        Return NewHome(AltSettings(Dsn, Database, User, Password))
    End Function

    ''' <summary>Runs the viewer to its end; with waitFor, ends it once its log holds that text (its window stays open).</summary>
    Friend Function Start(home As String, arguments As String, Optional waitFor As String = Nothing) As Run
        Dim info As New ProcessStartInfo("mono", """" & Exe & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = home}
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(home, "registry")
        Dim run As New Run
        Using viewer As Process = Process.Start(info)
            Dim output As Threading.Tasks.Task(Of String) = viewer.StandardOutput.ReadToEndAsync()
            Dim deadline As Date = Date.Now.AddSeconds(60)
            Do Until viewer.WaitForExit(200)
                If Date.Now > deadline OrElse (waitFor IsNot Nothing AndAlso ReadLog(home).Contains(waitFor)) Then viewer.Kill()
            Loop
            run.ExitCode = viewer.ExitCode
            run.Output = output.Result
        End Using
        run.Log = ReadLog(home)
        Return run
    End Function

    Friend Function ReadLog(home As String) As String
        Dim folder As String = Path.Combine(home, ".config")
        If Not Directory.Exists(folder) Then Return ""
        Return String.Concat(Directory.GetFiles(folder, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>Writes a control file into home: the EISApp element's attributes, then its content.</summary>
    Friend Function ControlFile(home As String, attributes As String, content As String) As String
        Dim file As String = Path.Combine(home, "job.eisapp")
        IO.File.WriteAllText(file, "<EISApp " & attributes & ">" & content & "</EISApp>")
        Return file
    End Function

    ''' <summary>A control file for the sample report with these parameters and settings.</summary>
    Friend Function ReportControlFile(home As String, parameters As String, settings As String, Optional variables As String = "", Optional report As String = Nothing) As String
        Return ControlFile(home, "Version=""2.1"" Module=""EISCRView""",
                           "<Variables>" & variables & "</Variables><EISCRView><Report FilePath=""" & If(report, SampleReport) & """><Parameters>" &
                           parameters & "</Parameters></Report><Settings>" & settings & "</Settings></EISCRView>")
    End Function

    ''' <summary>Encodes stored settings the way the viewer unpacks them (My/MyApplication.vb, UnpackAltSettings).</summary>
    Friend Function AltSettings(dsn As String, database As String, user As String, password As String) As String
        Dim app As Object = Global.EISCR2011Viewer.My.MyProject.Application
        Dim piece As MethodInfo = app.GetType().GetMethod("TranslatePiece", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim plain As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"(password.Length) & password
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(plain.PadRight(((plain.Length + 15) \ 16) * 16))
        Dim secret As String
        Using aes As Rijndael = Rijndael.Create()
            aes.Padding = PaddingMode.None
            secret = Convert.ToBase64String(aes.CreateEncryptor(piece.Invoke(app, {dsn, 32, "DataSrcName"}), piece.Invoke(app, {user, 16, "LoginName"})).TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
        Dim major As Integer = GetType(ReportView).Assembly.GetName().Version.Major
        Return Convert.ToBase64String(Encoding.ASCII.GetBytes(String.Join(ChrW(31), {major.ToString(), "0", dsn, database, user, secret})))
    End Function

    ''' <summary>The run-log rows written for this report path: machine, user and variable user of each.</summary>
    Friend Function RunLogRows(reportPath As String) As List(Of String)
        Dim rows As New List(Of String)
        Using connection As New Data.Odbc.OdbcConnection("DSN=" & Dsn & ";Uid=" & User & ";Pwd=" & Password)
            connection.Open()
            Using command As New Data.Odbc.OdbcCommand("SELECT MachineName, NTUser, VarUser FROM dbo.EIS_CRV_RunLog WHERE ReportPath = ?", connection)
                command.Parameters.AddWithValue("@Path", reportPath)
                Using reader As Data.Odbc.OdbcDataReader = command.ExecuteReader()
                    While reader.Read()
                        rows.Add(reader.GetString(0) & " " & reader.GetString(1) & " " & reader.GetString(2))
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Opens the report window in this process as the program does: My.Application holds the control file and the stored connection, then ReportView is shown.</summary>
    Friend Function Preview(controlFile As EISCRView) As ReportView
        Dim app As Global.EISCR2011Viewer.My.MyApplication = Global.EISCR2011Viewer.My.MyProject.Application
        app.runQuiet = True
        app.appControlFile = controlFile
        app.odbcCS = New Data.Odbc.OdbcConnectionStringBuilder With {.Dsn = Dsn}
        app.odbcCS("Database") = Database
        app.odbcCS("Uid") = User
        app.odbcCS("Pwd") = Password
        Dim form As New ReportView()
        form.Show()
        Dim deadline As Date = Date.Now.AddSeconds(20)
        Do While form.CRViewer.ReportSource Is Nothing AndAlso Not form.IsDisposed AndAlso Date.Now < deadline
            Windows.Forms.Application.DoEvents()
        Loop
        Return form
    End Function

    ''' <summary>What this process's application log holds.</summary>
    Friend Function OwnLog() As String
        Dim file As String = Global.EISCR2011Viewer.My.MyProject.Application.Log.DefaultFileLogWriter.FullLogFileName
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Module
