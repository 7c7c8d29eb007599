Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports GalvoNix

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the folders that KHData searches (Mono's LocalApplicationData and ApplicationData) at a
''' temporary folder, writes console.ini and sam.ini there, and removes all of it, with any provider
''' keys made under HKEY_CLASSES_ROOT, when disposed.
''' </summary>
Public Class TestSettings
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own random folder, so nothing from an earlier run or another instance
    ''' is read.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly SamFolder As String = Path.Combine(Root, "sam")
    Private ReadOnly moProviders As New List(Of String)
    ''' <summary>
    ''' Field initializers run before the constructor body, so these hold the values from before the
    ''' constructor changes them, and Dispose restores them.
    ''' </summary>
    Private ReadOnly msOldData As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Private ReadOnly msOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        Directory.CreateDirectory(SamFolder)
        ' These must be set before any KHData is created; each test builds its KHData inside the
        ' TestSettings block for that reason.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "local"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "roaming"))
    End Sub

    ''' <summary>
    ''' console.ini in LocalAppData\VirtualStore\Windows, whose ExePath names the folder of sam.ini.
    ''' </summary>
    Public Sub WriteConsole(ByVal sSam As String)
        ' The same ExePath the test writes is where KHData's SAM lookups later land, so all reads
        ' resolve under Root.
        Dim sFolder As String = Path.Combine(Root, "local", "VirtualStore", "Windows")
        Directory.CreateDirectory(sFolder)
        ' The spaces around "=" after ExePath, and CurrentLogon=JBL, are checked later: the
        ' ExePath still resolves, and IniValuesRoundTrip reads "JBL" back.
        File.WriteAllText(Path.Combine(sFolder, "console.ini"), "[console]" & vbCrLf & "ExePath = " & SamFolder & vbCrLf & "CurrentLogon=JBL" & vbCrLf)
        File.WriteAllText(Path.Combine(SamFolder, "sam.ini"), sSam)
    End Sub

    ''' <summary>
    ''' An empty key under HKEY_CLASSES_ROOT is enough for KHData to report that provider, as the
    ''' provider tests show; the name is kept so Dispose can delete it.
    ''' </summary>
    Public Sub AddProvider(ByVal sName As String)
        ' CreateSubKey returns an open handle; closing it at once leaves only the key behind.
        Registry.ClassesRoot.CreateSubKey(sName).Close()
        moProviders.Add(sName)
    End Sub

    ''' <summary>
    ''' The order undoes the constructor and helpers: registry keys first, then the environment,
    ''' then the files.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sName As String In moProviders
            ' False means a key already gone raises no exception, so Dispose still restores the
            ' variables and deletes the folder.
            Registry.ClassesRoot.DeleteSubKeyTree(sName, False)
        Next
        ' When the variable had no value before, the stored Nothing removes it again.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", msOldData)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msOldConfig)
        ' The recursive delete also removes error reports that LogError wrote under roaming.
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' Runs one test at a time, because all tests share process-wide environment variables and registry
''' keys.
''' </summary>
Public Class KHDataTests

    ''' <summary>
    ''' The uppercase section and the spaces in "Server = SQLHOST " test matching: sections are
    ''' found regardless of case, and values are trimmed, as the "SQLHOST" assertion shows.
    ''' </summary>
    Private Const Sam As String = "[DATABASE]" & vbCrLf & "Server = SQLHOST " & vbCrLf & "database=Evlavel" & vbCrLf & "port=1433" & vbCrLf & "[case]" & vbCrLf & "DocumentNamingMethod=2" & vbCrLf

    <Fact>
    Public Sub SettingsComeFromConsoleAndSam()
        Using oSettings As New TestSettings()
            oSettings.WriteConsole(Sam)
            ' A console.ini searched later (AppData\Evlavel) is passed over.
            Directory.CreateDirectory(Path.Combine(oSettings.Root, "roaming", "Evlavel"))
            ' This file's ExePath points at Root, where there is no sam.ini. The values still come
            ' from SamFolder, which shows that the VirtualStore console.ini is taken first.
            File.WriteAllText(Path.Combine(oSettings.Root, "roaming", "Evlavel", "console.ini"), "[console]" & vbCrLf & "ExePath=" & oSettings.Root & vbCrLf)
            oSettings.AddProvider("SQLOLEDB")
            Using oData As New KHData()
                Assert.Equal(0, oData.KHErrorCode())
                Assert.Equal("SQLHOST", oData.EvlavelServer())
                Assert.Equal("Evlavel", oData.GalvoNixbase())
                Assert.Equal("1433", oData.EvlavelPort())
                Assert.Equal("2", oData.DocumentNamingMethod())
                Assert.Equal("SQLOLEDB", oData.EvlavelProvider())
                ' No server answers, so the call returns Nothing and sets error code 6. With a
                ' port the SQLOLEDB form is "Data Source=server,port", and with no user given it
                ' uses evlavel.
                Assert.Null(oData.EvlavelConnection())
                Assert.Equal(6, oData.KHErrorCode())
                Assert.Equal("Connection failed: Provider=SQLOLEDB;Data Source=SQLHOST,1433;Initial Catalog=Evlavel;User Id=evlavel;Password=*****;", oData.KHError())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ProvidersAreTriedInOrderAndWindowsLogonIsTrusted()
        Using oSettings As New TestSettings()
            oSettings.WriteConsole("[database]" & vbCrLf & "server=SQLHOST" & vbCrLf & "database=Evlavel" & vbCrLf & "WindowsLogon=1" & vbCrLf)
            oSettings.AddProvider("SQLOLEDB")
            oSettings.AddProvider("SQLNCLI11")
            Using oData As New KHData()
                ' Both keys exist, and SQLNCLI11 is picked over SQLOLEDB.
                Assert.Equal("SQLNCLI11", oData.EvlavelProvider())
                oData.EvlavelConnection()
                ' With WindowsLogon=1 and no port, the string has Server, Database and
                ' Trusted_Connection and no credentials.
                Assert.Equal("Connection failed: Provider=SQLNCLI11;Server=SQLHOST;Database=Evlavel;Trusted_Connection=Yes;", oData.KHError())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SqlLogonComesFromSamAndItsPasswordIsMasked()
        Using oSettings As New TestSettings()
            oSettings.WriteConsole("[database]" & vbCrLf & "server=SQLHOST" & vbCrLf & "database=Evlavel" & vbCrLf & "user=printer" & vbCrLf & "password=Secret1" & vbCrLf)
            oSettings.AddProvider("SQLNCLI12")
            Using oData As New KHData()
                oData.EvlavelConnection()
                ' The user and password come from sam.ini as Uid and Pwd, and only asterisks
                ' replace the real password in the error text.
                Assert.Equal("Connection failed: Provider=SQLNCLI12;Server=SQLHOST;Database=Evlavel;Uid=printer;Pwd=*****;", oData.KHError())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationNameEndsTheConnectionStringAndIsReplaced()
        Using oSettings As New TestSettings()
            oSettings.WriteConsole(Sam)
            oSettings.AddProvider("SQLOLEDB")
            Using oData As New KHData()
                oData.ApplicationName("First")
                oData.EvlavelConnection()
                ' The application name goes after the password part.
                Assert.EndsWith(";Password=*****;Application Name=First;", oData.KHError())
                oData.ApplicationName("Second")
                oData.EvlavelConnection()
                ' Setting a second name replaces the first rather than adding another "Application
                ' Name" entry.
                Assert.EndsWith(";Password=*****;Application Name=Second;", oData.KHError())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WithoutConsoleNothingIsSet()
        Using oSettings As New TestSettings()
            Using oData As New KHData()
                ' No console.ini is written, so code 3 is set and every setting reads as an empty
                ' string.
                Assert.Equal(3, oData.KHErrorCode())
                Assert.Equal("", oData.EvlavelServer())
                Assert.Equal("", oData.GalvoNixbase())
                Assert.Equal("", oData.CurrentLogon())
                ' Without console.ini neither folder is known, so each location reports its own
                ' "not set" error.
                Assert.Equal(KHData.SetIniErrors.SAMIniNotSet, oData.SetINIValue(KHData.INIFileLocations.ExePath, "other", "s", "k", "v"))
                Assert.Equal(KHData.SetIniErrors.ConsoleIniNotSet, oData.SetINIValue(KHData.INIFileLocations.ConsolePath, "other", "s", "k", "v"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IniValuesRoundTrip()
        Using oSettings As New TestSettings()
            oSettings.WriteConsole(Sam)
            Using oData As New KHData()
                Assert.Equal("JBL", oData.CurrentLogon())
                ' The section and key are written in a different case from the file and still
                ' match.
                Assert.True(oData.SetConsoleValue("Console", "currentlogon", "ABC"))
                Assert.Equal("ABC", oData.CurrentLogon())
                Assert.True(oData.SetSAMValue("database", "server", "OTHER"))
                Assert.True(oData.SetSAMValue("new", "key", "value"))
                Assert.Equal("OTHER", oData.GetSAMValue("DATABASE", "Server"))
                Assert.Equal("value", oData.GetSAMValue("new", "key"))
                Assert.Equal("Evlavel", oData.GetSAMValue("database", "database"))
                Assert.True(oData.SetSAMValue("new", "long", New String("x"c, 300)))
                ' A 300-character value reads back as only 255 characters.
                Assert.Equal(New String("x"c, 255), oData.GetSAMValue("new", "long"))
                Assert.Equal(KHData.SetIniErrors.Success, oData.SetINIValue(KHData.INIFileLocations.ExePath, "other", "s", "k", "sam side"))
                Assert.Equal(KHData.SetIniErrors.Success, oData.SetINIValue(KHData.INIFileLocations.ConsolePath, "other.ini", "s", "k", "console side"))
                ' The file name works with or without ".ini". ExePath means the folder of sam.ini,
                ' and ConsolePath the folder of console.ini.
                Assert.Equal("sam side", oData.GetINIValue(KHData.INIFileLocations.ExePath, "other.ini", "s", "k"))
                Assert.Equal("console side", oData.GetINIValue(KHData.INIFileLocations.ConsolePath, "other", "s", "k"))
                ' A file that does not exist gives "" rather than an error.
                Assert.Equal("", oData.GetINIValue(KHData.INIFileLocations.ExePath, "missing", "s", "k"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogErrorWithoutDatabaseWritesReportFile()
        Using oSettings As New TestSettings()
            Using oData As New KHData()
                Dim oError As Exception
                Try
                    Throw New InvalidOperationException("report me")
                Catch ex As Exception
                    oError = ex
                End Try
                Dim sFile As String = oData.LogError(oError)
                ' With no console.ini there is no database, so the report goes to the roaming
                ' folder under Evlavel\Errors. The path is joined with backslashes and returned.
                Assert.Equal(Path.Combine(oSettings.Root, "roaming") & "\Evlavel\Errors\LOGHandler.txt", sFile)
                Assert.Contains("report me", File.ReadAllText(sFile))
            End Using
        End Using
    End Sub

End Class
