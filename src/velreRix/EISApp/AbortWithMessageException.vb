' An exception that carries, besides its message, a title and a Windows Forms MessageBoxIcon
' severity, both fixed at construction and exposed read-only. Core throws it for the control-file
' faults it detects, choosing Exclamation or Hand per fault.
Imports System.Windows.Forms


Namespace velreRix.EISApp


    Public Class AbortWithMessageException
        Inherits Exception

#Region "Public Constructors"

        Public Sub New(
                ByVal message As String,
                ByVal title As String,
                Optional ByVal severity As MessageBoxIcon = MessageBoxIcon.Exclamation)
            ' The message goes to the base Exception, so Message returns it as given.
            MyBase.New(message)
            _title = title
            _severity = severity
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property Title() As String
            Get
                Return _title
            End Get
        End Property

        Public ReadOnly Property Severity() As MessageBoxIcon
            Get
                Return _severity
            End Get
        End Property

#End Region

#Region "Private Member Data"

        Private _title As String

        Private _severity As MessageBoxIcon

#End Region

    End Class


End Namespace
