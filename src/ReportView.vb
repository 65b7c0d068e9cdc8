' Shows one Crystal Reports document described by the application's control file. The constructor
' loads the report, applies connection settings and parameters, then sets the caption, size, paper
' orientation and viewer toolbar options, and stores the starting zoom. The report is attached to
' the viewer only when the form is shown, which also sets the process exit code: -2 when loading
' stopped on a bad parameter, 0 otherwise. Viewer errors carrying one database COM error code are
' shown as a connection message and are logged in debug mode.
Imports CrystalDecisions.CrystalReports.Engine
Imports EISCR2011Viewer.velreRix.EISApp.ControlFile
Imports EISCR2011Viewer.velreRix.EISApp.ControlFile.EISCRView

Public Class ReportView
    Private rptdoc As ReportDocument
    ''' <summary>
    ''' This zoom comes from the window settings, or from the registry default when those say
    ''' Default.
    ''' </summary>
    Private initialZoom As UInt16

    Public Sub New()
        InitializeComponent()
        Initialize(My.Application.appControlFile)
    End Sub

    Private Sub Initialize(ByVal controlFile As EISCRView, Optional ByVal rptTitle As String = Nothing, Optional ByVal appTitle As String = Nothing)
        Dim report As EISCRViewReport = controlFile.Report

        rptdoc = New ReportDocument
        ' Connections are reconfigured only when the report has any and the control file's
        ' Connection.FromRPT setting is False.
        rptdoc.Load(report.FilePath, CrystalDecisions.Shared.OpenReportMethod.OpenReportByTempCopy)
        If rptdoc.DataSourceConnections.Count > 0 AndAlso Not controlFile.Settings.Connection.FromRPT Then
            My.Application.ConfigureReportConnections(rptdoc)
        End If

        For Each pair As KeyValuePair(Of String, velreRix.EISApp.ParsedString) In report.Parameters
            Dim pf As CrystalDecisions.Shared.ParameterField = rptdoc.ParameterFields(pair.Key)

            Try
                ' Values are passed upper-cased, and a Nothing field or value is skipped.
                If pf IsNot Nothing AndAlso pair.Value IsNot Nothing Then pf.CurrentValues.AddValue(pair.Value.ToString.ToUpper)
            Catch ex As Runtime.InteropServices.COMException When ex.ErrorCode = -2147213303
                My.Application.ShowMessage( _
                    String.Format("The report parameter {{?{0}}} is a {1}. The provided value ({2}) cannot be interpreted as a {1}.", pair.Key, [Enum].GetName(GetType(CrystalDecisions.Shared.ParameterValueKind), pf.ParameterValueType), pair.Value.ToString), _
                    "Crystal Reports - Error Interpreting Parameter", MessageBoxIcon.Error)
                rptdoc.Close()
                rptdoc = Nothing
                Exit Sub
            End Try
        Next
        report = Nothing


        ' With appTitle "App", report title "Sales" and connection info "srv", the caption is "App
        ' - Crystal Report - Sales [srv]". Without appTitle it starts at "Crystal Report - ".
        If appTitle IsNot Nothing Then appTitle &= " - " Else appTitle = ""
        If rptTitle Is Nothing Then rptTitle = rptdoc.SummaryInfo.ReportTitle

        Dim sConInfo As String = My.Application.ReportConnectionInfoString(rptdoc)
        If Not String.IsNullOrEmpty(sConInfo) Then rptTitle = String.Format("{0} [{1}]", rptTitle, sConInfo)
        Me.Text = appTitle & "Crystal Report - " & rptTitle

        ' Each dimension is three quarters of the current screen's working area, using integer
        ' division, so a width of 1920 gives 1440.
        Me.Width = Screen.FromControl(Me).WorkingArea.Width * 3 \ 4
        Me.Height = Screen.FromControl(Me).WorkingArea.Height * 3 \ 4
        Me.CenterToScreen()

        With controlFile.Settings
            Dim pageSettings = .Page
            Select Case pageSettings.Orientation
                ' ReportDefault leaves the orientation stored in the report unchanged.
                Case EISCRViewSettings.PageSettings.PaperOrientation.ReportDefault
                Case EISCRViewSettings.PageSettings.PaperOrientation.Portrait
                    rptdoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
                Case EISCRViewSettings.PageSettings.PaperOrientation.Landscape
                    rptdoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
                Case EISCRViewSettings.PageSettings.PaperOrientation.PrinterDefault
                    rptdoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.DefaultPaperOrientation
            End Select
            pageSettings = Nothing

            With .Window
                CRViewer.EnableDrillDown = .AllowDrillDown
                CRViewer.ShowRefreshButton = .AllowRefresh
                ' Parameter values are reused on refresh only in StartupOnly prompt mode, so the
                ' other modes prompt again.
                CRViewer.ReuseParameterValuesOnRefresh = (.ParameterPrompt = EISCRViewSettings.WindowSettings.ParameterPromptMode.StartupOnly)

                Dim bHasParams As Boolean = False
                For Each pf As CrystalDecisions.Shared.ParameterField In rptdoc.ParameterFields
                    ' A field counts as a prompting parameter when it is shown or editable on the
                    ' panel. The panel button also needs refresh allowed.
                    If (pf.ParameterFieldUsage2 And (CrystalDecisions.Shared.ParameterFieldUsage2.ShowOnPanel Or CrystalDecisions.Shared.ParameterFieldUsage2.EditableOnPanel)) <> 0 Then
                        bHasParams = True
                        Exit For
                    End If
                Next

                ' The And here works on Booleans, so the button appears only when both values are
                ' True.
                CRViewer.ShowParameterPanelButton = bHasParams And .AllowRefresh
                ' The group tree button is available unless the mode is Disabled, but the panel
                ' opens on the tree only in Shown mode.
                CRViewer.ShowGroupTreeButton = (.GroupTree <> EISCRViewSettings.WindowSettings.GroupTreeMode.Disabled)
                If .GroupTree = EISCRViewSettings.WindowSettings.GroupTreeMode.Shown Then
                    CRViewer.ToolPanelView = CrystalDecisions.Windows.Forms.ToolPanelViewType.GroupTree
                Else
                    CRViewer.ToolPanelView = CrystalDecisions.Windows.Forms.ToolPanelViewType.None
                End If

                Me.WindowState = .State
                Me.initialZoom = If(.Zoom = EISCRViewSettings.WindowSettings.ZoomLevel.Default, _
                                    My.RegSettings.DefaultZoom, .Zoom)
            End With
        End With

    End Sub

    Private Sub ReportView_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' A Nothing document here means Initialize stopped on a parameter error, so the form
        ' closes with exit code -2.
        If CRViewer.ReportSource Is Nothing Then
            If rptdoc Is Nothing Then
                Me.Close()
                Environment.ExitCode = -2
                Exit Sub
            Else
                CRViewer.ReportSource = rptdoc
                Environment.ExitCode = 0
                CRViewer.Zoom(Me.initialZoom)
            End If
        End If
    End Sub

    Private Sub CRViewer_Error(ByVal source As Object, ByVal e As CrystalDecisions.Windows.Forms.ExceptionEventArgs) Handles CRViewer.Error
        ' Only an InternalException wrapping a COM exception with this one error code is handled.
        ' Other errors leave Handled False and keep the viewer's own handling.
        If e.Exception IsNot Nothing AndAlso TypeOf e.Exception Is InternalException AndAlso _
              e.Exception.InnerException IsNot Nothing AndAlso TypeOf e.Exception.InnerException Is Runtime.InteropServices.COMException AndAlso _
              DirectCast(e.Exception.InnerException, Runtime.InteropServices.COMException).ErrorCode = -2147482892 Then
            e.Handled = True
            My.Application.ShowMessage( _
                String.Format("The Crystal Report was unable to connect to the database.{0}{0}Please contact support if this problem persists.", Environment.NewLine), _
                "Crystal Reports - No Connection", MessageBoxIcon.Error)

            ' In debug mode, the attribute pairs of the report's first data source connection are
            ' logged, and the trace is flushed so the entry is written at once.
            If My.RegSettings.Debug Then
                My.Application.Log.WriteEntry(My.Application.DebugPairs(rptdoc.DataSourceConnections(0).Attributes.Collection))
                My.Application.Log.TraceSource.Flush()
            End If
        End If
    End Sub
End Class
