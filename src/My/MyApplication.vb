Imports System.IO
Imports System.Reflection
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Namespace My
Partial Class MyApplication

	Inherits Global.Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

#Region " Application Variables/Constants "

	''' <summary>
	''' Neither version constant is read anywhere in this class.
	''' </summary>
	Private Const SCHEMA_VERSION_MAJOR As UInt16 = 2
	Private Const SCHEMA_VERSION_MINOR As UInt16 = 3

	''' <summary>
	''' Shadows the base class's command-line member. Startup fills it either from the
	''' framework-split arguments or from SplitLegacyCommandLine, and the .rpt path hands it whole
	''' to the control-file constructor.
	''' </summary>
	Friend Shadows cmdLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
	''' <summary>
	''' Holds the report or control-file path taken from the command line. Startup strips its quotes
	''' and makes it absolute, and resets it to empty when the path cannot be resolved.
	''' </summary>
	Friend cmdLinePath As String = String.Empty
	Friend reportPath As String = String.Empty

	Friend useControlFile As Boolean = False
	''' <summary>
	''' Stays Nothing until Startup parses a file. A non-Nothing Report means a report run; an
	''' .eisapp with no Report is only used to store AltSettings.
	''' </summary>
	Friend appControlFile As velreRix.EISApp.ControlFile.EISCRView

	''' <summary>
	''' Holds the DSN, optional Database, Uid and Pwd decrypted from the registry. It is set to
	''' Nothing on any load or connection failure, and ConfigureReportConnections then does nothing.
	''' </summary>
	Friend odbcCS As New System.Data.Odbc.OdbcConnectionStringBuilder
	''' <summary>
	''' When True, ShowMessage logs instead of showing dialogs and Startup skips the startup
	''' permission prompts.
	''' </summary>
	Friend runQuiet As Boolean = False

#End Region

#Region " Startup Method "

	''' <summary>
	''' Returns a non-zero handle only if the named module is already loaded into this process.
	''' Startup uses this to decide whether to relaunch itself.
	''' </summary>
	<Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
	Public Shared Function GetModuleHandle(ByVal lpModuleName As String) As IntPtr
	End Function

#End Region

#Region " Helper Functions "

	''' <summary>
	''' Passed to the control-file parser when an .eisapp file is loaded.
	''' </summary>
	Private Const CrystalVersion As Decimal = 13

	''' <summary>
	''' Builds a fixed-size byte array from arbitrary text by turning it into a Base64 string of
	''' exactly the right length. Characters outside the Base64 alphabet are mapped in by ASCII code
	''' mod 64; for example "-" (45) becomes "t". Then the extra text is appended and the whole
	''' thing repeated until it is long enough.
	''' </summary>
	Private Function TranslatePiece(inStr As String, size As Integer, extra As String) As Byte()
		' Converts the byte count to the number of Base64 digits needed. 32 bytes gives (128+3)\3
		' = 43 digits, and 16 bytes gives 22.
		size = (size * 4 + 3) \ 3
		Dim temp As New System.Text.StringBuilder
		For Each c As Char In inStr
			If "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/".IndexOf(c) >= 0 Then
				temp.Append(c)
			Else
				' ASCII encoding turns a non-ASCII character into "?" (63), which maps to "/".
				temp.Append("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"(System.Text.Encoding.ASCII.GetBytes(c)(0) Mod 64))
			End If
		Next c
		temp.Append(extra)
		While temp.Length < size
			' Doubles the text each pass, so a 14-character input grows 28 then 56 before being
			' cut to 43.
			temp.Append(temp.ToString())
		End While
		temp.Length = size
		' Pads to a multiple of four for FromBase64String. 43 digits get one "=" and decode to 32
		' bytes; 22 digits get two and decode to 16.
		temp.Append("="c, 4 - size Mod 4)
		Return System.Convert.FromBase64String(temp.ToString())
	End Function

	''' <summary>
	''' Decrypts a packed settings string into {DSN, Database, Uid, Pwd}, which Startup assigns to
	''' odbcCS in that order. It returns Nothing for input of four characters or fewer, a field
	''' count other than six, an unparseable version, a major version that differs from the
	''' application's, or a revision above 1. Bad Base64 or decryption errors propagate as
	''' exceptions that the callers catch.
	''' </summary>
	Private Function UnpackAltSettings(altSettings As String) As String()
		If altSettings.Length <= 4 Then Return Nothing
		' The decoded text is split on character code 31 into at most six fields: version,
		' revision, DSN, Database, Uid and ciphertext.
		Dim temp() As String = System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(altSettings)).Split(Char.ConvertFromUtf32(31).ToCharArray(), 6)
		If temp.Length <> 6 Then Return Nothing
		Dim suppVer, suppRev As UInt16
		If Not UInt16.TryParse(temp(0), suppVer) Then Return Nothing
		If Not UInt16.TryParse(temp(1), suppRev) Then Return Nothing
		If suppVer <> My.Application.Info.Version.Major Then Return Nothing
		If suppRev > 1 Then Return Nothing
		' The AES key is derived from the DSN field and the IV from the Uid field. Changing either
		' field therefore changes how the ciphertext must be decrypted.
		Dim key As Byte() = TranslatePiece(temp(2), 32, "DataSrcName")
		Dim iv As Byte() = TranslatePiece(temp(4), 16, "LoginName")
		Dim aes As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()
		aes.BlockSize = 128
		aes.KeySize = 256
		' With no padding, the decoded ciphertext length must be a whole number of 16-byte blocks.
		' The plaintext carries its own length prefix instead.
		aes.Padding = Security.Cryptography.PaddingMode.None
		Using decryptor As New System.Security.Cryptography.CryptoStream(New System.IO.MemoryStream(System.Convert.FromBase64String(temp(5))), aes.CreateDecryptor(key, iv), System.Security.Cryptography.CryptoStreamMode.Read)
			Using reader As New StreamReader(decryptor, System.Text.Encoding.ASCII)
				temp(5) = reader.ReadToEnd()
			End Using
		End Using
		' The first plaintext character is one Base64 digit holding the secret's length. Appending
		' "A==" decodes it to a byte whose top six bits are that digit, so dividing by 4 recovers
		' it: "K" gives byte 40 and a length of 10.
		Dim length() As Byte = System.Convert.FromBase64String(temp(5).Substring(0, 1) & "A==")
		temp(0) = temp(2)
		temp(1) = temp(3)
		temp(2) = temp(4)
		' Keeps only the length-prefixed characters after the prefix, dropping any trailing block
		' filler.
		temp(3) = temp(5).Substring(1, length(0) \ 4)
		' Shrinks the array to the four fields the caller indexes, 0 to 3.
		Array.Resize(temp, 4)
		Return temp
	End Function

#End Region

#Region " Debug Functions "

	''' <summary>
	''' Renders name/value pairs one per line inside braces, such as " {Name := Value}". The doubled
	''' braces in the format string are literal braces.
	''' </summary>
	Friend Function DebugPairs(pairs As NameValuePairs2) As String
		Dim result As New System.Text.StringBuilder
		result.AppendLine("{")
		For Each curPair As NameValuePair2 In pairs
			result.AppendLine(String.Format(" {{{0} := {1}}}", curPair.Name, curPair.Value))
		Next
		result.AppendLine("}")
		Return result.ToString()
	End Function

#End Region

#Region " Connection Functions "

	''' <summary>
	''' For each report table with an SQL connection, supplies Uid and Pwd from odbcCS. It uses
	''' odbcCS's Database if present, otherwise the database the table already names.
	''' ConfigureReportConnections calls it last, after it has removed any Database it inserted into
	''' odbcCS temporarily.
	''' </summary>
	Private Sub SetDBLogonForReport(ByVal myReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument)
		For Each myTable As CrystalDecisions.CrystalReports.Engine.Table In myReportDocument.Database.Tables
			Dim myTableLogonInfo As CrystalDecisions.Shared.TableLogOnInfo = myTable.LogOnInfo
			If myTableLogonInfo.ConnectionInfo.Type = CrystalDecisions.Shared.ConnectionInfoType.SQL Then
				Dim myConnectionInfo As New CrystalDecisions.Shared.ConnectionInfo
				myConnectionInfo.UserID = CStr(odbcCS("Uid"))
				myConnectionInfo.Password = CStr(odbcCS("Pwd"))
				If odbcCS.ContainsKey("Database") Then
					myConnectionInfo.DatabaseName = CStr(odbcCS("Database"))
				Else
					myConnectionInfo.DatabaseName = myTableLogonInfo.ConnectionInfo.DatabaseName
				End If
				myTableLogonInfo.ConnectionInfo = myConnectionInfo
				myTable.ApplyLogOnInfo(myTable.LogOnInfo)
			End If
		Next
	End Sub

	''' <summary>
	''' Points every SQL data source of the report at the DSN and credentials in odbcCS, first
	''' through SetConnection and then through the logon properties. It finishes with per-table
	''' logon info. A non-SQL source produces a single warning for the whole report and is left
	''' unchanged.
	''' </summary>
	Friend Sub ConfigureReportConnections(rptDoc As ReportDocument)
		If Me.odbcCS Is Nothing Then Exit Sub
		Dim wrongConType As Boolean = False
		For Each cInfo As IConnectionInfo In rptDoc.DataSourceConnections
			If cInfo.Type = ConnectionInfoType.SQL Then
				If Me.odbcCS.ContainsKey("Database") Then
					' The ODBC DSN is passed in the server-name argument. An explicit Database in
					' odbcCS overrides the report's own database.
					cInfo.SetConnection(Me.odbcCS.Dsn, CStr(Me.odbcCS("Database")), CStr(Me.odbcCS("Uid")), CStr(Me.odbcCS("Pwd")))
				Else
					cInfo.SetConnection(Me.odbcCS.Dsn, cInfo.DatabaseName, CStr(Me.odbcCS("Uid")), CStr(Me.odbcCS("Pwd")))
				End If
			ElseIf Not wrongConType Then
				Me.ShowMessage("This report uses an unexpected type of datasource." & System.Environment.NewLine & System.Environment.NewLine & "Type: " & cInfo.Type.ToString() & System.Environment.NewLine & System.Environment.NewLine & "The report may fail to run, or produce incorrect results.", _
				"Crystal Reports - Unexpected Datasource Type", MessageBoxIcon.Warning)
				' Ensures only the first unexpected source type produces a warning, however many
				' there are.
				wrongConType = True
			End If
		Next
		For Each cInfo As IConnectionInfo In rptDoc.DataSourceConnections
			If cInfo.Type = ConnectionInfoType.SQL Then
				Dim curProperties As New NameValuePairs2(cInfo.LogonProperties)
				If curProperties.ContainsKey("Connection String") Then
					Dim connectionString As New System.Data.Odbc.OdbcConnectionStringBuilder(CStr(curProperties.Lookup("Connection String")))
					' When only the report names a database, it is briefly inserted into odbcCS so
					' the rewritten connection string keeps it. It is then removed so odbcCS stays
					' unchanged for the next connection.
					If connectionString.ContainsKey("Database") AndAlso Not Me.odbcCS.ContainsKey("Database") Then
						Me.odbcCS("Database") = CStr(connectionString("Database"))
						curProperties.Set("Connection String", Me.odbcCS.ConnectionString)
						Me.odbcCS.Remove("Database")
					Else
						curProperties.Set("Connection String", Me.odbcCS.ConnectionString)
					End If
				End If
				' Turns off DSN-supplied settings and integrated login so the explicit credentials
				' just set take effect.
				curProperties.Set("UseDSNProperties", False)
				curProperties.Set("Trusted_Connection", False)
				cInfo.SetLogonProperties(curProperties)
			End If
		Next
		Me.SetDBLogonForReport(rptDoc)
	End Sub

	''' <summary>
	''' Returns "server\database" for the first SQL source that has both names. Otherwise it returns
	''' the last non-empty server name seen, or an empty string if there is none.
	''' </summary>
	Friend Function ReportConnectionInfoString(rptDoc As ReportDocument) As String
		Dim sProperty As String = String.Empty
		For Each cInfo As IConnectionInfo In rptDoc.DataSourceConnections
			If cInfo.Type = ConnectionInfoType.SQL Then
				If Not String.IsNullOrEmpty(cInfo.ServerName) Then
					sProperty = cInfo.ServerName
					If Not String.IsNullOrEmpty(cInfo.DatabaseName) Then
						Return String.Format("{0}\{1}", sProperty, cInfo.DatabaseName)
					End If
				End If
			End If
		Next
		Return sProperty
	End Function

#End Region

#Region " Message Box Relay Method "
	''' <summary>
	''' Central message output. It writes a log entry when running quietly or when the registry
	''' Debug flag is set, and shows a modal box only when not quiet. Quiet runs therefore never
	''' block on a dialog.
	''' </summary>
	Friend Sub ShowMessage(text As String, caption As String, icon As MessageBoxIcon)
		If Me.runQuiet OrElse RegistrySettingsProperty.RegSettings.Debug Then
			Dim logType As TraceEventType
			Select Case icon
				Case MessageBoxIcon.Question, MessageBoxIcon.Information
					logType = TraceEventType.Information
				Case MessageBoxIcon.Error ' = MessageBoxIcon.Stop = MessageBoxIcon.Hand
					logType = TraceEventType.Critical
				Case MessageBoxIcon.Warning ' = MessageBoxIcon.Exclamation
					logType = TraceEventType.Error
				Case Else
					logType = TraceEventType.Verbose
			End Select
			' Log format is timestamp, caption and text separated by tabs.
			Me.Log.WriteEntry(String.Format("{1}{0}{2}{0}{3}", ControlChars.Tab, Date.Now, caption, text), logType)
		End If
		If Not Me.runQuiet Then
			MessageBox.Show(text, caption, MessageBoxButtons.OK, icon)
		End If
	End Sub
#End Region

#Region " Startup Event Handler "

	''' <summary>
	''' This function splits the first argument off of a command line without expanding empty array elements (i.e. "" values) to include the app path, which is the normal VB.NET behavior. Instead, we rely entirely on user-specified arguments and just return "" as the second element if there is no other command line.
	''' </summary>
	''' <param name="cmdLine">The entire commandline as a string.</param>
	''' <returns>An array, containing the program path at index 0, and the rest of the command line at index 1.</returns>
	Private Shared Function SplitFirstArg(cmdLine As String) As String()
		' Parses the first argument using Windows command-line backslash rules. 2n backslashes
		' before a quote give n backslashes and toggle quoting, 2n+1 give n backslashes plus a
		' literal quote, and backslashes elsewhere stay literal.
		Dim inString As Boolean = False
		Dim i As Integer = 0
		Dim bsCount As Integer = 0
		Dim res As New System.Text.StringBuilder
		' Stops at the first space outside quotes. For a line made of the quoted path "C:\a
		' b\x.exe" followed by " /p", it stops at index 14 and returns that path and "/p".
		While i <> cmdLine.Length AndAlso (inString OrElse cmdLine(i) <> " "c)
			Dim c As Char = cmdLine(i)

			Select Case c
				Case """"c
					res.Append("\"c, bsCount \ 2)
					If bsCount Mod 2 = 1 Then
						res.Append(""""c)
					Else
						inString = Not inString
					End If
					bsCount = 0
				Case "\"c
					bsCount += 1
				Case Else
					res.Append("\"c, bsCount)
					res.Append(c)
					bsCount = 0
			End Select

			i += 1
		End While

		' Flushes backslashes that ended the argument without a following quote.
		res.Append("\"c, bsCount)

		' Skips the single separating space. A missing or empty remainder yields "" rather than an
		' exception.
		If i + 1 < cmdLine.Length Then
			Return {res.ToString(), cmdLine.Substring(i + 1)}
		Else
			Return {res.ToString(), ""}
		End If
	End Function

	''' <summary>
	''' Parses the command line, loads a .rpt or .eisapp file, and decrypts the database settings.
	''' When the control file asks for a report without preview, it prints the report here and
	''' cancels startup. Exit codes are -2 by default or on failure, 0 after printing, 1 when
	''' AltSettings are stored, and -1 when storing them fails. Startup is cancelled on any error,
	''' and the main form opens only for .rpt files or previewed .eisapp reports.
	''' </summary>
	Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

		''' Configure application
		Environment.ExitCode = -2 ' default exit code
		Dim temp As String()
		Dim errorState As Boolean = True
		Dim printDirect As Boolean = True
		Dim dResult As DialogResult

		''' Detect, relaunch outside KM
		If Environment.GetEnvironmentVariable("MEDKBDMOUSE_RELAUNCH") Is Nothing AndAlso GetModuleHandle("MedKbdMouse.dll") <> IntPtr.Zero Then
			' Cancels this instance and starts a fresh copy when the named module is loaded. The
			' environment variable is inherited by the child, so the child skips this block and
			' cannot relaunch again.
			e.Cancel = True
			Environment.SetEnvironmentVariable("MEDKBDMOUSE_RELAUNCH", "1")
			temp = SplitFirstArg(Environment.CommandLine)
			' Reuses the parsed executable path when it names this process; otherwise it starts
			' the known executable with the full original line.
			If temp(0).ToLowerInvariant().Contains(Process.GetCurrentProcess().ProcessName.ToLowerInvariant() & ".exe") Then
				Process.Start(temp(0), temp(1))
			Else
				Process.Start(System.Windows.Forms.Application.ExecutablePath, Environment.CommandLine)
			End If
			Exit Sub
		End If
		' Quiet mode is on for non-interactive sessions or when either quiet switch appears
		' anywhere in the command line, compared case-insensitively.
		Me.runQuiet = Not (Environment.UserInteractive AndAlso Environment.CommandLine.IndexOf("??Quiet=Yes", StringComparison.CurrentCultureIgnoreCase) < 0 AndAlso Environment.CommandLine.IndexOf("--quiet", StringComparison.CurrentCultureIgnoreCase) < 0)
		If Not Me.runQuiet Then
			dResult = DialogResult.Yes
			' Uninitialized registry settings get a Yes/No prompt. Otherwise the Yes/No/Cancel
			' prompt appears only without unrestricted permission, and answering No stores
			' SkipPermsWarn so it is not shown again.
			If Not RegistrySettingsProperty.RegSettings.IsInitialized Then
				dResult = MessageBox.Show( _
				 "This computer's CAS policy may prevent this application from running properly." & Environment.NewLine & Environment.NewLine & _
				 "Continue startup?", Me.Info.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
				If dResult = Windows.Forms.DialogResult.No Then
					e.Cancel = True
					Exit Sub
				End If
			ElseIf Not RegistrySettingsProperty.RegSettings.SkipPermsWarn AndAlso Not System.Security.SecurityManager.IsGranted(New System.Security.Permissions.SecurityPermission(System.Security.Permissions.PermissionState.Unrestricted)) Then
				dResult = MessageBox.Show( _
				 "This computer's CAS policy may prevent this application from running properly." & Environment.NewLine & Environment.NewLine & _
				 "Continue displaying this warning on startup?" & Environment.NewLine & Environment.NewLine & _
				 "Click Yes to contine startup, and continue seeing this warning in the future." & Environment.NewLine & _
				 "Click No to continue startup, and skip this warning in the future." & Environment.NewLine & _
				 "Click Cancel to abort startup.", Me.Info.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
				Select Case dResult
					Case Windows.Forms.DialogResult.Cancel
						e.Cancel = True
						Exit Sub
					Case Windows.Forms.DialogResult.No
						RegistrySettingsProperty.RegSettings.SkipPermsWarn = True
				End Select
			End If
		End If

		''' Get command line arguments (if any)
		If Environment.CommandLine.ToLower().Contains(".eisapp") Then
			' With an .eisapp anywhere on the line, the framework's split arguments are used. If
			' the first argument still contains this executable's name, the path starts two
			' characters after the closing quote (past the quote and a space), or falls back to
			' the second argument.
			Me.cmdLineArgs = e.CommandLine
			If Me.cmdLineArgs.Count > 0 Then
				Dim processName As String = Diagnostics.Process.GetCurrentProcess().ProcessName.ToLowerInvariant() & ".exe"
				Dim appIndex As Integer = Me.cmdLineArgs(0).IndexOf(processName, StringComparison.InvariantCultureIgnoreCase)
				If appIndex >= 0 Then
					Dim pathIndex As Integer = Me.cmdLineArgs(0).IndexOf(""""c, appIndex)
					If pathIndex > 0 Then
						If Me.cmdLineArgs(0).Length > pathIndex + 2 Then
							Me.cmdLinePath = Me.cmdLineArgs(0).Substring(pathIndex + 2).Trim()
						Else
							Me.cmdLinePath = Me.cmdLineArgs(1)
						End If
					End If
				Else
					Me.cmdLinePath = Me.cmdLineArgs(0)
				End If
			End If
		Else
			' Other command lines use the "?Name=Value" splitter, whose first element is the
			' report path.
			Me.cmdLineArgs = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(SplitLegacyCommandLine())
			If Me.cmdLineArgs.Count > 0 Then Me.cmdLinePath = Me.cmdLineArgs(0)
		End If

		''' Check for valid command line parameters.
		Me.cmdLinePath = Me.cmdLinePath.Replace("""", "")
		' An empty path after quote removal produces the "needs parameters" message and leaves
		' errorState True.
		If Not String.IsNullOrEmpty(Me.cmdLinePath) Then
			' Get the full path to the eisapp file and check existence
			Try
				' The three catches below show the same text under different captions, then clear
				' the path so the existence check is skipped.
				Me.cmdLinePath = System.IO.Path.GetFullPath(Me.cmdLinePath)
			Catch ex As System.ArgumentException
				Me.ShowMessage( _
				 "The velreRix Crystal Reports Viewer was expecting a valid file path as the first parameter." & Environment.NewLine & Environment.NewLine & _
				 "Instead, it found: " & Me.cmdLinePath & Environment.NewLine & Environment.NewLine & _
				 "Please contact support if this problem persists.", _
				 "Crystal Reports - Invalid File Path", _
				 MessageBoxIcon.Error)
				Me.cmdLinePath = String.Empty
			Catch ex As System.NotSupportedException
				Me.ShowMessage( _
				 "The velreRix Crystal Reports Viewer was expecting a valid file path as the first parameter." & Environment.NewLine & Environment.NewLine & _
				 "Instead, it found: " & Me.cmdLinePath & Environment.NewLine & Environment.NewLine & _
				 "Please contact support if this problem persists.", _
				 "Crystal Reports - Unsupported File Path", _
				 MessageBoxIcon.Error)
				Me.cmdLinePath = String.Empty
			Catch ex As PathTooLongException
				Me.ShowMessage( _
				 "The velreRix Crystal Reports Viewer was expecting a valid file path as the first parameter." & Environment.NewLine & Environment.NewLine & _
				 "Instead, it found: " & Me.cmdLinePath & Environment.NewLine & Environment.NewLine & _
				 "Please contact support if this problem persists.", _
				 "Crystal Reports - File Path Too Long", _
				 MessageBoxIcon.Error)
				Me.cmdLinePath = String.Empty
			End Try
			If Me.cmdLinePath IsNot String.Empty Then
				If System.IO.File.Exists(Me.cmdLinePath) Then
					' Confirm the control filetype, and parse the control file.
					Try
						If System.IO.Path.GetExtension(Me.cmdLinePath).Equals(".eisapp", StringComparison.CurrentCultureIgnoreCase) Then
							'''''''''' Kronos Control File Detected ''''''''''''
							Dim fInfo As New System.IO.FileInfo(Me.cmdLinePath)
							Me.appControlFile = New velreRix.EISApp.ControlFile.EISCRView(fInfo, CrystalVersion)
							' printDirect becomes True only when the control file has settings
							' with Window.Preview set. True lets startup continue to the viewer
							' form; False makes the report print below with startup cancelled.
							printDirect = Me.appControlFile.Settings IsNot Nothing AndAlso Me.appControlFile.Settings.Window.Preview
							errorState = False
						ElseIf System.IO.Path.GetExtension(Me.cmdLinePath).Equals(".rpt", StringComparison.CurrentCultureIgnoreCase) Then
							'''''''''''' Seagate Report Detected ''''''''''''''''
							Me.appControlFile = New velreRix.EISApp.ControlFile.EISCRView(Me.cmdLineArgs)
							errorState = False
						Else
							Me.ShowMessage( _
							 "The velreRix Crystal Reports Viewer did not recognize the specified file type." & Environment.NewLine & Environment.NewLine & _
							 "The viewer needs a Report file (RPT) or Control file (EISAPP)." & Environment.NewLine & Environment.NewLine & _
							 "The provided path was: " & Me.cmdLinePath & Environment.NewLine & Environment.NewLine & _
							 "Please contact support if this problem persists.", _
							 "Crystal Reports - Invalid File Type", _
							 MessageBoxIcon.Error)
						End If
					Catch eInfEx As velreRix.EISApp.AbortWithMessageException
						' The parser can abort with its own message, caption and icon. errorState
						' stays True, so startup is cancelled.
						Me.ShowMessage(eInfEx.Message, eInfEx.Title, eInfEx.Severity)
					End Try
				Else
					Me.ShowMessage( _
					 "The velreRix Crystal Reports Viewer was expecting a valid file path as the first parameter." & Environment.NewLine & Environment.NewLine & _
					 "Instead, it found: " & Me.cmdLinePath & Environment.NewLine & Environment.NewLine & _
					 "Please contact support if this problem persists.", _
					 "Crystal Reports - File Not Found", _
					 MessageBoxIcon.Error)
				End If

			End If
		Else
			Me.ShowMessage( _
			 "The velreRix Crystal Reports Viewer needs one or more parameters to function." & Environment.NewLine & Environment.NewLine & _
			 "No parameters were provided." & Environment.NewLine & Environment.NewLine & _
			 "Please contact support if this problem persists.", _
			 "Crystal Reports - File Not Found", _
			 MessageBoxIcon.Error)
		End If

		''' Set properties on the main window.
		If Me.appControlFile IsNot Nothing AndAlso Me.appControlFile.Report IsNot Nothing Then
			Try
				' The registry value stored under the empty name is the packed string written by
				' the AltSettings branch below. Fields 0 to 3 become DSN, Database, Uid and Pwd.
				temp = UnpackAltSettings(RegistrySettingsProperty.RegSettings(String.Empty))
				If temp IsNot Nothing Then
					With Me.odbcCS
						.Dsn = temp(0)
						If Not String.IsNullOrEmpty(temp(1)) Then
							.Item("Database") = temp(1)
						End If
						.Item("Uid") = temp(2)
						.Item("Pwd") = temp(3)
					End With
					Dim updatedVersionLog As Boolean = False
					' Opening a connection with a 10-second timeout checks the credentials before
					' any report is loaded. A failure clears odbcCS, cancels startup and exits.
					Using testCon As New System.Data.Odbc.OdbcConnection(Me.odbcCS.ConnectionString)
						testCon.ConnectionTimeout = 10
						Try
							testCon.Open()
							Try
								' ODBC parameters are bound by position to the "?" markers, so the
								' order of the AddWithValue calls must match the column list; the
								' parameter names are ignored. Any failure of this insert is
								' deliberately ignored.
								Using testCmd As New System.Data.Odbc.OdbcCommand("INSERT INTO dbo.EIS_CRV_RunLog (MachineName, NTDomain, NTUser, VarUser, ReportPath) VALUES (?,?,?,?,?)", testCon) With {.CommandType = CommandType.Text}
									Dim varValue As String = String.Empty
									varValue = velreRix.EISApp.ParsedString.Variable("System::MachineName")
									' Each unresolved variable is stored as an empty string.
									If varValue Is Nothing Then varValue = ""
									testCmd.Parameters.AddWithValue("@MName", varValue)
									varValue = velreRix.EISApp.ParsedString.Variable("System::UserDomainName")
									If varValue Is Nothing Then varValue = ""
									testCmd.Parameters.AddWithValue("@NTDomain", varValue)
									varValue = velreRix.EISApp.ParsedString.Variable("System::UserName")
									If varValue Is Nothing Then varValue = ""
									testCmd.Parameters.AddWithValue("@NTUser", varValue)
									varValue = velreRix.EISApp.ParsedString.Variable("User")
									If varValue Is Nothing Then varValue = ""
									testCmd.Parameters.AddWithValue("@VarUser", varValue)
									varValue = velreRix.EISApp.ParsedString.Variable("Report::Path")
									If varValue Is Nothing Then varValue = ""
									testCmd.Parameters.AddWithValue("@Path", varValue)
									testCmd.ExecuteNonQuery()
								End Using
							Catch
								' Errors could occur here; just skip this step.
							End Try
							updatedVersionLog = True
						Catch ex As Exception
							Me.odbcCS = Nothing
							e.Cancel = True
							Me.ShowMessage("The velreRix Crystal Reports Viewer was unable to connect to the database." & Environment.NewLine & Environment.NewLine & _
							"Please contact support if this problem persists.", _
							"Crystal Reports - No Connection", _
							MessageBoxIcon.Error)
							Exit Sub
						Finally
							If testCon.State = ConnectionState.Open Then
								testCon.Close()
							End If
						End Try
					End Using
				Else
					' An unpack that returns Nothing, bad Base64 and a failed decryption are all
					' handled the same way. Each clears odbcCS and logs only in Debug mode, then
					' the check below cancels startup with one common message.
					Me.odbcCS = Nothing
					If RegistrySettingsProperty.RegSettings.Debug Then
						Me.Log.WriteEntry("Bad unpack")
					End If
				End If
			Catch ex As System.FormatException

				Me.odbcCS = Nothing
				If RegistrySettingsProperty.RegSettings.Debug Then
					Me.Log.WriteEntry("Bad format")
				End If
			Catch ex As System.Security.Cryptography.CryptographicException

				Me.odbcCS = Nothing
				If RegistrySettingsProperty.RegSettings.Debug Then
					Me.Log.WriteEntry("Bad read")
				End If
			End Try
			If Me.odbcCS Is Nothing Then
				e.Cancel = True
				Me.ShowMessage("The velreRix Crystal Reports Viewer was unable to load required application settings." & Environment.NewLine & Environment.NewLine & _
				 "Please contact support if this problem persists.", _
				 "Crystal Reports - App Settings", _
				 MessageBoxIcon.Error)
				Exit Sub
			End If
		End If

		' Startup proceeds to the main form only when a file loaded cleanly and printDirect is
		' True. Every other path is handled here and then ends.
		e.Cancel = errorState Or Not printDirect
		If Not errorState AndAlso Not printDirect Then
			If Me.appControlFile.Report IsNot Nothing Then
				''''''''' Show Kronos Report In Viewer ''''''''''''
				Dim ctrlReportInfo As velreRix.EISApp.ControlFile.EISCRView.EISCRViewReport = Me.appControlFile.Report
				Dim myReportDocument As New ReportDocument()
				' The report is opened from a temporary copy of the file.
				myReportDocument.Load(ctrlReportInfo.FilePath, OpenReportMethod.OpenReportByTempCopy)

				''' Connect datasources from the ODBC connection loaded
				If myReportDocument.DataSourceConnections.Count > 0 AndAlso Not Me.appControlFile.Settings.Connection.FromRPT Then
					Me.ConfigureReportConnections(myReportDocument)
				End If

				' finally, we set the parameters on the report. 
				For Each param As ParameterField In myReportDocument.ParameterFields
					Dim value As velreRix.EISApp.ParsedString = Nothing
					Try
						' Supplied values are passed as upper-case strings.
						If ctrlReportInfo.Parameters.TryGetValue(param.Name, value) Then
							param.CurrentValues.AddValue(value.ToString.ToUpper)
						Else
							' A missing value is fatal only for a main-report parameter (empty
							' ReportName) whose usage is known. Subreport and unused parameters
							' are left unset.
							If String.IsNullOrEmpty(param.ReportName) AndAlso myReportDocument.DataDefinition.ParameterFields(param.Name).ParameterFieldUsage2 <> ParameterFieldUsage2.Unknown Then
								Me.ShowMessage("No value provided for the report parameter {?" & param.Name & "}. To print direct to a printer, all parameters must be provided.", "Crystal Reports - Missing Parameter", MessageBoxIcon.Error)
								myReportDocument.Close()
								myReportDocument = Nothing
								Exit Sub
							End If
						End If
					Catch ex As System.Runtime.InteropServices.COMException When ex.ErrorCode = -2147213303
						Me.ShowMessage("The report parameter {?" & param.Name & "} is a " & System.Enum.GetName(GetType(ParameterValueKind), param.ParameterValueType) & ". The provided value (" & value.ToString & ") cannot be interpreted as a " & System.Enum.GetName(GetType(ParameterValueKind), param.ParameterValueType) & ".", _
						 "Crystal Reports - Wrong Parameter Datatype", MessageBoxIcon.Error)
						myReportDocument.Close()
						myReportDocument = Nothing
						Exit Sub
					End Try
				Next

				Dim requestedPrinter As String = Me.appControlFile.Settings.Printer.Name
				Dim defaultPrinter As String = New System.Drawing.Printing.PrinterSettings().PrinterName
				' With no printer named, the default printer is requested.
				If String.IsNullOrEmpty(requestedPrinter) Then
					requestedPrinter = defaultPrinter
				End If
				' "(From Report)" keeps whatever printer the report itself specifies and skips all
				' printer handling.
				If Not String.Equals(requestedPrinter, "(From Report)", StringComparison.CurrentCultureIgnoreCase) Then
					Dim printerToSet = requestedPrinter
printerSet:
					' Success is judged by reading PrinterName back rather than by the assignment.
					' This particular COM error is swallowed so the read-back can decide.
					Try
						myReportDocument.PrintOptions.PrinterName = printerToSet
					Catch ex As System.Runtime.InteropServices.COMException When ex.ErrorCode = -2147483135
					End Try
					If Not String.Equals(myReportDocument.PrintOptions.PrinterName, printerToSet) Then
						' Require mode aborts without printing. Other modes retry once with the
						' default printer; after that attempt printerToSet equals the default, so
						' the GoTo cannot repeat.
						If appControlFile.Settings.Printer.Force = velreRix.EISApp.ControlFile.EISCRView.EISCRViewSettings.PrinterSettings.ForceMode.Require Then
							Me.ShowMessage( _
							 "The velreRix Crystal Reports Viewer could not select the required printer." & Environment.NewLine & Environment.NewLine & _
							 Me.appControlFile.Settings.Printer.Name & Environment.NewLine & Environment.NewLine & _
							 "Please contact support if this problem persists.", _
							 "Crystal Reports - Printer Error", _
							 MessageBoxIcon.Error)
							myReportDocument.Close()
							myReportDocument = Nothing
							Exit Sub
						Else
							If Not String.Equals(defaultPrinter, printerToSet) Then
								printerToSet = defaultPrinter
								GoTo printerSet
							End If
						End If
					End If
					' Only Force mode No reports a substitution, as information if the default
					' printer was used or as a warning if the engine picked another printer.
					If appControlFile.Settings.Printer.Force = velreRix.EISApp.ControlFile.EISCRView.EISCRViewSettings.PrinterSettings.ForceMode.No AndAlso Not String.Equals(myReportDocument.PrintOptions.PrinterName, requestedPrinter) Then
						If String.Equals(myReportDocument.PrintOptions.PrinterName, defaultPrinter) Then
							Me.ShowMessage( _
							 "The velreRix Crystal Reports Viewer could not select the requested printer." & Environment.NewLine & Environment.NewLine & _
							 Me.appControlFile.Settings.Printer.Name & Environment.NewLine & Environment.NewLine & _
							 "The report will be printed to your default printer instead.", _
							 "Crystal Reports - Using Default Printer", _
							 MessageBoxIcon.Information)
						Else
							Me.ShowMessage( _
							 "The velreRix Crystal Reports Viewer could not select the requested printer." & Environment.NewLine & Environment.NewLine & _
							 Me.appControlFile.Settings.Printer.Name & Environment.NewLine & Environment.NewLine & _
							 "The Crystal Reports engine has selected the following printer instead." & Environment.NewLine & Environment.NewLine & _
							 myReportDocument.PrintOptions.PrinterName, _
							 "Crystal Reports - Unknown Printer", _
							 MessageBoxIcon.Warning)
						End If
					End If
				End If

				Try
					' Prints one collated copy with page arguments 0 and 0. The exit code becomes
					' 0 only if this returns.
					myReportDocument.PrintToPrinter(1, True, 0, 0)
					Environment.ExitCode = 0
				Catch ex As LogOnException
					' A logon failure is reported and the exit code remains -2.
					Me.ShowMessage( _
					 "The Crystal Report was unable to connect to the database." & Environment.NewLine & Environment.NewLine & _
					 "Please contact support if this problem persists.", _
					 "Crystal Reports - No Connection", _
					 MessageBoxIcon.Error)
				End Try
				myReportDocument.Close()
			Else
				'''' Kronos Control File Init or Update '''''
				If appControlFile.AltSettings IsNot String.Empty Then
					Try
						If UnpackAltSettings(appControlFile.AltSettings) Is Nothing Then Throw New System.FormatException
						RegistrySettingsProperty.RegSettings(String.Empty) = appControlFile.AltSettings
						Me.ShowMessage("Alt Settings successfully updated.", "Setting update", MessageBoxIcon.Information)
						Environment.ExitCode = +1
					Catch ex As Exception
						Me.ShowMessage("Alt Settings update failed. Make sure the settings are valid, and that you have sufficient Windows permissions to update system settings.", "Setting update", MessageBoxIcon.Error)
						Environment.ExitCode = -1
					End Try
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Splits the legacy command line into a list of arguments.
	''' </summary>
	Private Shared Function SplitLegacyCommandLine() As List(Of String)
		' Splits the raw command line from the end on " ?" markers. Each accepted segment becomes
		' one element, and whatever precedes the first accepted marker becomes element 0, which is
		' then reduced to the report path.
		Dim result As New List(Of String)
		Dim cmdLine As String = Environment.CommandLine
		Dim j As Integer = cmdLine.Length - 1
		Dim i As Integer = j
		Do
			i = cmdLine.LastIndexOf(" ?", i)
			If i >= 0 Then
				' A marker counts only if an "=" follows it before the next space. Values may
				' still contain spaces: for "x ?B=a b", the "=" comes before the space, so "?B=a
				' b" is one element.
				Dim k As Integer = cmdLine.IndexOf("="c, i + 1, j - i)
				Dim w As Integer = cmdLine.IndexOf(" "c, i + 1, j - i)
				If (k >= 0) And ((w < 0) Or (k < w)) Then
					result.Add(cmdLine.Substring(i + 1, j - i).Trim())
					' Moves the end of the remaining text to just before the accepted marker, so
					' the next element ends there.
					j = i - 1
				End If
			End If
		Loop Until i < 0
		If (j >= 0) Then result.Add(cmdLine.Substring(0, j + 1).Trim())
		result.Reverse()
		' When a vshost process name is present, everything through its closing quote and the
		' following space is removed. If nothing follows, the element is dropped.
		If result(0).Contains("vshost") Then
			Dim pathIndex As Integer = result(0).IndexOf(""""c, result(0).IndexOf("vshost"))
			If pathIndex > 0 Then
				If result(0).Length > pathIndex + 2 Then
					result(0) = result(0).Substring(pathIndex + 2).Trim()
				Else
					result.RemoveAt(0)
				End If
			End If
		End If
		If result.Count > 0 Then
			Dim appName As String = Process.GetCurrentProcess().ProcessName.ToLowerInvariant() & ".exe"
			Dim appIndex As Integer = result(0).IndexOf(appName, StringComparison.InvariantCultureIgnoreCase)
			If appIndex >= 0 Then
				' A quoted executable name is cut off after its closing quote plus one space. An
				' unquoted one is cut at the first space after the name, and the element is
				' dropped when no path follows.
				Dim isQuoted As Integer = result(0).IndexOf(appName & """"c, StringComparison.InvariantCultureIgnoreCase)
				If isQuoted >= 0 Then
					Dim pathIndex As Integer = result(0).IndexOf(""""c, appIndex)
					If pathIndex > 0 Then
						If result(0).Length > pathIndex + 2 Then
							result(0) = result(0).Substring(pathIndex + 2).Trim()
						Else
							result.RemoveAt(0)
						End If
					End If
				Else
					Dim pathIndex As Integer = result(0).IndexOf(" "c, appIndex + appName.Length - 1)
					If pathIndex > 0 Then
						If result(0).Length > pathIndex + 1 Then
							result(0) = result(0).Substring(pathIndex + 1).Trim()
						Else
							result.RemoveAt(0)
						End If
					Else
						result.RemoveAt(0)
					End If
				End If
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Logs the exception with its stack trace and flushes only in Debug mode. It then reports the
	''' exception type through ShowMessage, so quiet runs get a log entry instead of a dialog.
	''' </summary>
	Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
		If RegistrySettingsProperty.RegSettings.Debug Then
			Me.Log.WriteException(e.Exception, TraceEventType.Critical, e.Exception.StackTrace)
			Me.Log.TraceSource.Flush()
		End If
		Me.ShowMessage("The velreRix Crystal Reports Viewer encountered an unrecognized error." & Environment.NewLine & Environment.NewLine & _
		  e.Exception.GetType().ToString() & Environment.NewLine & Environment.NewLine & _
		  "Please contact support if this problem persists.", _
		  "Crystal Reports - Unhandled Exception", _
		  MessageBoxIcon.Error)
	End Sub

#End Region

#Region " Report Initialization Methods "

	''' <summary>
	''' The main form is only created when Startup has not cancelled, that is, for .rpt files and
	''' previewed control-file reports.
	''' </summary>
	<Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
	Protected Overrides Sub OnCreateMainForm()
		Me.MainForm = Global.EISCR2011Viewer.ReportView

	End Sub


#End Region

End Class
End Namespace
