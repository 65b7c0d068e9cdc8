''' <summary>One test a job, each through the program as it is started.</summary>
Public Class JobTests

    <Fact>
    Public Sub StoredSettingsUpdate()
        Dim home As String = NewHome()
        Dim run As Run = Start(home, ControlFile(home, "Version=""2.1"" Module=""EISCRView""", "<EISCRView><AltSettings Update=""" & AltSettings(Dsn, Database, User, Password) & """/></EISCRView>"))
        Assert.Contains("Alt Settings successfully updated.", run.Log)
        Assert.Equal(1, run.ExitCode)
    End Sub

End Class
