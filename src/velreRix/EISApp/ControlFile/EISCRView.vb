' Reads the viewer's settings and report details either from an XML control file or from legacy
' command-line arguments, and exposes them as read-only object graphs. The file-based constructor
' checks the module code and minimum Crystal Reports version, then either records an AltSettings
' update target or builds the Report and Settings objects from their child elements. Each settings
' section starts from field defaults and overwrites only the attributes that are present. Bad
' values abort with an InvalidSettingException. The legacy constructor starts from the same
' defaults and applies "?"-prefixed directives in argument order. Both paths register report path
' variables with ParsedString, whose shared state is global, so the last report constructed
' decides them.
Option Explicit On
Option Strict On
Option Infer Off

Imports EISCR2011Viewer.velreRix.EISApp
Imports System
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Namespace velreRix.EISApp.ControlFile
   ' Everything in this file corresponds to data contained in an EIS Control File

   Public NotInheritable Class EISCRView
      Inherits Core

      ''' <summary>
      ''' Groups the four settings sections. Each section is always created, so callers can read
      ''' Connection, Page, Printer and Window without null checks; only their property values vary.
      ''' </summary>
      Public Class EISCRViewSettings

         ''' <summary>
         ''' Only one option, FromRPT, which defaults to False and is set from the FromRPT attribute
         ''' or the legacy ?ConnectionFrom directive.
         ''' </summary>
         Public Class ConnectionSettings

            Private mFromRPT As Boolean = False
            Friend Sub New()
               ' Do nothing so we can specify defaults
            End Sub
            Friend Sub New(ByVal fromRpt As Boolean)
               mFromRPT = fromRpt
            End Sub
            Public Property FromRPT() As Boolean
               Get
                  Return mFromRPT
               End Get
               Friend Set(ByVal value As Boolean)
                  mFromRPT = value
               End Set
            End Property
            ''' <summary>
            ''' A Nothing node, which comes from a missing Connection element, keeps the default of
            ''' False.
            ''' </summary>
            Friend Sub New(ByVal connNode As XmlNode)
               ' Define all defaults
               If (connNode IsNot Nothing) Then

                  ' FromRPT
                  Dim fromRptNode As XmlNode = connNode.SelectSingleNode("@FromRPT")
                  ' YesNoBoolean.TryParse writes straight into the field. A value it cannot parse
                  ' aborts the load rather than falling back to the default.
                  If (fromRptNode IsNot Nothing AndAlso Not YesNoBoolean.TryParse(fromRptNode.Value, mFromRPT)) Then
                     Throw New InvalidSettingException("Connection", "FromRPT", fromRptNode.Value)
                  End If
               End If
            End Sub
         End Class

         Public Class PageSettings

            Public Enum PaperOrientation As Byte
               ReportDefault = 0
               Portrait = 1
               Landscape = 2
               PrinterDefault = 3
            End Enum

            Private mOrientation As PaperOrientation = PaperOrientation.ReportDefault
            Friend Sub New()
               ' Do nothing so we can specify defaults
            End Sub

            Friend Sub New(ByVal orientation As PaperOrientation)
               mOrientation = orientation
            End Sub

            ''' <summary>
            ''' A missing Page element or Orientation attribute leaves ReportDefault in place.
            ''' </summary>
            Friend Sub New(ByVal pageNode As XmlNode)
               ' Define all defaults
               If (pageNode IsNot Nothing) Then

                  ' Orientation
                  Dim orientationNode As XmlNode = pageNode.SelectSingleNode("@Orientation")
                  If (orientationNode IsNot Nothing) Then
                     ' Enum.IsDefined with a string matches member names only, with case.
                     ' "Landscape" is accepted, but "landscape" or "2" throws, so Enum.Parse on
                     ' the next line cannot fail.
                     If (Not [Enum].IsDefined(GetType(PaperOrientation), orientationNode.Value)) Then
                        Throw New InvalidSettingException("Page", "Orientation", orientationNode.Value)
                     End If
                     mOrientation = DirectCast([Enum].Parse(GetType(PaperOrientation), orientationNode.Value), PaperOrientation)
                  End If
               End If
            End Sub

            Public Property Orientation() As PaperOrientation
               Get
                  Return mOrientation
               End Get
               Friend Set(ByVal value As PaperOrientation)
                  mOrientation = value
               End Set
            End Property
         End Class

         Public Class PrinterSettings

            Public Enum ForceMode As Byte
               No = 0
               Attempt = 1
               Require = 2
            End Enum

            ''' <summary>
            ''' Stays Nothing when no Printer element exists. Once the element is present, Name is
            ''' required.
            ''' </summary>
            Private mName As String = Nothing
            Private mForce As ForceMode = ForceMode.No
            Friend Sub New()
               ' Do nothing so we can specify defaults
            End Sub
            Friend Sub New(ByVal name As String, ByVal force As ForceMode)
               mName = name
               mForce = force
            End Sub

            Public Property Name() As String
               Get
                  Return mName
               End Get
               Friend Set(ByVal value As String)
                  mName = value
               End Set
            End Property
            Public Property Force() As ForceMode
               Get
                  Return mForce
               End Get
               Friend Set(ByVal value As ForceMode)
                  mForce = value
               End Set
            End Property
            ''' <summary>
            ''' Name is mandatory once a Printer element exists. Force is optional, defaults to No
            ''' and must be an exact ForceMode name such as "Attempt".
            ''' </summary>
            Friend Sub New(ByVal printerNode As XmlNode)
               ' Define all defaults
               If (printerNode IsNot Nothing) Then

                  ' Name
                  Dim val As XmlNode = printerNode.SelectSingleNode("@Name")
                  If (val Is Nothing) Then Throw New InvalidSettingException("Printer", "Name", "<Missing>")
                  mName = val.Value

                  ' Force
                  val = printerNode.SelectSingleNode("@Force")
                  If (val IsNot Nothing) Then
                     If (Not [Enum].IsDefined(GetType(ForceMode), val.Value)) Then Throw New InvalidSettingException("Printer", "Force", val.Value)
                     mForce = DirectCast([Enum].Parse(GetType(ForceMode), val.Value), ForceMode)
                  End If
               End If
            End Sub
         End Class

         ''' <summary>
         ''' Field defaults are no drill-down, refresh allowed, prompt at startup and refresh, group
         ''' tree hidden, preview on, Normal window and Default zoom. A missing attribute keeps
         ''' these.
         ''' </summary>
         Public Class WindowSettings
            <Serializable()>
            Public Enum ParameterPromptMode As Byte
               StartupOnly = 1
               StartupAndRefresh = 3
            End Enum

            <Serializable()>
            Public Enum GroupTreeMode As Byte
               Disabled = 0
               Hidden = 1
               Shown = 2
            End Enum

            <Serializable()>
            Public Enum ZoomLevel As UShort
               ''' <summary>
               ''' 0xFFFF is the largest UShort, well above the 25 to 400 range accepted for numeric
               ''' zooms, so it cannot collide with a percentage. Named values and raw percentages
               ''' share this one enum.
               ''' </summary>
               [Default] = &HFFFFUS
               PageWidth = 1
               FullPage = 2
               Normal = 100
            End Enum

            Private mAllowDrilldown As Boolean = False
            Private mAllowRefresh As Boolean = True
            Private mParameterPrompt As ParameterPromptMode = ParameterPromptMode.StartupAndRefresh
            Private mGroupTree As GroupTreeMode = GroupTreeMode.Hidden
            Private mPreview As Boolean = True
            Private mState As FormWindowState = FormWindowState.Normal
            Private mZoom As ZoomLevel = ZoomLevel.Default

            Friend Sub New()
               ' Do nothing so we can specify defaults
            End Sub

            ''' <summary>
            ''' Rejects Minimized, the same rule that the XML constructor and the State setter
            ''' enforce.
            ''' </summary>
            Friend Sub New(ByVal preview As Boolean, ByVal state As FormWindowState, ByVal zoom As ZoomLevel)

               If (state = System.Windows.Forms.FormWindowState.Minimized) Then Throw New ArgumentOutOfRangeException("state")

               mPreview = preview
               mState = state
               mZoom = zoom
            End Sub

            Friend Sub New(windowNode As XmlNode)
               ' Define all defaults
               If (windowNode IsNot Nothing) Then

                  ' State
                  Dim val As XmlNode = windowNode.SelectSingleNode("@State")
                  ' Only FormWindowState member names are accepted, with exact case, so
                  ' "Maximized" or "Normal" passes here.
                  If (val IsNot Nothing) Then
                     ' Minimized causes the form to be invisible, so never allow that
                     If (val.Value = "Minimized" OrElse Not [Enum].IsDefined(GetType(FormWindowState), val.Value)) Then Throw New InvalidSettingException("Window", "State", val.Value)
                     mState = DirectCast([Enum].Parse(GetType(FormWindowState), val.Value), FormWindowState)
                  End If

                  ' GroupTree
                  val = windowNode.SelectSingleNode("@GroupTree")
                  If (val IsNot Nothing) Then
                     If (Not [Enum].IsDefined(GetType(GroupTreeMode), val.Value)) Then Throw New InvalidSettingException("Window", "GroupTree", val.Value)
                     mGroupTree = DirectCast([Enum].Parse(GetType(GroupTreeMode), val.Value), GroupTreeMode)
                  End If

                  ' Zoom
                  val = windowNode.SelectSingleNode("@Zoom")
                  ' Trace for "75%": the "%" is stripped to give "75", which is not a member name,
                  ' so UInt16.TryParse yields 75. That is inside 25 to 400, so the zoom becomes
                  ' ZoomLevel 75. "10" or "abc" throws. The error reports the attribute text
                  ' before stripping.
                  If (val IsNot Nothing) Then
                     Dim strValue As String = val.Value
                     Dim intValue As UInt16 = &HFFFFUS

                     ' Strip a trailing "%" so that it makes sense even if the URL has an unencoded "%", which it shouldn't of course
                     If strValue.EndsWith("%") Then strValue = strValue.Substring(0, strValue.Length - 1)

                     ' Names such as "PageWidth", "FullPage", "Normal" or "Default" take this
                     ' branch. The numbers 1 and 2 cannot reach PageWidth or FullPage, because the
                     ' numeric branch needs at least 25.
                     If ([Enum].IsDefined(GetType(ZoomLevel), strValue)) Then
                        mZoom = DirectCast([Enum].Parse(GetType(ZoomLevel), strValue), ZoomLevel)

                     ElseIf UInt16.TryParse(strValue, intValue) Then
                        ' A numeric 100 lands on the same value as Normal. Any other in-range
                        ' number is stored as an unnamed ZoomLevel value.
                        If (intValue >= 25 AndAlso intValue <= 400) Then
                           mZoom = CType(intValue, ZoomLevel)
                        Else
                           Throw New InvalidSettingException("Window", "Zoom", val.Value)
                        End If
                     Else
                        Throw New InvalidSettingException("Window", "Zoom", val.Value)
                     End If
                  End If

                  ' Preview
                  val = windowNode.SelectSingleNode("@Preview")
                  ' The three Boolean attributes use the same yes/no parser and write directly
                  ' into their fields. Any attribute that fails to parse aborts the load.
                  If (val IsNot Nothing AndAlso Not YesNoBoolean.TryParse(val.Value, mPreview)) Then Throw New InvalidSettingException("Window", "Preview", val.Value)

                  ' AllowDrillDown
                  val = windowNode.SelectSingleNode("@AllowDrillDown")
                  If (val IsNot Nothing AndAlso Not YesNoBoolean.TryParse(val.Value, mAllowDrilldown)) Then Throw New InvalidSettingException("Window", "AllowDrillDown", val.Value)

                  ' AllowRefresh
                  val = windowNode.SelectSingleNode("@AllowRefresh")
                  If (val IsNot Nothing AndAlso Not YesNoBoolean.TryParse(val.Value, mAllowRefresh)) Then Throw New InvalidSettingException("Window", "AllowRefresh", val.Value)

                  ' ParameterPrompt
                  val = windowNode.SelectSingleNode("@ParameterPrompt")
                  If (val IsNot Nothing) Then
                     ' Must be "StartupOnly" or "StartupAndRefresh" by name. The numbers 1 and 3
                     ' are refused by the name-only check.
                     If (Not [Enum].IsDefined(GetType(ParameterPromptMode), val.Value)) Then Throw New InvalidSettingException("Window", "ParameterPrompt", val.Value)
                     mParameterPrompt = DirectCast([Enum].Parse(GetType(ParameterPromptMode), val.Value), ParameterPromptMode)
                  End If
               End If
            End Sub

            Public Property AllowDrillDown() As Boolean
               Get
                  Return mAllowDrilldown
               End Get
               Friend Set(ByVal value As Boolean)
                  mAllowDrilldown = value
               End Set
            End Property

            Public Property AllowRefresh() As Boolean
               Get
                  Return mAllowRefresh
               End Get
               Friend Set(ByVal value As Boolean)
                  mAllowRefresh = value
               End Set
            End Property

            Public Property GroupTree() As GroupTreeMode
               Get
                  Return mGroupTree
               End Get
               Set(ByVal value As GroupTreeMode)
                  mGroupTree = value
               End Set
            End Property

            Public Property ParameterPrompt() As ParameterPromptMode
               Get
                  Return mParameterPrompt
               End Get
               Friend Set(ByVal value As ParameterPromptMode)
                  mParameterPrompt = value
               End Set
            End Property

            Public Property Preview() As Boolean
               Get
                  Return mPreview
               End Get
               Friend Set(ByVal value As Boolean)
                  mPreview = value
               End Set
            End Property

            Public Property State() As FormWindowState
               Get
                  Return mState
               End Get
               Friend Set(ByVal value As FormWindowState)
                  ' Guards the same Minimized rule for code that sets State after construction,
                  ' such as the legacy ?WindowState directive.
                  If (value = System.Windows.Forms.FormWindowState.Minimized) Then Throw New ArgumentOutOfRangeException("state")
                  mState = value
               End Set
            End Property

            Public Property Zoom() As ZoomLevel
               Get
                  Return mZoom
               End Get
               Friend Set(ByVal value As ZoomLevel)
                  mZoom = value
               End Set
            End Property
         End Class

         Public ReadOnly Connection As ConnectionSettings
         Public ReadOnly Page As PageSettings
         Public ReadOnly Printer As PrinterSettings
         Public ReadOnly Window As WindowSettings

         ''' <summary>
         ''' Used when the control file has no Settings element and by the legacy constructor, which
         ''' then edits the sections in place.
         ''' </summary>
         Friend Sub New()
            Connection = New ConnectionSettings()
            Page = New PageSettings()
            Printer = New PrinterSettings()
            Window = New WindowSettings()
         End Sub

         ''' <summary>
         ''' settingsNode must not be Nothing. A missing child element gives Nothing to the section
         ''' constructor, which then keeps that section's defaults.
         ''' </summary>
         Friend Sub New(ByVal settingsNode As XmlNode)
            Connection = New ConnectionSettings(settingsNode.SelectSingleNode("Connection"))
            Page = New PageSettings(settingsNode.SelectSingleNode("Page"))
            Printer = New PrinterSettings(settingsNode.SelectSingleNode("Printer"))
            Window = New WindowSettings(settingsNode.SelectSingleNode("Window"))
         End Sub
      End Class

      Public Class EISCRViewReport
         ''' <summary>
         ''' A read-mostly wrapper over a dictionary. Outside the assembly it can be queried and
         ''' enumerated, while adding and removing stay Friend.
         ''' </summary>
         Public Class ParameterDictionary
            Implements System.Collections.Generic.IEnumerable(Of KeyValuePair(Of String, ParsedString))
            Private theDictionary As Dictionary(Of String, ParsedString)
            Private Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of KeyValuePair(Of String, ParsedString)) Implements System.Collections.Generic.IEnumerable(Of KeyValuePair(Of String, ParsedString)).GetEnumerator
               Return theDictionary.GetEnumerator()
            End Function
            Private Function IEnumerable_GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
               Return theDictionary.GetEnumerator()
            End Function
            ''' <summary>
            ''' Assigns through the indexer, so a repeated name replaces the earlier value instead
            ''' of throwing. For example, "Year" then "YEAR" leaves one entry with the second value.
            ''' </summary>
            Friend Sub Add(key As String, value As ParsedString)
               theDictionary.Item(key) = value
            End Sub
            Friend Sub Clear()
               theDictionary.Clear()
            End Sub
            Public Function Contains(key As String) As Boolean
               Return theDictionary.ContainsKey(key)
            End Function
            Friend Function Remove(key As String) As Boolean
               Return theDictionary.Remove(key)
            End Function
            Public Function TryGetValue(key As String, ByRef value As ParsedString) As Boolean
               Return theDictionary.TryGetValue(key, value)
            End Function
            Public ReadOnly Property Count As Integer
               Get
                  Return theDictionary.Count
               End Get
            End Property
            Default Public ReadOnly Property Item(ByVal key As String) As ParsedString
               Get
                  Return theDictionary(key)
               End Get
            End Property
            Friend Sub New()
               ' Keys compare case-insensitively under the invariant culture, which is why
               ' Contains("year") finds "Year".
               theDictionary = New Dictionary(Of String, ParsedString)(StringComparer.InvariantCultureIgnoreCase)
            End Sub
         End Class

#Region "Report Public Properties"
         Public ReadOnly FilePath As String
         ''' <summary>
         ''' Created at field initialisation, so it is empty but never Nothing, even when no
         ''' parameters are given.
         ''' </summary>
         Public ReadOnly Parameters As EISCRViewReport.ParameterDictionary = New EISCRViewReport.ParameterDictionary()
#End Region
#Region "Report private methods"
         ''' <summary>
         ''' Publishes the report path as ParsedString variables so that parameter values and other
         ''' strings can refer to ${Report::...}. Nothing happens for a null or empty FilePath.
         ''' </summary>
         Private Sub SetReportVariables()
            Dim fullPath As String = Me.FilePath
            If (Not String.IsNullOrEmpty(fullPath)) Then
               ' RawPath is set before anything can throw. If GetFullPath or the later calls fail
               ' on a malformed path, the exception is swallowed and FullPath, Directory or
               ' FileName may stay unset or keep values from an earlier report.
               Try
                  ParsedString.Variable("Report::RawPath") = fullPath
                  fullPath = IO.Path.GetFullPath(fullPath)
                  ParsedString.Variable("Report::FullPath") = fullPath
                  ParsedString.Variable("Report::Directory") = IO.Path.GetDirectoryName(fullPath)
                  ParsedString.Variable("Report::FileName") = IO.Path.GetFileName(fullPath)
               Catch ex As Exception
               End Try
               ' Always set for a non-empty path. After a failure inside the Try block it holds
               ' the raw path, otherwise the full path.
               ParsedString.Variable("Report::Path") = fullPath
            End If
         End Sub
#End Region
#Region "Report constructors"
         Friend Sub New()
            Me.FilePath = Nothing
            SetReportVariables()
         End Sub

         ''' <summary>
         ''' rptFilePath must not be Nothing. Surrounding double quotes are trimmed before
         ''' resolving, so "\"r.rpt\"" becomes the absolute path of r.rpt under the current
         ''' directory. Unlike the Try in SetReportVariables, a GetFullPath failure here propagates.
         ''' </summary>
         Friend Sub New(ByVal rptFilePath As String)
            Me.FilePath = IO.Path.GetFullPath(rptFilePath.Trim(""""c))
            SetReportVariables()
         End Sub

         ''' <summary>
         ''' A missing Report element aborts with its own message, and a missing FilePath attribute
         ''' aborts as an invalid setting.
         ''' </summary>
         Friend Sub New(ByVal reportNode As XmlNode)
            If (reportNode Is Nothing) Then Throw New AbortWithMessageException("The control file is missing the required Report element.", "Missing Element", MessageBoxIcon.Error)

            Dim val As XmlNode = reportNode.SelectSingleNode("@FilePath")
            If (val Is Nothing) Then Throw New InvalidSettingException("Report", "FilePath", "<Missing>")
            ' The attribute text is stored unchanged. Unlike the string constructor, it is neither
            ' trimmed nor made absolute, so only the Report::FullPath variable holds the resolved
            ' form.
            Me.FilePath = val.Value
            SetReportVariables()

            ' Each Parameters/Parameter child needs both Name and Value. The value is wrapped
            ' unexpanded, so ${...} variables are substituted only when the ParsedString is
            ' converted to text.
            For Each param As XmlNode In reportNode.SelectNodes("Parameters/Parameter")
               val = param.SelectSingleNode("@Name")
               If (val Is Nothing) Then Throw New InvalidSettingException("Parameter", "Name", "<Missing>")
               Dim pName As String = val.Value

               val = param.SelectSingleNode("@Value")
               If (val Is Nothing) Then Throw New InvalidSettingException("Parameter", "Value", "<Missing>")

               Me.Parameters.Add(pName, New ParsedString(val.Value))
            Next
         End Sub
#End Region    ' Report stuff
      End Class

      ' Public properties
      Public ReadOnly Report As EISCRViewReport
      Public ReadOnly Settings As EISCRViewSettings
      ''' <summary>
      ''' Holds the AltSettings Update attribute. When it is non-empty, Report and Settings are
      ''' Nothing, so callers must check it first.
      ''' </summary>
      Public ReadOnly AltSettings As String
      ''' <summary>
      ''' Builds the user-facing message from the section, setting and value. Missing required
      ''' attributes pass "&lt;Missing&gt;" as the value.
      ''' </summary>
      Public Class InvalidSettingException
         Inherits AbortWithMessageException

         Public ReadOnly Section As String
         Public ReadOnly Setting As String
         Public ReadOnly Value As String

         Public Sub New(ByVal badSection As String, ByVal badSetting As String, ByVal badValue As String)
            MyBase.New("The control file specified an invalid value for a setting." & Environment.NewLine & Environment.NewLine &
                       """" & badValue & """ is not a valid value for the """ & badSetting & """ setting in the """ & badSection & """ section.",
                       "Invalid Setting", MessageBoxIcon.Error)
            Me.Section = badSection
            Me.Setting = badSetting
            Me.Value = badValue
         End Sub
      End Class

      ''' <summary>
      ''' mModuleId and mModuleNode come from Core after MyBase.New(fileInfo). The module must be
      ''' exactly "EISCRView", compared with case, before anything else is read.
      ''' </summary>
      Public Sub New(ByVal fileInfo As FileInfo, ByVal crystalVersion As Decimal)
         MyBase.New(fileInfo)

         ' Confirm Module is EISCRView
         If (mModuleId <> "EISCRView") Then Throw New AbortWithMessageException("The control file appears to be for a different program." & Environment.NewLine & Environment.NewLine & "The unrecognized Module code was: " & mModuleId & Environment.NewLine & Environment.NewLine & "Please contact support if this problem persists.", "Crystal Reports - Unrecognized Module", MessageBoxIcon.Error)

         ' The requirement passes when MinCRVer is absent, or when it parses as a Decimal no
         ' larger than crystalVersion. For example, with crystalVersion 13, "12.5" passes, while
         ' "13.5" or unparseable text aborts.
         Dim node As XmlNode = mModuleNode.SelectSingleNode("@MinCRVer")
         Dim requiredVersion As Decimal = Decimal.MaxValue
         If (node Is Nothing OrElse (Decimal.TryParse(node.Value, requiredVersion) AndAlso requiredVersion <= crystalVersion)) Then
         Else
            Throw New AbortWithMessageException("The control file has requested a newer version of Crystal Reports than this program supports." & Environment.NewLine & Environment.NewLine & "Please contact support for more information.", "Crystal Reports - Requested Newer Version", MessageBoxIcon.Error)
         End If

         ' The two branches exclude each other. An AltSettings/@Update attribute makes AltSettings
         ' the only output. Otherwise a Report element is required and Settings falls back to
         ' defaults.
         node = mModuleNode.SelectSingleNode("AltSettings/@Update")
         If (node IsNot Nothing) Then
            Me.AltSettings = node.Value
            Me.Report = Nothing
            Me.Settings = Nothing
         Else
            Me.AltSettings = String.Empty
            Me.Report = New EISCRViewReport(mModuleNode.SelectSingleNode("Report"))
            ' A missing Settings element leaves every section at its defaults.
            node = mModuleNode.SelectSingleNode("Settings")
            Me.Settings = If(node Is Nothing, New EISCRViewSettings(), New EISCRViewSettings(node))
         End If
      End Sub

      ' "Legacy" entry point
      Public Sub New(ByVal legacyArgV As ReadOnlyCollection(Of String))
         ' With no arguments it returns early, leaving Report, Settings and AltSettings as
         ' Nothing. Otherwise the first argument is always the report path and every argument,
         ' including the first, is scanned for directives.
         MyBase.New("EISCRView")

         ' mModuleNode remains Nothing as we don't have a control file
         If (legacyArgV Is Nothing) Then Throw New ArgumentNullException("legacyArgV")

         ' If no arguments, return now
         If (legacyArgV.Count = 0) Then Return

         ' Don't allow use of alternate XML control file (e.g. ?Settings etc)
         Me.AltSettings = String.Empty

         ' Always interpret first legacy argument as filepath to report
         Me.Report = New EISCRViewReport(legacyArgV(0))
         ' Starts from the same defaults as a control file without a Settings element. Later
         ' directives overwrite single properties, and a repeated directive takes the last value.
         Me.Settings = New EISCRViewSettings

         ' Loop through the arguments, looking for known directives
         For Each argument As String In legacyArgV
            ' Arguments without a leading "?" are ignored here, so the report path is treated as a
            ' directive only if it starts with "?".
            If (argument IsNot Nothing AndAlso argument.StartsWith("?")) Then
               ' After the first "?" is dropped, the text splits at the first "=" only.
               ' "??Zoom=75%" gives ["?Zoom", "75%"], and "?Name=a=b" gives ["Name", "a=b"].
               Dim legacyArg As String() = argument.Substring(1).Split("=".ToCharArray(), 2, StringSplitOptions.None)

               ' First, handle "old style" directives, which only have a leading "?"
               If (legacyArg(0).StartsWith("?")) Then
                  ' A second "?" marks a viewer directive. All directive names compare under the
                  ' current culture ignoring case, and the ?CC and ?Quiet arguments are consumed
                  ' without effect.
                  If (legacyArg(0).Equals("?CC", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' Skip Enterprise Tracking cookies
                     Continue For
                  ElseIf (legacyArg(0).Equals("?Quiet", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' Skip quiet directive
                     Continue For
                  ElseIf (legacyArg(0).Equals("?DrillDown", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' Drill-down is enabled only by "=On". A bare "??DrillDown" or any other
                     ' value turns it off.
                     Me.Settings.Window.AllowDrillDown = (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("On", StringComparison.CurrentCultureIgnoreCase))
                  ElseIf (legacyArg(0).Equals("?GroupTree", StringComparison.CurrentCultureIgnoreCase)) Then
                     If (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Show", StringComparison.CurrentCultureIgnoreCase)) Then
                        ' "Show" gives Shown and "Off" gives Disabled. A missing or other value
                        ' gives Hidden.
                        Me.Settings.Window.GroupTree = EISCRViewSettings.WindowSettings.GroupTreeMode.Shown
                     ElseIf (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Off", StringComparison.CurrentCultureIgnoreCase)) Then
                        Me.Settings.Window.GroupTree = EISCRViewSettings.WindowSettings.GroupTreeMode.Disabled
                     Else
                        Me.Settings.Window.GroupTree = EISCRViewSettings.WindowSettings.GroupTreeMode.Hidden
                     End If
                  ElseIf (legacyArg(0).Equals("?Refresh", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' Default is "On"
                     Me.Settings.Window.AllowRefresh = (legacyArg.Length < 2 OrElse Not legacyArg(1).Equals("Off", StringComparison.CurrentCultureIgnoreCase))
                  ElseIf (legacyArg(0).Equals("?ParamPrompt", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' Default is "Startup+Refresh"
                     If (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Once", StringComparison.CurrentCultureIgnoreCase)) Then
                        ' Only "Once" selects StartupOnly. Every other form keeps startup and
                        ' refresh prompting.
                        Me.Settings.Window.ParameterPrompt = EISCRViewSettings.WindowSettings.ParameterPromptMode.StartupOnly
                     Else
                        Me.Settings.Window.ParameterPrompt = EISCRViewSettings.WindowSettings.ParameterPromptMode.StartupAndRefresh
                     End If
                  ElseIf (legacyArg(0).Equals("?PageOrientation", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' This is a new setting in this version
                     If (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Portrait", StringComparison.CurrentCultureIgnoreCase)) Then
                        ' Unlike the other directives, a missing or unknown orientation aborts
                        ' instead of falling back, and ReportDefault and PrinterDefault cannot be
                        ' chosen this way.
                        Me.Settings.Page.Orientation = EISCRViewSettings.PageSettings.PaperOrientation.Portrait
                     ElseIf (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Landscape", StringComparison.CurrentCultureIgnoreCase)) Then
                        Me.Settings.Page.Orientation = EISCRViewSettings.PageSettings.PaperOrientation.Landscape
                     Else
                        Throw New AbortWithMessageException("Unrecognized page orientation """ & If(legacyArg.Length > 1, legacyArg(1), String.Empty) & """. Should be ""Portrait"" or ""Landscape"".", "Crystal Reports", MessageBoxIcon.Exclamation)
                     End If
                  ElseIf (legacyArg(0).Equals("?Zoom", StringComparison.CurrentCultureIgnoreCase)) Then
                     If (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Width", StringComparison.CurrentCultureIgnoreCase)) Then
                        ' "Width" and "Page" map to the named levels. Any other value has trailing
                        ' "%" characters trimmed and is read as an unsigned 16-bit number, so
                        ' "??Zoom=150%" stores ZoomLevel 150.
                        Me.Settings.Window.Zoom = EISCRViewSettings.WindowSettings.ZoomLevel.PageWidth
                     ElseIf (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Page", StringComparison.CurrentCultureIgnoreCase)) Then
                        Me.Settings.Window.Zoom = EISCRViewSettings.WindowSettings.ZoomLevel.FullPage
                     ElseIf (legacyArg.Length > 1) Then
                        Dim intValue As UInt16 = &HFFFFUS
                        legacyArg(1) = legacyArg(1).TrimEnd("%"c)
                        ' No range test is applied on this path. Text that does not parse as a
                        ' UInt16, such as "big" or "-5", aborts.
                        If (UInt16.TryParse(legacyArg(1), intValue)) Then
                           Me.Settings.Window.Zoom = CType(intValue, EISCRViewSettings.WindowSettings.ZoomLevel)
                        Else
                           Throw New AbortWithMessageException("Cannot zoom to """ & legacyArg(1) & "%"". Zoom should generally be between 25% and 400%.", "Crystal Reports", MessageBoxIcon.Exclamation)
                        End If
                     Else
                        Throw New AbortWithMessageException("No valid zoom specified. Zoom should generally be between 25% and 400%.", "Crystal Reports", MessageBoxIcon.Exclamation)
                     End If
                  ElseIf (legacyArg(0).Equals("?WindowState", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' This is a new setting in this version
                     If (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Maximized", StringComparison.CurrentCultureIgnoreCase)) Then
                        ' Only Maximized or Normal can result, so the setter's Minimized guard is
                        ' never reached from here.
                        Me.Settings.Window.State = Windows.Forms.FormWindowState.Maximized
                     Else
                        Me.Settings.Window.State = Windows.Forms.FormWindowState.Normal
                     End If

                  ElseIf (legacyArg(0).Equals("?ConnectionFrom", StringComparison.CurrentCultureIgnoreCase)) Then
                     ' FromRPT becomes True only for "=Report". A bare directive or any other
                     ' value sets it to False.
                     Me.Settings.Connection.FromRPT = (legacyArg.Length > 1 AndAlso legacyArg(1).Equals("Report", StringComparison.CurrentCultureIgnoreCase))
                  Else
                     ' Any other double-"?" name aborts the run and reports the name, with its
                     ' remaining leading "?", for example "?Foo".
                     Throw New AbortWithMessageException("Unrecognized option """ & legacyArg(0) & """.", "Crystal Reports", MessageBoxIcon.Exclamation)
                  End If
               ElseIf (legacyArg.Length > 1 AndAlso legacyArg(0).Length > 0 AndAlso legacyArg(1).Length > 1) Then
                  ' The value's first character is dropped: "?Year=s2020" adds parameter "Year"
                  ' with raw value "2020". A repeated name replaces the earlier entry.
                  Me.Report.Parameters.Add(legacyArg(0), New ParsedString(legacyArg(1).Substring(1)))
               ElseIf (legacyArg(0).Length > 0) Then
                  ' Reached for a bare name such as "?Year" or a one-character value such as
                  ' "?Year=s". It stores a Nothing value, so consumers of Parameters must allow
                  ' for null entries.
                  Me.Report.Parameters.Add(legacyArg(0), Nothing)
               End If
            End If
         Next
      End Sub
   End Class
End Namespace
