' Stand-in for the Crystal Reports runtime (CrystalDecisions.Shared): only the members that the viewer
' calls. Reports are plain XML files (see stubs/Sample.rpt), not the real binary format.
Imports System.Runtime.InteropServices

Namespace CrystalDecisions.Shared

    Public Enum OpenReportMethod
        ''' <summary>
        ''' The real enum also has OpenReportByDefault; only the temp-copy member exists in this
        ''' stub.
        ''' </summary>
        OpenReportByTempCopy
    End Enum

    Public Enum ConnectionInfoType
        SQL
        Other
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ParameterValueKind
        ''' <summary>
        ''' The real enum also has currency, time and date-time kinds, which this stub lacks, so a
        ''' report naming one of them fails in Enum.Parse during Load.
        ''' </summary>
        StringParameter
        NumberParameter
        DateParameter
        BooleanParameter
    End Enum

    ''' <summary>Bits 8 and 16 mark a parameter that prompts on the viewer's panel.</summary>
    <Flags()>
    Public Enum ParameterFieldUsage2
        Unknown = 0
        InUse = 1
        ShowOnPanel = 8
        EditableOnPanel = 16
    End Enum

    Public Class NameValuePair2
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Names compare without regard to case.</summary>
    Public Class NameValuePairs2
        Inherits List(Of NameValuePair2)

        Public Sub New()
        End Sub

        Public Sub New(pairs As NameValuePairs2)
            For Each pair As NameValuePair2 In pairs
                Add(New NameValuePair2(pair.Name, pair.Value))
            Next
        End Sub

        Private Function Entry(name As String) As NameValuePair2
            Return Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function ContainsKey(name As String) As Boolean
            Return Entry(name) IsNot Nothing
        End Function

        Public Function Lookup(name As String) As Object
            Dim pair As NameValuePair2 = Entry(name)
            Return If(pair Is Nothing, Nothing, pair.Value)
        End Function

        Public Sub [Set](name As String, value As Object)
            Dim pair As NameValuePair2 = Entry(name)
            If pair Is Nothing Then Add(New NameValuePair2(name, value)) Else pair.Value = value
        End Sub
    End Class

    Public Class DbConnectionAttributes
        Public ReadOnly Property Collection As New NameValuePairs2
    End Class

    Public Interface IConnectionInfo
        ReadOnly Property Type As ConnectionInfoType
        ReadOnly Property ServerName As String
        ReadOnly Property DatabaseName As String
        ReadOnly Property LogonProperties As NameValuePairs2
        ReadOnly Property Attributes As DbConnectionAttributes
        Sub SetConnection(server As String, database As String, user As String, password As String)
        Sub SetLogonProperties(properties As NameValuePairs2)
    End Interface

    Public Class ConnectionInfo
        Implements IConnectionInfo

        Public Property Type As ConnectionInfoType Implements IConnectionInfo.Type
        Public Property ServerName As String = "" Implements IConnectionInfo.ServerName
        Public Property DatabaseName As String = "" Implements IConnectionInfo.DatabaseName
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property LogonProperties As New NameValuePairs2 Implements IConnectionInfo.LogonProperties
        Public ReadOnly Property Attributes As New DbConnectionAttributes Implements IConnectionInfo.Attributes

        Public Sub SetConnection(server As String, database As String, user As String, password As String) Implements IConnectionInfo.SetConnection
            ServerName = server
            DatabaseName = database
            UserID = user
            Me.Password = password
        End Sub

        Public Sub SetLogonProperties(properties As NameValuePairs2) Implements IConnectionInfo.SetLogonProperties
            LogonProperties = New NameValuePairs2(properties)
        End Sub

        ''' <summary>The ODBC connection string: the "Connection String" property, else the DSN and database, with the user and password.</summary>
        Friend Function OdbcConnectionString() As String
            Dim builder As New System.Data.Odbc.OdbcConnectionStringBuilder(CStr(LogonProperties.Lookup("Connection String")))
            If builder.Count = 0 Then
                builder.Dsn = ServerName
                If DatabaseName <> "" Then builder("Database") = DatabaseName
            End If
            If UserID <> "" Then
                builder("Uid") = UserID
                builder("Pwd") = Password
            End If
            Return builder.ConnectionString
        End Function
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As ConnectionInfo
    End Class

    ''' <summary>Keeps a value only when the field's kind can take it, as the report engine does.</summary>
    Public Class ParameterValues
        Inherits List(Of Object)

        Private ReadOnly mKind As ParameterValueKind

        Friend Sub New(kind As ParameterValueKind)
            mKind = kind
        End Sub

        ''' <summary>
        ''' Values are kept here as plain Decimal, Date, Boolean or String objects, whereas the real
        ''' AddValue wraps each value in a ParameterDiscreteValue.
        ''' </summary>
        Public Sub AddValue(value As Object)
            Dim text As String = CStr(value)
            Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim number As Decimal, day As Date, flag As Boolean
            Select Case mKind
                Case ParameterValueKind.NumberParameter
                    If Decimal.TryParse(text, Globalization.NumberStyles.Float, invariant, number) Then Add(number) : Return
                Case ParameterValueKind.DateParameter
                    If Date.TryParse(text, invariant, Globalization.DateTimeStyles.None, day) Then Add(day) : Return
                Case ParameterValueKind.BooleanParameter
                    If Boolean.TryParse(text, flag) Then Add(flag) : Return
                Case Else
                    Add(text)
                    Return
            End Select
            Throw New COMException("The parameter value is not valid.", -2147213303)
        End Sub
    End Class

    Public Class ParameterField
        Public Property Name As String
        Public Property ReportName As String = ""
        Public Property ParameterValueType As ParameterValueKind
        Public Property ParameterFieldUsage2 As ParameterFieldUsage2
        Public ReadOnly Property CurrentValues As ParameterValues

        Friend Sub New(kind As ParameterValueKind)
            ParameterValueType = kind
            CurrentValues = New ParameterValues(kind)
        End Sub
    End Class

    ''' <summary>Looked up by name without regard to case; a name the report lacks gives Nothing.</summary>
    Public Class ParameterFields
        Inherits List(Of ParameterField)

        Default Public Overloads ReadOnly Property Item(name As String) As ParameterField
            Get
                Return Find(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

End Namespace
