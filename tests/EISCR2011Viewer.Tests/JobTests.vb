Imports System.Collections.ObjectModel
Imports CrystalDecisions.CrystalReports.Engine
Imports EISCR2011Viewer.velreRix.EISApp.ControlFile

''' <summary>One test a job: the built viewer started as a user starts it, or its report window opened as the program opens it.</summary>
Public Class JobTests

    ''' <summary>
    ''' Each case starts the viewer in a fresh home and expects exit code 254. Start makes that home
    ''' the working directory, so relative names resolve against it: missing.rpt is never created
    ''' there, while notes.txt is written just below.
    ''' </summary>
    <Theory>
    <InlineData("", "needs one or more parameters")>
    <InlineData("missing.rpt", "File Not Found")>
    <InlineData("notes.txt", "Invalid File Type")>
    Public Sub StartWithoutAUsableFileStops(argument As String, expected As String)
        Dim home As String = NewHome()
        ' An empty notes.txt must exist so that the third case fails on its file type rather than
        ' as a missing file.
        File.WriteAllText(Path.Combine(home, "notes.txt"), "")
        Dim run As Run = Start(home, argument)
        Assert.Contains(expected, run.Log)
        Assert.Equal(254, run.ExitCode)
    End Sub

    ''' <summary>
    ''' Each case breaks one rule of the control file: no Version, a Version without a minor part,
    ''' schema 2.2, a module other than EISCRView, a MinCRVer of 14, a PreProcess step still
    ''' pending, and a Zoom of 500.
    ''' </summary>
    <Theory>
    <InlineData("Module=""EISCRView""", "<EISCRView/>", "Missing Control Attribute")>
    <InlineData("Version=""2"" Module=""EISCRView""", "<EISCRView/>", "Invalid Control Attribute")>
    <InlineData("Version=""2.2"" Module=""EISCRView""", "<EISCRView/>", "Invalid Schema Version")>
    <InlineData("Version=""2.1"" Module=""Other""", "<Other/>", "Unrecognized Module")>
    <InlineData("Version=""2.1"" Module=""EISCRView""", "<EISCRView MinCRVer=""14""/>", "Requested Newer Version")>
    <InlineData("Version=""2.1"" Module=""EISCRView""", "<PreProcess>Pending</PreProcess><EISCRView/>", "Pre-Processing Required")>
    <InlineData("Version=""2.1"" Module=""EISCRView""", "<EISCRView><Report FilePath=""a.rpt""/><Settings><Window Zoom=""500""/></Settings></EISCRView>", "Invalid Setting")>
    Public Sub RejectedControlFileOpensNothing(attributes As String, content As String, title As String)
        Dim home As String = NewHome()
        Dim run As Run = Start(home, ControlFile(home, attributes, content))
        ' The title must be followed by a tab in the log, so a longer title that merely begins
        ' with the expected one does not match.
        Assert.Contains(title & vbTab, run.Log)
        ' The home holds no stored settings, and the log must not mention App Settings at all, so
        ' each file is expected to be refused before anything about those settings is logged.
        Assert.DoesNotContain("App Settings", run.Log)
        Assert.Equal(254, run.ExitCode)
    End Sub

    ''' <summary>
    ''' A successful update exits with 1, not 0, and its string must land unchanged between the tags
    ''' of the registry's altsettings values.xml, in the same form that NewHome writes there.
    ''' </summary>
    <Fact>
    Public Sub StoredSettingsUpdate()
        Dim home As String = NewHome()
        Dim settings As String = AltSettings(Dsn, Database, User, Password)
        Dim run As Run = Start(home, ControlFile(home, "Version=""2.1"" Module=""EISCRView""", "<EISCRView><AltSettings Update=""" & settings & """/></EISCRView>"))
        Assert.Contains("Alt Settings successfully updated.", run.Log)
        Assert.Equal(1, run.ExitCode)
        Assert.Contains(">" & settings & "<", File.ReadAllText(Path.Combine(home, "registry", "LocalMachine", "software", "velrerix", "crystal reports viewer", "2011", "altsettings", "values.xml")))

        ' A value that AltSettings did not build is refused with exit code 255, one above the 254
        ' that rejected jobs give.
        run = Start(home, ControlFile(home, "Version=""2.1"" Module=""EISCRView""", "<EISCRView><AltSettings Update=""bm90IHNldHRpbmdz""/></EISCRView>"))
        Assert.Contains("Alt Settings update failed.", run.Log)
        Assert.Equal(255, run.ExitCode)
    End Sub

    <Fact>
    Public Sub DatabaseAtStart()
        ' Three starts follow: one with no stored settings, one whose stored settings carry the
        ' wrong password, and one with the right ones; only the last is expected to succeed.
        Dim run As Run = Start(NewHome(), SampleReport)
        Assert.Contains("unable to load required application settings", run.Log)
        Assert.Equal(254, run.ExitCode)

        run = Start(NewHome(AltSettings(Dsn, Database, User, "wrong")), SampleReport)
        Assert.Contains("unable to connect to the database", run.Log)
        Assert.Equal(254, run.ExitCode)

        Dim home As String = ConnectedHome()
        ' The report is copied to a path inside a fresh home, so the run log can hold only this
        ' run's row for that path, and the list must have exactly one entry.
        Dim report As String = Path.Combine(home, "Sales.rpt")
        File.Copy(SampleReport, report)
        ' With Preview="No" the report is printed at once and the process ends by itself. The User
        ' variable ann fills the VarUser column, so on machine M for user U the row reads "M U
        ' ann".
        run = Start(home, ReportControlFile(home, "<Parameter Name=""Region"" Value=""North""/><Parameter Name=""Year"" Value=""2024""/>", "<Window Preview=""No""/>", "<Variable Name=""User"">ann</Variable>", report))
        Assert.Equal(0, run.ExitCode)
        Assert.Equal({Environment.MachineName & " " & Environment.UserName & " ann"}, RunLogRows(report))
    End Sub

    <Fact>
    Public Sub PreviewFromTheLegacyCommandLine()
        ' Legacy arguments give the report path, then ?Name=value parameters and ??Name=value
        ' settings. As the checks below show, "xNorth" is expected to reach the report as NORTH,
        ' and a bare "x" leaves Year with no value.
        Dim arguments As New ReadOnlyCollection(Of String)({SampleReport, "?Region=xNorth", "?Year=x", "??Zoom=150%", "??GroupTree=Show", "??Refresh=Off", "??ParamPrompt=Once",
                                                          "??PageOrientation=Landscape", "??WindowState=Maximized", "??DrillDown=On", "??ConnectionFrom=Database"})
        Using form As ReportView = Preview(New EISCRView(arguments))
            ' The window title joins the sample report's title with the DSN and database that
            ' Preview placed in odbcCS: Monthly Sales, then EIS\eis in brackets.
            Assert.Equal("Crystal Report - Monthly Sales [EIS\eis]", form.Text)
            ' ParamPrompt=Once is expected to switch on reuse of parameter values on refresh.
            Assert.True(form.CRViewer.ReuseParameterValuesOnRefresh)
            Assert.Equal(CrystalDecisions.Shared.PaperOrientation.Landscape, CType(form.CRViewer.ReportSource, ReportDocument).PrintOptions.PaperOrientation)
            Dim shown As String = form.CRViewer.Text
            Assert.Contains("Region: NORTH", shown)
            ' Year is followed straight by the line break, so its list of values must be empty.
            Assert.Contains("Year: " & Environment.NewLine, shown)
            Assert.Contains("Zoom: 150%", shown)
            Assert.Contains("Group tree: shown", shown)
            ' Only the group tree and drill-down buttons stay on. Refresh=Off removes Refresh, and
            ' Close and Parameters are expected to be off as well.
            Assert.Contains("Buttons: Group tree, Drill-down", shown)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewFromAControlFile()
        Dim home As String = NewHome()
        ' ${User} in a parameter value is replaced by the User variable, so ann-west is expected
        ' to reach the report as ANN-WEST.
        Dim file As String = ReportControlFile(home, "<Parameter Name=""Region"" Value=""${User}-west""/>",
                                               "<Window Preview=""Yes"" Zoom=""FullPage"" GroupTree=""Disabled"" State=""Maximized"" AllowRefresh=""No""/><Page Orientation=""Portrait""/>",
                                               "<Variable Name=""User"">ann</Variable>")
        ' FullPage is expected to become zoom level 2, which the viewer shows as whole page.
        ' GroupTree="Disabled" hides the tree, and together with AllowRefresh="No" every button
        ' ends up off, so the text ends with an empty Buttons list.
        Using form As ReportView = Preview(New EISCRView(New FileInfo(file), 13))
            Assert.Equal("Crystal Report - Monthly Sales [EIS\eis]", form.Text)
            Assert.Equal(CrystalDecisions.Shared.PaperOrientation.Portrait, CType(form.CRViewer.ReportSource, ReportDocument).PrintOptions.PaperOrientation)
            Dim shown As String = form.CRViewer.Text
            Assert.Contains("Region: ANN-WEST", shown)
            Assert.Contains("Zoom: whole page", shown)
            Assert.Contains("Group tree: hidden", shown)
            Assert.EndsWith("Buttons: ", shown)
        End Using
        ' A control file with no Settings element is expected to leave the zoom at level 1, shown
        ' as page width.
        file = ControlFile(home, "Version=""2.1"" Module=""EISCRView""", "<EISCRView><Report FilePath=""" & SampleReport & """/></EISCRView>")
        Using form As ReportView = Preview(New EISCRView(New FileInfo(file), 13))
            Assert.Contains("Zoom: page width", form.CRViewer.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ParameterTheReportCannotTakeClosesTheWindow()
        ' With the leading x dropped, Year receives abc, which the report's number parameter
        ' cannot take. The log must name the parameter and its kind, and the run ends with 254.
        Dim run As Run = Start(ConnectedHome(), SampleReport & " ?Year=xabc")
        Assert.Contains("Crystal Reports - Error Interpreting Parameter", run.Log)
        Assert.Contains("{?Year} is a NumberParameter", run.Log)
        Assert.Equal(254, run.ExitCode)
    End Sub

    <Theory>
    <InlineData("<Printer Name=""Warehouse"" Force=""Require""/>", "2024", "Printed 1 copy of ""Monthly Sales"" on Warehouse (DefaultPaperOrientation): Region=NORTH; Year=2024; Detail=", 0)>
    <InlineData("<Printer Name=""Nowhere"" Force=""Require""/>", "2024", "could not select the required printer", 254)>
    <InlineData("<Printer Name=""Nowhere""/>", "2024", "Using Default Printer|on Office", 0)>
    <InlineData("<Printer Name=""(From Report)""/>", "2024", "on Warehouse", 0)>
    <InlineData("", Nothing, "No value provided for the report parameter {?Year}", 254)>
    <InlineData("", "soon", "Wrong Parameter Datatype", 254)>
    Public Sub DirectPrint(printer As String, year As String, expected As String, exitCode As Integer)
        ' Cases: a required printer that is installed gets the job; a required printer that is
        ' missing stops the run with 254; a printer that is not required falls back to the
        ' default, Office; (From Report) keeps the report's saved printer, Warehouse; a missing or
        ' non-numeric Year stops the run with 254. Printers named Warehouse and Office must be
        ' installed, since the stub accepts only installed names.
        Dim home As String = ConnectedHome()
        Dim parameters As String = "<Parameter Name=""Region"" Value=""North""/>" & If(year Is Nothing, "", "<Parameter Name=""Year"" Value=""" & year & """/>")
        ' Region=North is expected to print as NORTH, and the sample report's Detail parameter,
        ' given no value, prints empty.
        Dim run As Run = Start(home, ReportControlFile(home, parameters, "<Window Preview=""No""/>" & printer))
        ' The print line goes to standard output and errors go to the log, so each fragment is
        ' searched for in both; "|" separates fragments that must all appear.
        For Each part As String In expected.Split("|"c)
            Assert.Contains(part, run.Output & run.Log)
        Next
        Assert.Equal(exitCode, run.ExitCode)
    End Sub

    <Fact>
    Public Sub ReportConnectionsTakeTheStoredDataSource()
        Dim home As String = NewHome()
        Dim report As String = Path.Combine(home, "Stock.rpt")
        ' The report's own SQL connection names server Old, database olddb and its own connection
        ' string, and the stored data source, EIS and eis, is expected to replace all of them.
        File.WriteAllText(report, "<Report Title=""Stock""><Connection Type=""SQL"" Server=""Old"" Database=""olddb"" ConnectionString=""DSN=Old;Database=olddb""/><Table Name=""Items""/></Report>")
        ' The log's length is noted before the preview, so the last check sees only what this
        ' preview logged, and that must be nothing.
        Dim logged As Integer = OwnLog().Length
        Using form As ReportView = Preview(New EISCRView(New ReadOnlyCollection(Of String)({report})))
            Assert.Equal("Crystal Report - Stock [EIS\eis]", form.Text)
            Assert.Contains("Server: EIS, database: eis", form.CRViewer.Text)
        End Using
        Assert.Equal("", OwnLog().Substring(logged))
    End Sub

    <Fact>
    Public Sub ReportsOwnConnectionIsKeptWhenAsked()
        ' Debug=1 is stored in the registry, and Start ends the run once the log holds the
        ' report's own connection string. By that point the log must also record the failure to
        ' connect.
        Dim home As String = NewHome(AltSettings(Dsn, Database, User, Password), debug:=True)
        Dim run As Run = Start(home, SampleReport & " ??ConnectionFrom=Report", "ConnectionString := DSN=EIS;Database=eis")
        Assert.Contains("The Crystal Report was unable to connect to the database.", run.Log)
    End Sub

    <Fact>
    Public Sub NonSqlConnectionIsWarnedOf()
        Dim home As String = ConnectedHome()
        Dim report As String = Path.Combine(home, "Files.rpt")
        File.WriteAllText(report, "<Report Title=""Files""><Connection Type=""Other"" Server=""share""/></Report>")
        ' The report's only connection has type Other. The run is ended once the log warns of an
        ' unexpected datasource type, and that warning must name the type.
        Dim run As Run = Start(home, report, "Unexpected Datasource Type")
        Assert.Contains("Type: Other", run.Log)
    End Sub

End Class
