' Wraps raw text that may contain ${name} placeholders and expands them at conversion time from
' one process-wide variable table. The table is seeded with date, machine and user values when the
' type first loads, and is extended through Variable and LoadVariablesFromXML. NUL characters
' serve as temporary markers, so that stored values and escaped placeholders are not expanded
' again, and they are removed before text is returned.
Namespace velreRix.EISApp
   Public Class ParsedString
      Implements IFormattable
      ''' <summary>
      ''' Shared by every instance. Keys are stored in the full "${name}" form, and values carry NUL
      ''' markers before each brace.
      ''' </summary>
      Private Shared _replaceVars As System.Collections.Generic.Dictionary(Of String, String)
      Private _rawValue As String
      Public Sub New(ByVal rawVal As String)
         _rawValue = rawVal
      End Sub

#Region "variable stuff"
      ''' <summary>
      ''' Runs once, on first use of the type, so every date variable reflects that single moment
      ''' for the rest of the process.
      ''' </summary>
      Shared Sub New()
         _replaceVars = New System.Collections.Generic.Dictionary(Of String, String)
         Dim dtValue As Date = System.DateTime.Now
         ParsedString.Variable("System::Now") = dtValue.ToString("yyyy-MM-dd HH:mm:ss")
         dtValue = dtValue.Date
         ParsedString.Variable("System::Today") = dtValue.ToString("yyyy-MM-dd")
         dtValue = dtValue.AddDays(-1)
         ParsedString.Variable("System::Yesterday") = dtValue.ToString("yyyy-MM-dd")
         ' dtValue holds yesterday at this point, so adding 2 days gives tomorrow.
         dtValue = dtValue.AddDays(2)
         ParsedString.Variable("System::Tomorrow") = dtValue.ToString("yyyy-MM-dd")
         ' NextWeekday is derived from tomorrow and skips a weekend. If today is Friday, tomorrow
         ' is Saturday and NextWeekday is the following Monday. If today is Saturday, tomorrow is
         ' Sunday and it is also Monday.
         Select Case dtValue.DayOfWeek
            Case DayOfWeek.Saturday
               dtValue = dtValue.AddDays(2)
            Case DayOfWeek.Sunday
               dtValue = dtValue.AddDays(1)
         End Select
         ParsedString.Variable("System::NextWeekday") = dtValue.ToString("yyyy-MM-dd")
         ParsedString.Variable("System::MachineName") = System.Environment.MachineName
         ParsedString.Variable("System::UserInteractive") = System.Environment.UserInteractive.ToString()
         ParsedString.Variable("System::UserDomainName") = System.Environment.UserDomainName
         ParsedString.Variable("System::UserName") = System.Environment.UserName
      End Sub
      ''' <summary>
      ''' Names are used without the "${}" wrapper, for example Variable("Report::Path"). An unknown
      ''' name or a Nothing value reads back as String.Empty, and the NUL markers added by the
      ''' setter are removed.
      ''' </summary>
      Public Shared Property Variable(ByVal name As String) As String
         Get
            Dim returnValue As String = String.Empty
            _replaceVars.TryGetValue(String.Format("${{{0}}}", name), returnValue)
            If (returnValue Is Nothing) Then
               Return String.Empty
            Else
               Return returnValue.Replace(Chr(0).ToString(), String.Empty)
            End If
         End Get
         Set(value As String)
            ' Putting a NUL before each brace means a value such as "${X}" no longer matches any
            ' key after it is substituted. Expansion therefore never nests and never depends on
            ' the dictionary's iteration order.
            If value IsNot Nothing Then value = value.Replace("{", String.Format("{0}{{", Chr(0))).Replace("}", String.Format("{0}}}", Chr(0)))
            _replaceVars(String.Format("${{{0}}}", name)) = value
         End Set
      End Property
      Public Shared Sub RemoveVariable(ByVal name As String)
         _replaceVars.Remove(String.Format("${{{0}}}", name))
      End Sub
#End Region
      Public Property RawValue() As String
         Get
            Return Me._rawValue
         End Get
         Set(value As String)
            Me._rawValue = value
         End Set
      End Property
      Public Overrides Function ToString() As String
         Return Me.ToString(Nothing, Nothing)
      End Function
      Public Overloads Function ToString(format As String, formatProvider As IFormatProvider) As String Implements IFormattable.ToString
         ' Trace for "$\{X}": it becomes "$", NUL, "{X}", which no key matches, so after NUL
         ' removal the output is the literal "${X}". The format arguments are not used.
         Dim returnString As System.Text.StringBuilder = New System.Text.StringBuilder(Me._rawValue)

         ' Replace escaped vars with a non-printable char that we won't normally see
         returnString.Replace("$\\{", String.Format("{0}{{", Chr(0)))
         returnString.Replace("$\{", String.Format("${0}{{", Chr(0)))
         ' Placeholders without a matching variable stay in the output as written. A variable set
         ' to Nothing removes its placeholder entirely.
         For Each kvp As System.Collections.Generic.KeyValuePair(Of String, String) In _replaceVars
            returnString.Replace(kvp.Key, kvp.Value)
         Next kvp
         ' Removes every NUL marker from escapes and substituted values. A Nothing raw value
         ' yields an empty string.
         returnString.Replace(String.Format("{0}", Chr(0)), Nothing)
         Return returnString.ToString()
      End Function
      ''' <summary>
      ''' Each Variables/Variable element needs a Name attribute and a text node. An element missing
      ''' either, including an empty one, is skipped. Names that already exist, including System::
      ''' entries, are overwritten.
      ''' </summary>
      Public Shared Function LoadVariablesFromXML(ByVal appNode As System.Xml.XmlNode) As Boolean
         If appNode Is Nothing Then Throw New ArgumentNullException("appNode")
         For Each variableNode As System.Xml.XmlNode In appNode.SelectNodes("Variables/Variable")
            Dim attrName As System.Xml.XmlNode = variableNode.SelectSingleNode("@Name")
            If attrName IsNot Nothing Then
               Dim valueNode As System.Xml.XmlNode = variableNode.SelectSingleNode("text()")
               If valueNode IsNot Nothing Then
                  ParsedString.Variable(attrName.Value) = valueNode.Value
               End If
            End If
         Next variableNode
         ' The result is always True. Only a Nothing appNode raises an error.
         Return True
      End Function
   End Class
End Namespace
