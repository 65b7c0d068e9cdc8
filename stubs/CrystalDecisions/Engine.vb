' Stand-in for the Crystal Reports runtime (CrystalDecisions.CrystalReports.Engine): only the members that
' the viewer calls. It reads a report written as plain XML, opens its SQL connections over ODBC when
' the report needs its data, and "prints" by writing one line to standard output.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class LogOnException
        Inherits Exception

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class InternalException
        Inherits Exception

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class

    Public Class DataDefinition
        Public Property ParameterFields As ParameterFields
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property LogOnInfo As New TableLogOnInfo

        Public Sub ApplyLogOnInfo(logOnInfo As TableLogOnInfo)
            Me.LogOnInfo.ConnectionInfo = logOnInfo.ConnectionInfo
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class

    ''' <summary>A printer name that this machine lacks is refused, and the old name stays.</summary>
    Public Class PrintOptions
        ' Starts at the report's saved printer (ReportDocument.Load).
        Friend mPrinterName As String = ""

        Public Property PaperOrientation As PaperOrientation

        Public Property PrinterName As String
            Get
                Return mPrinterName
            End Get
            Set(value As String)
                For Each installed As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                    If String.Equals(installed, value, StringComparison.OrdinalIgnoreCase) Then
                        mPrinterName = value
                        Return
                    End If
                Next
                Throw New COMException("Invalid printer specified.", -2147483135)
            End Set
        End Property
    End Class

    Public Class ReportDocument
        Public ReadOnly Property SummaryInfo As New SummaryInfo
        Public ReadOnly Property ParameterFields As New ParameterFields
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataSourceConnections As New List(Of ConnectionInfo)
        Public ReadOnly Property PrintOptions As New PrintOptions

        ''' <summary>
        ''' openMethod is not used and the file is read where it lies, whereas the real engine given
        ''' OpenReportByTempCopy works on a temporary copy of the report.
        ''' </summary>
        Public Sub Load(filename As String, openMethod As OpenReportMethod)
            Dim doc As New XmlDocument()
            doc.Load(filename)
            Dim root As XmlElement = doc.DocumentElement
            SummaryInfo.ReportTitle = root.GetAttribute("Title")
            PrintOptions.mPrinterName = root.GetAttribute("Printer")
            For Each node As XmlElement In root.SelectNodes("Connection")
                Dim connection As New ConnectionInfo With {
                    .Type = [Enum].Parse(GetType(ConnectionInfoType), node.GetAttribute("Type")),
                    .ServerName = node.GetAttribute("Server"),
                    .DatabaseName = node.GetAttribute("Database")}
                If node.HasAttribute("ConnectionString") Then connection.LogonProperties.Set("Connection String", node.GetAttribute("ConnectionString"))
                For Each attribute As XmlAttribute In node.Attributes
                    connection.Attributes.Collection.Add(New NameValuePair2(attribute.Name, attribute.Value))
                Next
                DataSourceConnections.Add(connection)
            Next
            For Each node As XmlElement In root.SelectNodes("Table")
                Dim table As New Table With {.Name = node.GetAttribute("Name")}
                If DataSourceConnections.Count > 0 Then
                    table.LogOnInfo.ConnectionInfo = New ConnectionInfo With {.Type = DataSourceConnections(0).Type, .DatabaseName = DataSourceConnections(0).DatabaseName}
                Else
                    table.LogOnInfo.ConnectionInfo = New ConnectionInfo With {.Type = ConnectionInfoType.Other}
                End If
                Database.Tables.Add(table)
            Next
            For Each node As XmlElement In root.SelectNodes("Parameter")
                Dim field As New ParameterField([Enum].Parse(GetType(ParameterValueKind), node.GetAttribute("Type"))) With {
                    .Name = node.GetAttribute("Name"),
                    .ReportName = node.GetAttribute("Report")}
                If node.HasAttribute("Usage") Then field.ParameterFieldUsage2 = [Enum].Parse(GetType(ParameterFieldUsage2), node.GetAttribute("Usage"))
                ParameterFields.Add(field)
            Next
            DataDefinition.ParameterFields = ParameterFields
        End Sub

        ''' <summary>Releases the report; the stand-in keeps no temp copy or engine handle, so there is nothing to free.</summary>
        Public Sub Close()
        End Sub

        ''' <summary>Opens each SQL connection, as the report does to read its data; one that fails gives LogOnException.</summary>
        Friend Sub FetchData()
            For Each connection As ConnectionInfo In DataSourceConnections
                If connection.Type <> ConnectionInfoType.SQL Then Continue For
                Try
                    Using odbc As New System.Data.Odbc.OdbcConnection(connection.OdbcConnectionString())
                        odbc.Open()
                    End Using
                Catch ex As System.Data.Odbc.OdbcException
                    Throw New LogOnException("Logon failed.", New COMException(ex.Message, -2147482892))
                End Try
            Next
        End Sub

        ''' <summary>Sends nothing to a device: writes one line naming the copies, title, printer, orientation and values.</summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            ' collated, startPageN and endPageN go unused here, while the real method hands the
            ' collation and the page range on to the printer.
            FetchData()
            Dim values As New List(Of String)
            For Each field As ParameterField In ParameterFields
                values.Add(field.Name & "=" & String.Join(",", field.CurrentValues))
            Next
            Console.WriteLine("Printed {0} cop{1} of ""{2}"" on {3} ({4}): {5}", nCopies, If(nCopies = 1, "y", "ies"),
                              SummaryInfo.ReportTitle, PrintOptions.PrinterName, PrintOptions.PaperOrientation, String.Join("; ", values))
        End Sub
    End Class

End Namespace
