' Loads viewer settings from the registry through one shared Default instance, whose private
' constructor reads the machine-wide key first and then the per-user key. The machine key supplies
' Debug, DefaultZoom and the AltSettings profile strings. The per-user key supplies SkipPermsWarn
' and can only switch Debug on. AltSettings is an indexed property over an in-memory dictionary
' keyed by profile id, while SkipPermsWarn and some AltSettings profiles are written back to the
' registry when they are assigned.
Imports Microsoft.Win32
Imports EISCR2011Viewer.velreRix.EISApp.ControlFile.EISCRView

Namespace My
    Class RegistrySettings
        Private Const REG_BASEKEY As String = "SOFTWARE\velreRix\Crystal Reports Viewer\2011"

        <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
        Friend Shared ReadOnly [Default] As New RegistrySettings

        ''' <summary>
        ''' Set to True only at the end of the constructor. It stays False when registry permission
        ''' is not granted, and then every setting keeps its declared default.
        ''' </summary>
        Public ReadOnly IsInitialized As Boolean = False

        Public ReadOnly Debug As Boolean = False
        Public ReadOnly DefaultZoom As EISCRViewSettings.WindowSettings.ZoomLevel = EISCRViewSettings.WindowSettings.ZoomLevel.PageWidth

        Private _skipPermsWarn As Boolean = False
        Public Property SkipPermsWarn As Boolean
            Get
                Return _skipPermsWarn
            End Get
            Set
                ' The in-memory value changes first, so a failed registry write still leaves the
                ' new value in effect for this run, and registry errors are ignored.
                _skipPermsWarn = Value

                Try
                    Dim iVal As Integer = 0
                    ' Stored as a DWORD of -1 for True and 0 for False, and the constructor reads
                    ' any nonzero value as True.
                    If Value Then iVal = -1

                    Dim mainKey As RegistryKey = Registry.CurrentUser.CreateSubKey(REG_BASEKEY)
                    If mainKey IsNot Nothing Then
                        mainKey.SetValue("SkipPermsWarn", iVal, RegistryValueKind.DWord)
                        mainKey.Close()
                        mainKey = Nothing
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        Private _altSettings As New Generic.Dictionary(Of String, String)
        ''' <summary>
        ''' Lookup order is the exact profile id, then the empty-id entry for "Standard" in any
        ''' case, then an empty string. For example, with only "" = "X" loaded, reading "standard"
        ''' returns "X" and stores it under "standard".
        ''' </summary>
        Default Public Property AltSettings(ByVal profileId As String) As String
            Get
                If _altSettings.ContainsKey(profileId) Then Return _altSettings(profileId)

                If _altSettings.ContainsKey(String.Empty) AndAlso profileId.Equals("Standard", StringComparison.InvariantCultureIgnoreCase) Then
                    _altSettings(profileId) = _altSettings(String.Empty)
                    Return _altSettings(String.Empty)
                End If

                Return String.Empty
            End Get
            Set(ByVal value As String)
                ' Every profile is kept in memory, but only the empty id and "Migrate" in any case
                ' reach the registry.
                _altSettings(profileId) = value

                If profileId Is String.Empty OrElse profileId.Equals("Migrate", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim mainKey As RegistryKey = Registry.LocalMachine.CreateSubKey(REG_BASEKEY)
                    If mainKey IsNot Nothing Then
                        ' When the AltSettings subkey exists, the AltSettings value on the main
                        ' key is removed and the profile is written under the subkey, with the
                        ' profile id as the value name.
                        Dim bakKey As RegistryKey = mainKey.OpenSubKey("AltSettings", True)
                        If bakKey IsNot Nothing Then
                            mainKey.DeleteValue("AltSettings", False)
                            bakKey.SetValue(profileId, _altSettings(profileId), RegistryValueKind.String)
                            bakKey.Close()
                            bakKey = Nothing
                        ElseIf profileId Is String.Empty Then
                            If (mainKey.GetValue("AltSettings", String.Empty) IsNot String.Empty) Then
                                mainKey.SetValue("AltSettings", _altSettings(profileId), RegistryValueKind.String)
                            End If
                        End If

                        mainKey.Close()
                        mainKey = Nothing
                    End If
                End If
            End Set
        End Property

        Private Sub New()
            ' Without unrestricted registry permission the constructor returns here, leaving
            ' IsInitialized False.
            If Not Security.SecurityManager.IsGranted(New Security.Permissions.RegistryPermission(Security.Permissions.PermissionState.Unrestricted)) Then Return

            Debug = False

            Dim mainKey As RegistryKey = Registry.LocalMachine.OpenSubKey(REG_BASEKEY, False)
            If mainKey IsNot Nothing Then
                Using bakKey As RegistryKey = mainKey.OpenSubKey("AltSettings", False)
                    If bakKey IsNot Nothing Then
                        _altSettings(String.Empty) = CStr(bakKey.GetValue(String.Empty, String.Empty))
                        _altSettings("Migrate") = CStr(bakKey.GetValue("Migrate", String.Empty))
                    End If

                    ' If the subkey gave no default profile, the AltSettings value on the main key
                    ' is used instead, and if the subkey exists the value is copied into it and
                    ' the main-key value is deleted, with errors ignored.
                    If Not _altSettings.ContainsKey(String.Empty) OrElse _altSettings(String.Empty) Is String.Empty Then
                        _altSettings(String.Empty) = CStr(mainKey.GetValue("AltSettings", String.Empty))

                        If bakKey IsNot Nothing Then
                            Try
                                bakKey.SetValue(String.Empty, _altSettings(String.Empty), RegistryValueKind.String)
                                mainKey.DeleteValue("AltSettings", False)
                            Catch
                            End Try
                        End If
                    End If

                    If bakKey IsNot Nothing Then bakKey.Close()
                End Using

                Debug = (0 <> CInt(mainKey.GetValue("Debug", 0)))

                ' The stored name is matched case-insensitively against ZoomLevel names, and an
                ' unknown name falls back to PageWidth.
                Dim sTemp As String = CStr(mainKey.GetValue("DefaultZoom", "PageWidth"))
                Try
                    DefaultZoom = CType([Enum].Parse(GetType(EISCRViewSettings.WindowSettings.ZoomLevel), sTemp, True), EISCRViewSettings.WindowSettings.ZoomLevel)
                Catch ex As ArgumentException
                    DefaultZoom = EISCRViewSettings.WindowSettings.ZoomLevel.PageWidth
                End Try

                mainKey.Close()
                mainKey = Nothing
            End If

            mainKey = Registry.CurrentUser.OpenSubKey(REG_BASEKEY, False)
            If mainKey IsNot Nothing Then
                ' The per-user key can turn debug on but cannot turn off a machine-wide setting.
                Debug = If(Debug OrElse 0 <> CInt(mainKey.GetValue("Debug", 0)), True, False)
                _skipPermsWarn = (0 <> CInt(mainKey.GetValue("SkipPermsWarn", 0)))

                mainKey.Close()
                mainKey = Nothing
            End If

            IsInitialized = True
        End Sub
    End Class

End Namespace
