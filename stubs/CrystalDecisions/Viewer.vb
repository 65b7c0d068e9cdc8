' Stand-in for the Crystal Reports runtime (CrystalDecisions.Windows.Forms): a control that renders no
' report. Its Text, which it paints, is plain text: the report title, each parameter's values, each
' connection's server and database, the zoom, the group tree and which buttons are on.
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.Windows.Forms

    Public Enum ToolPanelViewType
        None
        GroupTree
    End Enum

    Public Class ExceptionEventArgs
        Inherits EventArgs

        Public ReadOnly Property Exception As Exception
        Public Property Handled As Boolean

        Public Sub New(exception As Exception)
            Me.Exception = exception
        End Sub
    End Class

    Public Class CrystalReportViewer
        Inherits Global.System.Windows.Forms.UserControl

        Private mReportSource As Object
        Private mZoom As Integer = 100

        Public Event [Error](source As Object, e As ExceptionEventArgs)

        Public Property ActiveViewIndex As Integer
        Public Property EnableDrillDown As Boolean = True
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowRefreshButton As Boolean = True
        Public Property ShowParameterPanelButton As Boolean = True
        Public Property ShowGroupTreeButton As Boolean = True
        Public Property ReuseParameterValuesOnRefresh As Boolean
        Public Property ToolPanelView As ToolPanelViewType = ToolPanelViewType.GroupTree

        ''' <summary>A report given here reads its data at once; a failure raises Error, and is shown when no handler sets Handled.</summary>
        Public Property ReportSource As Object
            Get
                Return mReportSource
            End Get
            Set(value As Object)
                mReportSource = value
                Dim report As ReportDocument = TryCast(value, ReportDocument)
                If report IsNot Nothing Then
                    Try
                        report.FetchData()
                    Catch ex As LogOnException
                        Dim args As New ExceptionEventArgs(New InternalException(ex.Message, ex.InnerException))
                        RaiseEvent [Error](Me, args)
                        If Not args.Handled Then Global.System.Windows.Forms.MessageBox.Show(args.Exception.Message, "Crystal Report Viewer")
                    End Try
                End If
                Invalidate()
            End Set
        End Property

        ''' <summary>1 is the page width, 2 the whole page, anything else a percentage.</summary>
        Public Sub Zoom(zoomLevel As Integer)
            mZoom = zoomLevel
            Invalidate()
        End Sub

        ''' <summary>
        ''' Setting Text does nothing here, and reading it always rebuilds the summary, unlike a
        ''' WinForms control, which gives back the text it was last set to.
        ''' </summary>
        Public Overrides Property Text As String
            Get
                Dim report As ReportDocument = TryCast(mReportSource, ReportDocument)
                If report Is Nothing Then Return "(no report)"
                Dim lines As New List(Of String) From {report.SummaryInfo.ReportTitle}
                For Each field As ParameterField In report.ParameterFields
                    lines.Add(field.Name & ": " & String.Join(", ", field.CurrentValues))
                Next
                For Each connection As ConnectionInfo In report.DataSourceConnections
                    lines.Add("Server: " & connection.ServerName & ", database: " & connection.DatabaseName)
                Next
                lines.Add("Zoom: " & If(mZoom = 1, "page width", If(mZoom = 2, "whole page", mZoom & "%")))
                lines.Add("Group tree: " & If(ToolPanelView = ToolPanelViewType.GroupTree, "shown", "hidden"))
                Dim buttons As New List(Of String)
                If ShowCloseButton Then buttons.Add("Close")
                If ShowRefreshButton Then buttons.Add("Refresh")
                If ShowParameterPanelButton Then buttons.Add("Parameters")
                If ShowGroupTreeButton Then buttons.Add("Group tree")
                If EnableDrillDown Then buttons.Add("Drill-down")
                lines.Add("Buttons: " & String.Join(", ", buttons))
                Return String.Join(Environment.NewLine, lines)
            End Get
            Set(value As String)
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As Global.System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.DrawString(Text, Font, Brushes.Black, 8, 8)
        End Sub
    End Class

End Namespace
