Imports Microsoft.Win32
Imports Xunit
Imports ComponentLogon

Public Class LogonHandlerTests

    <Fact>
    Public Sub LogonToEvlavelRefusesWithoutDatabase()
        Dim bHadEvlavel As Boolean = Registry.CurrentUser.OpenSubKey("Software\Evlavel") IsNot Nothing
        Try
            Assert.False(LogonHandler.LogonToEvlavel("LogonHandlerTests"))
            Assert.Equal(0L, LogonHandler.nPrivileges)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(If(bHadEvlavel, "Software\Evlavel\LogonHandlerTests", "Software\Evlavel"), False)
        End Try
    End Sub

End Class
