Imports System.Collections.ObjectModel
Imports System.Xml
Imports EISCR2011Viewer.velreRix.EISApp
Imports EISCR2011Viewer.velreRix.EISApp.ControlFile

''' <summary>The rules that the jobs rest on: parsed strings, Yes/No values, legacy arguments, control-file settings, registry settings.</summary>
Public Class RuleTests

    ''' <summary>
    ''' The expected outputs show the substitution rules: a name that was never set stays as
    ''' written, a backslash before the brace keeps the literal text, and a value that itself looks
    ''' like a reference ("${Name}" under Braced) is inserted as is and not expanded a second time.
    ''' </summary>
    <Theory>
    <InlineData("${Greeting}, ${Name}!", "Hello, Ann!")>
    <InlineData("${Nobody}", "${Nobody}")>
    <InlineData("$\{Name}", "${Name}")>
    <InlineData("$\\{Name}", "{Name}")>
    <InlineData("${Braced}", "${Name}")>
    <InlineData("${FromFile} ${System::Today}", "filed 1999-12-31")>
    Public Sub ParsedStringFillsVariables(raw As String, expected As String)
        ' Variable is shared on ParsedString, so these values stay set for every other test in the
        ' same process, not only this one.
        ParsedString.Variable("Greeting") = "Hello"
        ParsedString.Variable("Name") = "Ann"
        ParsedString.Variable("Braced") = "${Name}"
        Dim file As New XmlDocument()
        ' The third Variable has no Name attribute. The "System::Today" name shows that a double
        ' colon is accepted as part of a name read from the file.
        file.LoadXml("<EISApp><Variables><Variable Name=""FromFile"">filed</Variable><Variable Name=""System::Today"">1999-12-31</Variable><Variable>no name</Variable></Variables></EISApp>")
        ' Loading must still report success even though one entry has no name.
        Assert.True(ParsedString.LoadVariablesFromXML(file.DocumentElement))
        ' Each case builds a new ParsedString from the raw text, and its ToString yields the
        ' filled-in result.
        Assert.Equal(expected, New ParsedString(raw).ToString())
    End Sub

    <Fact>
    Public Sub ParsedStringVariableReadsBackAsSet()
        ' Braces inside a stored value must come back unchanged when the variable is read.
        ParsedString.Variable("User") = "ops{night}"
        Assert.Equal("ops{night}", ParsedString.Variable("User"))
    End Sub

    <Theory>
    <InlineData("Yes", True, True)>
    <InlineData("no", True, False)>
    <InlineData("On", False, False)>
    <InlineData(Nothing, False, False)>
    Public Sub YesNoBooleanTakesOnlyYesOrNo(value As String, parsed As Boolean, result As Boolean)
        ' Starts True so the False cases prove that a failed TryParse writes False instead of
        ' leaving the variable untouched.
        Dim actual As Boolean = True
        ' Only Yes and No are accepted, in any letter case. "On" and Nothing are both refused.
        Assert.Equal(parsed, YesNoBoolean.TryParse(value, actual))
        Assert.Equal(result, actual)
        ' For every input that TryParse refuses, Parse must throw FormatException instead of
        ' returning a value.
        If Not parsed Then Assert.Throws(Of FormatException)(Function() YesNoBoolean.Parse(value))
    End Sub

    ''' <summary>The settings and parameters a control file or legacy command line gave, as one line.</summary>
    Private Shared Function Describe(view As EISCRView) As String
        ' Each parameter becomes "key:value", with "-" for a Nothing value. For example, a
        ' parameter with no value gives "Region:-", and a view with no parameters gives an empty
        ' Params part.
        Dim parameters As String = String.Join(",", view.Report.Parameters.Select(Function(p) p.Key & ":" & If(p.Value Is Nothing, "-", p.Value.ToString())))
        With view.Settings
            Return String.Format("Zoom={0} GroupTree={1} Orientation={2} State={3} Refresh={4} DrillDown={5} FromRPT={6} Prompt={7} Printer={8}/{9} Params={10}",
                                 .Window.Zoom, .Window.GroupTree, .Page.Orientation, .Window.State, .Window.AllowRefresh, .Window.AllowDrillDown,
                                 .Connection.FromRPT, .Window.ParameterPrompt, .Printer.Name, .Printer.Force, parameters)
        End With
    End Function

    ''' <summary>
    ''' Builds the argument list a legacy command line gives: the report first, then the single
    ''' option being tested.
    ''' </summary>
    Private Shared Function Legacy(argument As String) As EISCRView
        Return New EISCRView(New ReadOnlyCollection(Of String)({SampleReport, argument}))
    End Function

    ''' <summary>
    ''' A single "?" sets a report parameter, and the leading "x" of its value is removed. "x" alone
    ''' yields a Nothing value, and an empty name adds no parameter. A double "??" sets a viewer
    ''' option, and "%%" reads as a percent sign. The last case checks the whole description, not
    ''' one fragment.
    ''' </summary>
    <Theory>
    <InlineData("?Region=xNorth", "Params=Region:North")>
    <InlineData("?Region=x", "Params=Region:-")>
    <InlineData("?=abc", "Params=")>
    <InlineData("??Zoom=Width", "Zoom=PageWidth")>
    <InlineData("??Zoom=page", "Zoom=FullPage")>
    <InlineData("??Zoom=80%%", "Zoom=80")>
    <InlineData("??GroupTree=Off", "GroupTree=Disabled")>
    <InlineData("??GroupTree=Maybe", "GroupTree=Hidden")>
    <InlineData("??Refresh", "Refresh=True")>
    <InlineData("??ParamPrompt=Always", "Prompt=StartupAndRefresh")>
    <InlineData("??PageOrientation=portrait", "Orientation=Portrait")>
    <InlineData("??WindowState=Maximized", "State=Maximized")>
    <InlineData("??WindowState=Minimized", "State=Normal")>
    <InlineData("??DrillDown=Yes", "DrillDown=False")>
    <InlineData("??ConnectionFrom=Report", "FromRPT=True")>
    <InlineData("??CC=cookie", "Zoom=Default GroupTree=Hidden Orientation=ReportDefault State=Normal Refresh=True DrillDown=False FromRPT=False Prompt=StartupAndRefresh Printer=/No Params=")>
    Public Sub LegacyArgumentsSetOneThingEach(argument As String, expected As String)
        ' Contains, not Equal, so each case checks only the setting it changes.
        Assert.Contains(expected, Describe(Legacy(argument)))
    End Sub

    ''' <summary>
    ''' The messages show how input is echoed back: "%" is appended to a bare zoom value, and an
    ''' unknown option is quoted with one leading "?" and without its value.
    ''' </summary>
    <Theory>
    <InlineData("??Zoom=big", "Cannot zoom to ""big%""")>
    <InlineData("??Zoom", "No valid zoom specified")>
    <InlineData("??PageOrientation=Sideways", "Unrecognized page orientation ""Sideways""")>
    <InlineData("??Bogus=1", "Unrecognized option ""?Bogus""")>
    Public Sub LegacyArgumentsRejected(argument As String, message As String)
        Assert.StartsWith(message, Assert.Throws(Of AbortWithMessageException)(Function() Legacy(argument)).Message)
    End Sub

    Private Shared Function FromControlFile(settings As String) As EISCRView
        Dim home As String = NewHome()
        ' Every control file carries the same Region parameter, so only the settings fragment
        ' differs from case to case.
        Return New EISCRView(New FileInfo(ReportControlFile(home, "<Parameter Name=""Region"" Value=""North""/>", settings)), 13)
    End Function

    ''' <summary>
    ''' "100%" maps to Normal and other percentages keep their number. For example, "25%" gives 25.
    ''' </summary>
    <Theory>
    <InlineData("<Window Zoom=""100%""/>", "Zoom=Normal")>
    <InlineData("<Window Zoom=""25%""/>", "Zoom=25")>
    <InlineData("<Window Zoom=""PageWidth""/>", "Zoom=PageWidth")>
    <InlineData("<Window State=""Maximized"" ParameterPrompt=""StartupOnly""/>", "State=Maximized")>
    <InlineData("<Page Orientation=""PrinterDefault""/>", "Orientation=PrinterDefault")>
    <InlineData("<Printer Name=""Office"" Force=""Attempt""/>", "Printer=Office/Attempt")>
    <InlineData("<Connection FromRPT=""Yes""/>", "FromRPT=True")>
    Public Sub ControlFileSettingsAreRead(settings As String, expected As String)
        Assert.Contains(expected, Describe(FromControlFile(settings)))
    End Sub

    ''' <summary>
    ''' The control file is stricter than the legacy line. A zoom needs a percent sign and must stay
    ''' in range ("401%" fails), and keyword values must match their letter case. A Printer element
    ''' without a Name reports Name with the value "&lt;Missing&gt;".
    ''' </summary>
    <Theory>
    <InlineData("<Window Zoom=""1""/>", "Zoom", """1""")>
    <InlineData("<Window Zoom=""401%""/>", "Zoom", """401%""")>
    <InlineData("<Window Zoom=""fullpage""/>", "Zoom", """fullpage""")>
    <InlineData("<Window State=""Minimized""/>", "State", """Minimized""")>
    <InlineData("<Window ParameterPrompt=""1""/>", "ParameterPrompt", """1""")>
    <InlineData("<Page Orientation=""landscape""/>", "Orientation", """landscape""")>
    <InlineData("<Printer Name=""Office"" Force=""Always""/>", "Force", """Always""")>
    <InlineData("<Printer Force=""Require""/>", "Name", """<Missing>""")>
    <InlineData("<Connection FromRPT=""Sometimes""/>", "FromRPT", """Sometimes""")>
    Public Sub ControlFileSettingsRejected(settings As String, setting As String, value As String)
        ' The exception names the failing setting and quotes its value in the message.
        Dim rejected As EISCRView.InvalidSettingException = Assert.Throws(Of EISCRView.InvalidSettingException)(Function() FromControlFile(settings))
        Assert.Equal(setting, rejected.Setting)
        Assert.Contains(value & " is not a valid value", rejected.Message)
    End Sub

    <Theory>
    <InlineData("Debug", 1, "True PageWidth")>
    <InlineData("DefaultZoom", "fullpage", "False FullPage")>
    <InlineData("DefaultZoom", "huge", "False PageWidth")>
    Public Sub RegistrySettingsAreRead(name As String, value As Object, expected As String)
        ' The shared Default reads the registry once; it is read before the key is written, so the in-process previews never see it.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(Global.EISCR2011Viewer.My.RegistrySettings).TypeHandle)
        ' CreateSubKey opens the key or creates it. Writing under LocalMachine needs rights to
        ' change that hive.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\velreRix\Crystal Reports Viewer\2011")
            key.SetValue(name, value)
        End Using
        Try
            ' The constructor is not public, so CreateInstance is called with nonPublic True to
            ' make a new instance that reads the value just written.
            Dim settings As Global.EISCR2011Viewer.My.RegistrySettings = Activator.CreateInstance(GetType(Global.EISCR2011Viewer.My.RegistrySettings), True)
            ' Both an unset zoom (the Debug case) and an unknown one ("huge") come out as
            ' PageWidth.
            Assert.Equal(expected, settings.Debug & " " & settings.DefaultZoom.ToString())
        Finally
            ' In Finally, so the key is removed even when the assertion fails and cannot affect
            ' later runs.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\velreRix")
        End Try
    End Sub

End Class
