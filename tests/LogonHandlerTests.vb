Imports Microsoft.Win32
Imports Xunit
Imports ComponentLogon

Public Class LogonHandlerTests

    <Fact>
    Public Sub LogonToEvlavelRefusesWithoutDatabase()
        ' The first key that LogonToEvlavel makes is the one to remove.
        Dim sMade As String = "Software\Evlavel\LogonHandlerTests"
        ' If Software\Evlavel does not exist yet, the call creates it, so the whole key is
        ' removed. Otherwise only the test's own subkey is removed.
        If Registry.CurrentUser.OpenSubKey("Software\Evlavel") Is Nothing Then sMade = "Software\Evlavel"
        Try
            Using New TestSettings()
                Assert.False(LogonHandler.LogonToEvlavel("LogonHandlerTests"))
                Assert.Equal(0L, LogonHandler.nPrivileges)
            End Using
        Finally
            ' This runs in Finally, so the key is removed even when an assertion fails.
            Registry.CurrentUser.DeleteSubKeyTree(sMade, False)
        End Try
    End Sub

End Class
