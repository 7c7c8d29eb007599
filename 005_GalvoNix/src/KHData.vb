Imports Microsoft.Win32


Public Class KHData
    Implements IDisposable

#Region "Declares"
    ''' <summary>
    ''' Full path of the console.ini file found by EvlavelConsole. EvlavelConsole and EvlavelExePath
    ''' return early when it is already set, so the search runs once per instance. CurrentLogon,
    ''' GetConsoleValue, SetConsoleValue and the ConsolePath INI helpers return empty or False while
    ''' it is empty.
    ''' </summary>
    Private msEvlavelConsole As String
    ''' <summary>
    ''' Folder in which sam.ini was found, as returned by EvlavelExePath, with or without a trailing
    ''' backslash; once it is set, EvlavelExePath returns it without searching again.
    ''' </summary>
    Private msExePath As String
    ''' <summary>
    ''' Full path of sam.ini, or empty when the folder is unknown or the file is missing there.
    ''' GetSAMValue, SetSAMValue and the ExePath INI helpers build on this path, and the INI helpers
    ''' take its folder as everything up to the last backslash.
    ''' </summary>
    Private msEvlavelSAMIni As String
    ''' <summary>
    ''' Server, database and port read from the database section of sam.ini.
    ''' GetEvlavelConnectionString joins server and port with a comma, so port 1433 on server DBHOST
    ''' becomes DBHOST,1433; with no port the server appears alone.
    ''' </summary>
    Private msEvlavelServer As String
    Private msGalvoNixbase As String
    Private msEvlavelPort As String
    ''' <summary>
    ''' The SQL Server logon used when WindowsLogon is not 1. The user and password keys of
    ''' sam.ini's database section replace these built-in values in the constructor.
    ''' </summary>
    Private msEvlavelUser As String = "evlavel"
    Private msEvlavelPassword As String = "<password>"
    ''' <summary>
    ''' Value of documentnamingmethod in the case section of sam.ini; the class only stores it and
    ''' returns it.
    ''' </summary>
    Private msDocumentNamingMethod As String
    ''' <summary>
    ''' OLE DB connection string built by GetEvlavelConnectionString and extended by
    ''' ApplicationName. While it is empty or Nothing, EvlavelConnection returns Nothing, because VB
    ''' compares Nothing as equal to an empty string.
    ''' </summary>
    Private msConnectionString As String
    ''' <summary>
    ''' Name of the provider chosen by GetEvlavelConnectionString; the SQLNCLI9 probe records
    ''' SQLNCLI here, the same as the plain SQLNCLI probe.
    ''' </summary>
    Private msProvider As String
    Private msApplicationName As String
    Private msActiveLogon As String
    ''' <summary>
    ''' Isolation level text from sam.ini, uppercased by the constructor, and anything it does not
    ''' recognise becomes READ UNCOMMITTED. moIsolationLevel holds the matching enum value, and that
    ''' value is what every BeginTransaction call in this class receives.
    ''' </summary>
    Private msIsolationLevel As String
    Private moIsolationLevel As System.Data.IsolationLevel = System.Data.IsolationLevel.ReadUncommitted
    ''' <summary>
    ''' Command timeout in seconds from the LockTimeOut key of sam.ini, clamped at 0; for
    ''' OleDbCommand a value of 0 means no time limit. The Fill methods replace it with 120 seconds
    ''' before filling, so it takes effect only for the Execute methods, RunSQLCommand,
    ''' ExecuteStatement and the blocker cleanup in EvlavelConnection.
    ''' </summary>
    Private mnCommandTimeout As Integer = 0
    Private msCurrentHandlerCode As String
    ''' <summary>
    ''' True only when the WindowsLogon key of sam.ini is exactly 1. It decides whether the
    ''' connection string carries Trusted_Connection or the user and password.
    ''' </summary>
    Private mbWindowsLogon As Boolean
    ''' <summary>
    ''' Error state shared by every method. A step calls SetKHError with its code and message before
    ''' it runs, and ClearKHError after it succeeds, so these still describe a step that fails.
    ''' Getters such as EvlavelServer also call ClearKHError, so read KHErrorCode and KHError before
    ''' calling them.
    ''' </summary>
    Private msError As String
    Private mnErrorCode As Integer
    ''' <summary>
    ''' Shared connection handed out by EvlavelConnection. Methods that close or dispose the
    ''' connection they were given leave this reference in place, and EvlavelConnection then finds a
    ''' state other than Open and replaces the connection.
    ''' </summary>
    Private moConn As OleDb.OleDbConnection
    ''' <summary>
    ''' Cursor state for GetSQLTable, ReadFirst, ReadNext and RowItemString: the last result table,
    ''' the current row and its index. The table is disposed and set to Nothing once a read moves
    ''' past the last row.
    ''' </summary>
    Private moTable As DataTable
    Private moRow As DataRow
    Private mnTableRowIndex As Integer
    ''' <summary>
    ''' Exceptions caught while EvlavelConnection drops an old connection or opens a new one.
    ''' ClearKHError replaces it with a new list rather than emptying it, so a list already obtained
    ''' from ExceptionList keeps its old contents.
    ''' </summary>
    Private moExceptionList As New List(Of Exception)

    ''' <summary>
    ''' ANSI Win32 profile calls used for every INI read and write, so characters outside the system
    ''' ANSI code page do not survive. Reads pass a 256-character buffer, and
    ''' GetPrivateProfileString returns the number of characters copied, which callers pass to Left$
    ''' to cut off the padding; longer values come back cut to 255 characters. The default argument
    ''' is used only when the key is missing, not when the key is present with an empty value.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal sSection As String, ByVal sKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    Private strPageUrl As String
    Private strInnerException As String
    Private strStackTrace As String
    Private intUserId As Integer

#End Region

#Region "Public variables"
    ''' <summary>
    ''' Reading returns the stored code, with Nothing as an empty string. Setting stores the code
    ''' first and then sends it to the database session, so the field changes even when sending
    ''' fails.
    ''' </summary>
    Property CurrentHandlerCode() As String
        Get
            If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                Return ""
            Else
                Return msCurrentHandlerCode
            End If
        End Get
        Set(value As String)
            msCurrentHandlerCode = value
            Dim sHandlerCodeCommand As String = ""
            If Not String.IsNullOrEmpty(value) Then
                ' The value becomes a SQL string literal, with each single quote doubled so that
                ' A'B is sent as A''B. CONVERT turns it into a 128-byte binary, and SET
                ' CONTEXT_INFO attaches that binary to the current session, where server-side code
                ' can read it back.
                sHandlerCodeCommand = "DECLARE @HandlerBin BINARY(128)" & vbCrLf & _
                                      "SET @HandlerBin = CONVERT(BINARY(128), '" & value.Replace("'", "''") & "')" & vbCrLf & _
                                      "SET CONTEXT_INFO @HandlerBin"
            End If
            ' Sent through ExecuteStatement on the shared connection, inside a transaction. With
            ' no connection available ExecuteStatement returns -1 and nothing is sent, while a
            ' failure is logged and rethrown out of this setter. The statement is not replayed
            ' when a new connection opens later, for example after ApplicationName or a failed
            ' Fill or Execute call, so set the code again after such calls if the session must
            ' carry it.
            If Not String.IsNullOrEmpty(sHandlerCodeCommand) Then ExecuteStatement(sHandlerCodeCommand)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Where GetINIValue and SetINIValue look for the file: beside sam.ini, beside console.ini, or
    ''' at the path passed in. AbsolutePath has no Case of its own, so the name falls through their
    ''' Select Case unchanged.
    ''' </summary>
    Public Enum INIFileLocations
        ExePath = 0
        ConsolePath = 1
        AbsolutePath = 2
    End Enum

    ''' <summary>
    ''' Codes stored in mnErrorCode by SetKHError. They are numbered from 1 so that 0 can mean no
    ''' error; -1 appears only for a moment inside SetKHError, before the real code is written.
    ''' </summary>
    Private Enum KHErrorCodes
        NoSamOnExePath = 1
        NoSamOnConsoleExePath
        NoConsole
        NoConnectionInfo
        UnableToBuildConnectionString
        ConnectionFailure
        DataError
        CommandFailure
    End Enum

    ''' <summary>
    ''' Results returned by SetINIValue; only Success, which is 0, means the value was written.
    ''' </summary>
    Public Enum SetIniErrors
        Success = 0
        SAMIniNotSet
        CannotDetermineIniFileOnSAMPath
        ConsoleIniNotSet
        CannotDetermineIniFileOnConsolePath
        IniFileDoesNotExist
        CannotDetermineIniFileExistence
        WriteFailureFalse
        WriteFailureCatch
    End Enum

#Region "Error handlers"
    ''' <summary>
    ''' Replaces the Application Name entry at the end of the connection string. The shared
    ''' connection is closed first, because a changed connection string only takes effect when a
    ''' connection is opened, which EvlavelConnection does on the next data call. If no string has
    ''' been built yet, GetEvlavelConnectionString builds one from the settings the constructor
    ''' read.
    ''' </summary>
    Public Sub ApplicationName(ByVal sName As String)

        'Kill connection
        CloseConnection()

        'Readjust connection string
        If String.IsNullOrEmpty(msConnectionString) Then msConnectionString = ""

        'If connection string is empty...
        If msConnectionString = "" Then

            'Get the connstr
            GetEvlavelConnectionString()

        End If

        'Extract to application
        Dim nIdx As Integer
        Dim sConnStr As String
        Try
            'Find the last app entry, if any (if found, the one set by calling application came last; trimming the string right there)
            nIdx = msConnectionString.LastIndexOf(";Application Name=")
            ' Worked example: for ...;Pwd=p;Application Name=Old; the search finds the semicolon
            ' before Application Name, and Substring keeps everything up to and including it,
            ' giving ...;Pwd=p; before the new entry is appended. With no entry nIdx is -1 and the
            ' whole string is kept, so repeated calls leave a single entry. The strings built by
            ' GetEvlavelConnectionString always end in a semicolon, which lets the new entry be
            ' appended directly.
            If nIdx > 0 Then

                'Trim the connection string at the location of the application entry
                sConnStr = msConnectionString.Substring(0, nIdx + 1)

            Else

                'Nothing to remove
                sConnStr = msConnectionString
            End If

        Catch ex As Exception

            'Something went wrong; Just set it here
            sConnStr = msConnectionString
        End Try

        'Now add the new entry
        sConnStr &= "Application Name=" & sName & ";"

        'Save it
        msConnectionString = sConnStr

    End Sub
    ''' <summary>
    ''' Code of the last error as a KHErrorCodes value, or 0 after a success.
    ''' </summary>
    Public Function KHErrorCode() As Integer
        Return mnErrorCode
    End Function
    ''' <summary>
    ''' Message of the last error, never Nothing. It may carry appended exception text and, from
    ''' GetSQLTable, the SQL text that failed.
    ''' </summary>
    Public Function KHError() As String
        If String.IsNullOrEmpty(msError) Then
            Return ""
        Else
            Return msError
        End If
    End Function
    ''' <summary>
    ''' Resets the error state and swaps in a new exception list, so exceptions gathered by
    ''' EvlavelConnection are lost once any later step succeeds or a getter such as EvlavelServer
    ''' runs.
    ''' </summary>
    Private Sub ClearKHError()
        moExceptionList = New List(Of Exception)
        mnErrorCode = 0
        msError = ""
    End Sub
    ''' <summary>
    ''' Records a code and a message without touching the exception list. Callers use it before a
    ''' risky step, so the message names that step if it fails, and then append exception text with
    ''' msError +=. A Nothing description is stored as an empty string.
    ''' </summary>
    Private Sub SetKHError(ByVal nCode As KHErrorCodes, ByVal sDesc As String)
        mnErrorCode = -1
        msError = "Cannot set error information"
        Try
            If String.IsNullOrEmpty(sDesc) Then
                msError = ""
            Else
                msError = sDesc
            End If
            mnErrorCode = nCode
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Connection settings (Get)"

    ''' <summary>
    ''' True only when the shared connection exists and is open; unlike EvlavelConnection, it never
    ''' opens one.
    ''' </summary>
    Public Function ConnectionIsOpen() As Boolean
        If moConn Is Nothing Then Return False
        If moConn.State = ConnectionState.Open Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Provider chosen by GetEvlavelConnectionString, or empty before one was found. Unlike the
    ''' getters below, it leaves the error state alone.
    ''' </summary>
    Public Function EvlavelProvider() As String
        If String.IsNullOrEmpty(msProvider) Then
            Return ""
        Else
            Return msProvider
        End If
    End Function

    ''' <summary>
    ''' The getters from here to DocumentNamingMethod return the values the constructor read from
    ''' sam.ini, with Nothing returned as an empty string, and they clear the error state as a side
    ''' effect.
    ''' </summary>
    Public Function EvlavelServer() As String
        ClearKHError()
        If String.IsNullOrEmpty(msEvlavelServer) Then
            Return ""
        Else
            Return msEvlavelServer
        End If
    End Function

    Public Function GalvoNixbase() As String
        ClearKHError()
        If String.IsNullOrEmpty(msGalvoNixbase) Then
            Return ""
        Else
            Return msGalvoNixbase
        End If
    End Function

    Public Function EvlavelPort() As String
        ClearKHError()
        If String.IsNullOrEmpty(msEvlavelPort) Then
            Return ""
        Else
            Return msEvlavelPort
        End If
    End Function

    Public Function DocumentNamingMethod() As String
        ClearKHError()
        If String.IsNullOrEmpty(msDocumentNamingMethod) Then
            Return ""
        Else
            Return msDocumentNamingMethod
        End If
    End Function

    ''' <summary>
    ''' Holds whatever the caller sets; unlike CurrentLogon, it is not read from console.ini.
    ''' </summary>
    Public Property ActiveLogon() As String
        Get
            Return msActiveLogon
        End Get
        Set(ByVal value As String)
            msActiveLogon = value
        End Set
    End Property

    ''' <summary>
    ''' Reads CurrentLogon from the console section of console.ini on every call, so it reflects
    ''' edits made after construction. It returns an empty string when no console.ini was found or
    ''' the key is missing.
    ''' </summary>
    Public Function CurrentLogon() As String

        'Check the console
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        If msEvlavelConsole = "" Then Return ""

        'Read value from console file
        Dim sTemp As String = Space(256)
        Dim nSize As Integer = 256
        Dim nLen As Integer = GetPrivateProfileString("console", "CurrentLogon", "", sTemp, nSize, msEvlavelConsole)
        sTemp = Left$(sTemp, nLen)
        If String.IsNullOrEmpty(sTemp) Then sTemp = ""

        'Send it back
        Return sTemp
    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Returns the folder that holds sam.ini. The cached msExePath wins; otherwise the
    ''' application's startup folder is tried, then the folder named by the ExePath key in the
    ''' console section of console.ini. A folder counts only if sam.ini exists in it, and it is
    ''' returned as found, with or without a trailing backslash. Success clears the error state, and
    ''' when neither folder has sam.ini the result is an empty string.
    ''' </summary>
    Public Function EvlavelExePath() As String
        ClearKHError()
        'Try to get the path from console
        Dim sPath As String
        Dim sRealName As String
        Dim sTemp As String
        '
        If String.IsNullOrEmpty(msExePath) Then
            sRealName = ""
        Else
            sRealName = msExePath
        End If
        If sRealName <> "" Then Return sRealName
        '
        'First, try loading the executable path from current EXE path
        '
        SetKHError(KHErrorCodes.NoSamOnExePath, "Failed to retrieve sam.ini from Exe Path")
        '
        sRealName = ""
        If sRealName = "" Then
            Try
                '
                sTemp = Application.StartupPath
                '
                If String.IsNullOrEmpty(sTemp) Then
                    sTemp = ""
                End If
                '
                If Not (sTemp = "") Then
                    '
                    sPath = sTemp
                    '
                    If Right(sPath, 1) <> "\" Then
                        sPath += "\"
                    End If
                    '
                    If IO.File.Exists(sPath & "sam.ini") = True Then
                        sRealName = sTemp
                    End If
                    '
                End If
                '
            Catch ex As Exception
                '
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                '
            End Try
            '
        End If
        '
        If sRealName = "" Then
            '
            SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")
            ' When console.ini has to be found here, EvlavelConsole clears the error state and
            ' sets it again only if it fails. In that case a console found with no sam.ini in its
            ' ExePath folder gives an empty result with error code 0 instead of
            ' NoSamOnConsoleExePath. The SetKHError above also replaces any exception text
            ' appended by the first step.
            Try
                '
                'Check the console
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    msEvlavelConsole = EvlavelConsole()
                End If
                '
                If Not String.IsNullOrEmpty(msEvlavelConsole) Then
                    'Read value from console file
                    sTemp = Space(256)
                    Dim nSize As Integer = 256
                    ' The ExePath value may name a folder with or without a trailing backslash.
                    ' One is added only for the sam.ini existence check, and the value is returned
                    ' unchanged.
                    Dim nLen As Integer = GetPrivateProfileString("console", "ExePath", "", sTemp, nSize, msEvlavelConsole)
                    sTemp = Left$(sTemp, nLen)
                    '
                    If String.IsNullOrEmpty(sTemp) Then
                        sTemp = ""
                    End If
                    '
                    If Not (sTemp = "") Then
                        '
                        sPath = sTemp
                        '
                        If Right(sPath, 1) <> "\" Then
                            sPath += "\"
                        End If
                        '
                        If IO.File.Exists(sPath & "sam.ini") = True Then
                            sRealName = sTemp
                        End If
                        '
                    End If
                    '
                End If
                '
            Catch ex As Exception
                '
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                '
            End Try
            '
        End If
        '
        If Not (sRealName = "") Then
            ClearKHError()
        End If
        '
        Return sRealName
        '
    End Function
    Public Function EvlavelConsole() As String
        ' Finds console.ini, and the first match wins. The order is
        ' LocalAppData\VirtualStore\Windows, then UserProfile\Windows, then the Windows folder,
        ' then AppData\Evlavel, then LocalAppData\Microsoft\Windows. The first two locations are
        ' also searched in their subfolders, and the others only at top level. Any exception
        ' returns "" at once and skips the remaining locations, leaving NoConsole set with the
        ' message of the step that failed.
        ClearKHError()
        'Check for console existence.
        'Search start points:
        '   - Special folder Windows
        '   - Special folder ApplicationData
        '   - Special folder UserProfile
        Dim sTemp As String
        Dim sConsolePath As String
        Dim sWinPath As String
        Dim sAppData As String
        Dim sUserProfile As String
        Dim sSearchPath As String
        Dim asConsoles() As String
        '
        'Start by trying to load the console path from the previous run
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            sConsolePath = ""
        Else
            sConsolePath = msEvlavelConsole
        End If
        ' The cached path is returned as it is, with no new search and no check that the file
        ' still exists.
        If sConsolePath <> "" Then Return sConsolePath
        'First, try loading the console path from the application data folder (WIN7 setting - Windows Vista or higher)
        SetKHError(KHErrorCodes.NoConsole, "Error locating Local App Data")
        Try
            ' sTemp keeps the local application data folder until the last search step, which
            ' reuses it, so it must not be reassigned in between.
            sTemp = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            msError += vbCrLf & ex.ToString & " - " & ex.Message
            Return ""
        End Try
        'Set the initial search path
        sSearchPath = sTemp
        ' An empty folder from GetFolderPath leaves the search path empty. Directory.Exists then
        ' reports False and the step is skipped, rather than searching the current directory.
        If sSearchPath <> "" Then
            'Make sure path has "\" at the end
            If Right(sSearchPath, 1) <> "\" Then sSearchPath += "\"
            'Add the VirtualStore path
            sSearchPath += "VirtualStore\Windows"
        End If
        'Try to get a list of console.ini files unde this path
        SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data")
        Try
            'Exit if path doesn't exist
            If IO.Directory.Exists(sSearchPath) = False Then
                GoTo EnumSpecialDirs
            End If
            'Search for console.ini file
            asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.TopDirectoryOnly)
            ' A file directly in the folder is preferred. Only when there is none is the whole
            ' tree searched, and then the first match GetFiles lists is taken. The recursive
            ' search throws if it meets a subfolder it may not read, and the catch then ends the
            ' whole method with an empty result.
            If asConsoles.Count = 0 Then
                asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.AllDirectories)
            End If
            'Is there anything?
            If asConsoles.Count > 0 Then
                'Yes, assign
                sConsolePath = asConsoles(0)
            End If
        Catch ex As Exception
            msError += vbCrLf & ex.ToString & " - " & ex.Message
            Return ""
        End Try


' The GoTo targets in this method only jump to the end of the current If block, when a folder is
' missing or a step has finished; nothing loops back.
EnumSpecialDirs:
        'Try to locate console using special folders
        If sConsolePath = "" Then

            'Set the initial search path
            SetKHError(KHErrorCodes.NoConsole, "Error locating UserProfile folder")
            Try
                sUserProfile = Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile)
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
            ' Same search, rooted at the Windows subfolder of the user profile, and used only when
            ' the VirtualStore search found nothing.
            sSearchPath = sUserProfile
            If sSearchPath <> "" Then
                'Make sure path has "\" at the end
                If Right(sSearchPath, 1) <> "\" Then sSearchPath += "\"
                'Add the Windows path
                sSearchPath += "Windows"
            End If
            'Try to get a list of console.ini files under this path
            SetKHError(KHErrorCodes.NoConsole, "Error searching UserProfile folder")
            Try
                'Exit if path doesn't exist
                If IO.Directory.Exists(sSearchPath) = False Then
                    GoTo SearchAllUsers
                End If
                'Search for console.ini file
                asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.TopDirectoryOnly)
                If asConsoles.Count = 0 Then
                    asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.AllDirectories)
                End If
                'Is there anything?
                If asConsoles.Count > 0 Then
                    'Yes, assign
                    sConsolePath = asConsoles(0)
                End If
                GoTo SpecialDir_Checked
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

SearchAllUsers:

        End If
SpecialDir_Checked:

        'Try to locate console using Windows\console.ini
        If sConsolePath = "" Then
            'Set the initial search path
            SetKHError(KHErrorCodes.NoConsole, "Error locating Windows folder")
            Try
                sWinPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Windows)
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
            ' The Windows folder is searched as it is, with no subfolder added and no recursive
            ' fallback, so only a console.ini directly inside it is found.
            sSearchPath = sWinPath
            'Try to get a list of console.ini files under this path
            SetKHError(KHErrorCodes.NoConsole, "Error searching Windows folder")
            Try
                'Exit if path doesn't exist
                If IO.Directory.Exists(sSearchPath) = False Then
                    GoTo SearchAppData
                End If
                'Search for console.ini file
                asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.TopDirectoryOnly)
                'Is there anything?
                If asConsoles.Count > 0 Then
                    'Yes, assign
                    sConsolePath = asConsoles(0)
                End If
                GoTo Windows_Checked
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

SearchAppData:

        End If
Windows_Checked:

        'Try to locate console using AppData
        If sConsolePath = "" Then

            'Set the initial search path
            SetKHError(KHErrorCodes.NoConsole, "Error locating AppData roaming folder")
            Try
                sAppData = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
            ' Roaming application data plus an Evlavel subfolder, searched at top level only.
            sSearchPath = sAppData
            If sSearchPath <> "" Then
                'Make sure path has "\" at the end
                If Right(sSearchPath, 1) <> "\" Then sSearchPath += "\"
                'Add the Evlavel path
                sSearchPath += "Evlavel"
            End If
            'Try to get a list of console.ini files under this path
            SetKHError(KHErrorCodes.NoConsole, "Error searching AppData roaming folder")
            Try
                'Exit if path doesn't exist
                If IO.Directory.Exists(sSearchPath) = False Then
                    GoTo SearchLocalTemp
                End If
                'Search for console.ini file
                asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.TopDirectoryOnly)
                'Is there anything?
                If asConsoles.Count > 0 Then
                    'Yes, assign
                    sConsolePath = asConsoles(0)
                End If
                GoTo Roaming_Checked
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

SearchLocalTemp:

        End If
Roaming_Checked:

        'Try to locate console using AppData/Local/Microsoft/Windows
        If sConsolePath = "" Then

            'Set the initial search path
            sSearchPath = sTemp
            If sSearchPath <> "" Then
                'Make sure path has "\" at the end
                If Right(sSearchPath, 1) <> "\" Then sSearchPath += "\"
                'Add the Windows path
                sSearchPath += "Microsoft\Windows"
            End If
            'Try to get a list of console.ini files under this path
            SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data ""Microsoft\Windows"" folder")
            Try
                'Exit if path doesnt exist
                If IO.Directory.Exists(sSearchPath) = False Then
                    GoTo Win82Temp_Checked
                End If
                'Search for console.ini file
                asConsoles = IO.Directory.GetFiles(sSearchPath, "console.ini", IO.SearchOption.TopDirectoryOnly)
                'Is there anything?
                If asConsoles.Count > 0 Then
                    'Yes, assign
                    sConsolePath = asConsoles(0)
                End If
                GoTo Win82Temp_Checked
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

        End If
Win82Temp_Checked:

        '
        'Error out if none of these exist
        If sConsolePath = "" Then
            ' Reached with an empty path only when every step ran without an exception, so this
            ' message means the file is absent rather than unreadable.
            SetKHError(KHErrorCodes.NoConsole, "No console found on system. No other errors.")
        Else
            ClearKHError()
        End If
        ' The caller stores the result, because this method does not write msEvlavelConsole
        ' itself.
        Return sConsolePath
    End Function
    ''' <summary>
    ''' Runs the whole setup in a fixed order, since each step reads fields set by the one before:
    ''' console.ini, then the sam.ini folder, then the sam.ini keys, then the connection string,
    ''' then isolation level and timeout. Exceptions from the individual reads are caught; the
    ''' constructor stops early and leaves KHErrorCode and KHError describing the step that stopped
    ''' it, so check KHErrorCode after creating an instance.
    ''' </summary>
    Public Sub New()
        '
        ClearKHError()
        msError = ""
        '
        'Get console
        msEvlavelConsole = EvlavelConsole()
        '
        If Not (mnErrorCode = 0) Then
            '
            Exit Sub
            '
        End If
        '
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            '
            msEvlavelConsole = ""
            mnErrorCode = KHErrorCodes.NoConsole
            msError = "Cannot locate Console"
            '
        End If
        '
        'Get SAM Folder using console
        msExePath = EvlavelExePath()
        '
        If Not (mnErrorCode = 0) Then
            '
            Exit Sub
            '
        End If
        '
        If String.IsNullOrEmpty(msExePath) Then
            msExePath = ""
        End If
        ' sam.ini is taken only from the folder that EvlavelExePath returned, and only if the
        ' file exists there. Otherwise every setting falls back to empty, with READ UNCOMMITTED
        ' isolation and a timeout of 0.
        If (msExePath = "") Then
            msEvlavelSAMIni = ""
            '
        Else
            '
            msEvlavelSAMIni = msExePath
            If Right(msEvlavelSAMIni, 1) <> "\" Then
                msEvlavelSAMIni += "\"
            End If
            msEvlavelSAMIni += "sam.ini"
            '
            If (System.IO.File.Exists(msEvlavelSAMIni) = False) Then
                msEvlavelSAMIni = ""
                '
            End If
            '
        End If
        ' Reset here so that, unless the WindowsLogon key says otherwise, the connection string
        ' uses the user and password.
        mbWindowsLogon = False
        '
        If (msEvlavelSAMIni = "") Then
            '
            msEvlavelServer = ""
            msGalvoNixbase = ""
            msEvlavelPort = ""
            msDocumentNamingMethod = ""
            msIsolationLevel = "READ UNCOMMITTED"
            mnCommandTimeout = 0
            mbWindowsLogon = False
            '
        Else
            '
            'Process Windows logon setting
            '
            Dim sWindowsLogon As String
            '
            sWindowsLogon = "0"
            ' The WindowsLogon key is optional. A missing key, a read failure, or any value other
            ' than 1, such as true or yes, keeps the SQL Server user and password logon.
            SetKHError(KHErrorCodes.NoConnectionInfo, "Check Windows Logon Setting")
            '
            Try
                '
                sWindowsLogon = Space(256)
                Dim nSize As Integer = 256
                Dim nLen As Integer = GetPrivateProfileString("database", "WindowsLogon", "", sWindowsLogon, nSize, msEvlavelSAMIni)
                sWindowsLogon = Left$(sWindowsLogon, nLen)
                '
            Catch ex As Exception
                '
                sWindowsLogon = "0"
                '
            End Try
            '
            If (sWindowsLogon = "1") Then
                mbWindowsLogon = True
            End If
            '
            'Process Server SQL
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Server")
            ' Server and database are required. An exception or an empty value ends the
            ' constructor at that point, with NoConnectionInfo and the message of that step, and
            ' no connection string is built, so later data calls return Nothing, False or -1.
            Try
                '
                msEvlavelServer = Space(256)
                Dim nSize As Integer = 256
                Dim nLen As Integer = GetPrivateProfileString("database", "server", "", msEvlavelServer, nSize, msEvlavelSAMIni)
                msEvlavelServer = Left$(msEvlavelServer, nLen)
                '
            Catch ex As Exception
                '
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                msEvlavelServer = ""
                Exit Sub
                '
            End Try
            '
            If (msEvlavelServer = "") Then
                '
                msError += "Read was not successful. No error returned."
                Exit Sub
                '
            End If
            'Process Database SQL
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Database")
            Try
                '
                msGalvoNixbase = Space(256)
                Dim nSize As Integer = 256
                Dim nLen As Integer = GetPrivateProfileString("database", "database", "", msGalvoNixbase, nSize, msEvlavelSAMIni)
                msGalvoNixbase = Left$(msGalvoNixbase, nLen)
                '
            Catch ex As Exception
                '
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                msGalvoNixbase = ""
                Exit Sub
                '
            End Try
            '
            If (msGalvoNixbase = "") Then
                '
                msError += "Read was not successful. No error returned."
                Exit Sub
                '
            End If
            'Process port
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Port")
            ' Port is optional: a read failure or a missing key leaves it empty, and the
            ' connection string then names the server alone.
            Try
                '
                msEvlavelPort = Space(256)
                Dim nSize As Integer = 256
                Dim nLen As Integer = GetPrivateProfileString("database", "port", "", msEvlavelPort, nSize, msEvlavelSAMIni)
                msEvlavelPort = Left$(msEvlavelPort, nLen)
                '
            Catch ex As Exception
                '
                'Leave it out
                msEvlavelPort = ""
                '
            End Try
            'Process SQL logon
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read SQL Logon")
            ' The built-in user and password are passed as the defaults, so a sam.ini without
            ' these keys keeps them, while a key present with an empty value gives an empty user
            ' or password. This must run before GetEvlavelConnectionString, which copies both into
            ' the connection string.
            Try
                '
                Dim sValue As String = Space(256)
                Dim nSize As Integer = 256
                Dim nLen As Integer = GetPrivateProfileString("database", "user", msEvlavelUser, sValue, nSize, msEvlavelSAMIni)
                msEvlavelUser = Left$(sValue, nLen)
                sValue = Space(256)
                nLen = GetPrivateProfileString("database", "password", msEvlavelPassword, sValue, nSize, msEvlavelSAMIni)
                msEvlavelPassword = Left$(sValue, nLen)
                '
            Catch ex As Exception
                '
                'Keep the built-in logon
                '
            End Try
            'Process document naming method
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method")
            ' Read from the case section rather than the database section. An exception here ends
            ' the constructor before the connection string is built, but a missing key only leaves
            ' the value empty.
            Try
                Dim nSize As Integer = 256
                msDocumentNamingMethod = Space(256)
                Dim nLen As Integer = GetPrivateProfileString("case", "documentnamingmethod", "", msDocumentNamingMethod, nSize, msEvlavelSAMIni)
                msDocumentNamingMethod = Left$(msDocumentNamingMethod, nLen)
                '
            Catch ex As Exception
                '
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                msDocumentNamingMethod = ""
                Exit Sub
                '
            End Try
            '
            If String.IsNullOrEmpty(msEvlavelServer) Then
                msEvlavelServer = ""
            End If
            '
            If String.IsNullOrEmpty(msGalvoNixbase) Then
                msGalvoNixbase = ""
            End If
            '
            If String.IsNullOrEmpty(msEvlavelPort) Then
                msEvlavelPort = ""
            End If
            '
            If String.IsNullOrEmpty(msDocumentNamingMethod) Then
                msDocumentNamingMethod = ""
            End If
            '
            Dim bTrySQL As Boolean
            ' Remembers whether a provider was found. The isolation and timeout steps below call
            ' SetKHError again, so the success clear has to be repeated at the end. When no
            ' provider is found, those later calls replace UnableToBuildConnectionString, and the
            ' constructor ends with NoConnectionInfo and the lock-timeout message.
            bTrySQL = False
            ' The connection string is built here, after server, database, port and logon have
            ' been read, because GetEvlavelConnectionString uses those fields.
            If GetEvlavelConnectionString() = True Then
                bTrySQL = True
                ClearKHError()
            End If
            '
            'Process Isolation Level
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Isolation Level")
            Try
                msIsolationLevel = Space(256)
                Dim nSize As Integer = 256
                ' READ UNCOMMITTED is passed as the default, so a sam.ini without this key gets
                ' that level.
                Dim nLen As Integer = GetPrivateProfileString("database", "ISOLATION_LEVEL", "READ UNCOMMITTED", msIsolationLevel, nSize, msEvlavelSAMIni)
                msIsolationLevel = Left$(msIsolationLevel, nLen)
                '
            Catch ex As Exception

                msError += vbCrLf & ex.ToString & " - " & ex.Message
                msIsolationLevel = "READ UNCOMMITTED"

            End Try
            '
            msIsolationLevel = msIsolationLevel.ToUpper
            ' Matching needs the exact words with single spaces once the text is uppercased. For
            ' example, read committed maps to ReadCommitted, while READCOMMITTED or a double space
            ' falls to Case Else, where the text is also rewritten to READ UNCOMMITTED.
            Select Case msIsolationLevel
                Case "READ COMMITTED"
                    moIsolationLevel = System.Data.IsolationLevel.ReadCommitted
                Case "READ UNCOMMITTED"
                    moIsolationLevel = System.Data.IsolationLevel.ReadUncommitted
                Case "REPEATABLE READ"
                    moIsolationLevel = System.Data.IsolationLevel.RepeatableRead
                Case "SERIALIZABLE"
                    moIsolationLevel = System.Data.IsolationLevel.Serializable
                Case "SNAPSHOT"
                    moIsolationLevel = System.Data.IsolationLevel.Snapshot
                Case Else
                    msIsolationLevel = "READ UNCOMMITTED"
                    moIsolationLevel = System.Data.IsolationLevel.ReadUncommitted
            End Select

            'Process Lock Timeout
            '
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Lock Timeout")
            ' LockTimeOut becomes the command timeout in seconds. Worked values: 30 gives 30, -5
            ' is clamped to 0, and text that CInt cannot convert, such as abc, throws into the
            ' empty Catch below and leaves the earlier value, which is 0 on a new instance.
            Dim sTemp As String = "0"
            Try
                sTemp = Space(256)
                Dim nSize As Integer = 256
                Dim nLen As Integer = GetPrivateProfileString("database", "LockTimeOut", "0", sTemp, nSize, msEvlavelSAMIni)
                sTemp = Left$(sTemp, nLen)
            Catch ex As Exception
                msError += vbCrLf & ex.ToString & " - " & ex.Message
                sTemp = "0"
            End Try

            'Convert value to numeric
            Try
                mnCommandTimeout = CInt(sTemp)
                If mnCommandTimeout <= 0 Then mnCommandTimeout = 0
            Catch
            End Try
            '
            If bTrySQL = True Then
                ClearKHError()
            End If
            '
        End If
        '
    End Sub

    ''' <summary>
    ''' Probes HKEY_CLASSES_ROOT for provider names, newest first: SQLNCLI12, SQLNCLI11, SQLNCLI10,
    ''' SQLNCLI9, SQLNCLI, then SQLOLEDB. It builds the connection string for the first one whose
    ''' key opens. It reads the server, database, port and logon fields, so it must run after they
    ''' are set. It returns True and clears the error state on success; with no provider registered
    ''' it sets UnableToBuildConnectionString and leaves msConnectionString unchanged.
    ''' </summary>
    Private Function GetEvlavelConnectionString() As Boolean

        'Check SQLNCLI12 provider
        Dim regKey As RegistryKey = Nothing
        Try
            ' A missing key gives Nothing rather than an exception. The catch treats access errors
            ' the same as absence, and a key that opens is closed at once, because it is only a
            ' presence test.
            regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI12", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

            regKey = Nothing
        End Try
        If Not (regKey Is Nothing) Then

            regKey.Close()

            'Set error code
            ClearKHError()

            'Set connection string
            msConnectionString = "Provider=SQLNCLI12;Server=" & msEvlavelServer
            ' Worked example: server DBHOST, port 1433, database Main and WindowsLogon=1 give
            ' Provider=SQLNCLI12;Server=DBHOST,1433;Database=Main;Trusted_Connection=Yes;. The
            ' string always ends with a semicolon, which ApplicationName relies on when it appends
            ' its entry.
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msGalvoNixbase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If

            'Set provider
            msProvider = "SQLNCLI12"

            'Done
            Return True
        End If

        'Try SQLNCLI11
        Try
            regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI11", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

            regKey = Nothing
        End Try
        If Not (regKey Is Nothing) Then

            regKey.Close()

            'Set error code
            ClearKHError()

            'Set connection string
            msConnectionString = "Provider=SQLNCLI11;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msGalvoNixbase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If

            'Set provider
            msProvider = "SQLNCLI11"

            'Done
            Return True
        End If

        'Try SQLNCLI10
        Try
            regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI10", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

            regKey = Nothing
        End Try
        If Not (regKey Is Nothing) Then

            regKey.Close()

            'Set error code
            ClearKHError()

            'Set connection string
            msConnectionString = "Provider=SQLNCLI10;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msGalvoNixbase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If

            'Set provider
            msProvider = "SQLNCLI10"

            'Done
            Return True
        End If

        'Try SQLNCLI9
        Try
            ' When the SQLNCLI9 key is present, the string still names Provider=SQLNCLI, exactly
            ' as in the next branch.
            regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI9", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

            regKey = Nothing
        End Try
        If Not (regKey Is Nothing) Then

            regKey.Close()

            'Set error code
            ClearKHError()

            'Set connection string
            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msGalvoNixbase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If

            'Set provider
            msProvider = "SQLNCLI"

            'Done
            Return True
        End If

        'Try SNAC (regular)
        Try
            regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

            regKey = Nothing
        End Try
        If Not (regKey Is Nothing) Then

            regKey.Close()

            'Set error code
            ClearKHError()

            'Set connection string
            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Database=" & msGalvoNixbase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "Uid=" & msEvlavelUser & ";Pwd=" & msEvlavelPassword & ";"
            End If

            'Set provider
            msProvider = "SQLNCLI"

            'Done
            Return True
        End If

        'Try SQLOLEDB
        Try
            regKey = Registry.ClassesRoot.OpenSubKey("SQLOLEDB", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception

            regKey = Nothing
        End Try
        If Not (regKey Is Nothing) Then

            regKey.Close()

            'Set error code
            ClearKHError()

            'Set connection string
            msConnectionString = "Provider=SQLOLEDB;Data Source=" & msEvlavelServer
            ' SQLOLEDB uses the keywords Data Source, Initial Catalog, User Id and Password
            ' instead of Server, Database, Uid and Pwd; the masking in EvlavelConnection covers
            ' both Pwd and Password.
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString &= "," & msEvlavelPort
            End If
            msConnectionString &= ";Initial Catalog=" & msGalvoNixbase & ";"
            If mbWindowsLogon Then
                msConnectionString &= "Trusted_Connection=Yes;"
            Else
                msConnectionString &= "User Id=" & msEvlavelUser & ";Password=" & msEvlavelPassword & ";"
            End If


            'Set provider
            msProvider = "SQLOLEDB"

            'Done
            Return True
        End If

        'This path is not supported
        SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")
        Return False
    End Function

#End Region

#Region "Database connection"
    ''' <summary>
    ''' Returns the shared open connection, opening a new one when needed, or Nothing when there is
    ''' no connection string or opening fails. On success it clears the error state and stores the
    ''' new connection as the shared one, so every data method in this class uses the same session
    ''' while it stays open.
    ''' </summary>
    Public Function EvlavelConnection() As OleDb.OleDbConnection
        '
        'Check for open connection
        If Not (moConn Is Nothing) Then
            If moConn.State = ConnectionState.Open Then
                ClearKHError()
                Return moConn
            End If
            ' A connection that exists but is not open, for example one closed by a Fill or
            ' Execute call with bKeepConnectionOpen False, is closed, disposed and dropped here
            ' before a new one is opened. Exceptions from that cleanup go to the exception list.
            SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
            Try
                moConn.Close()
            Catch ex As Exception
                moExceptionList.Add(ex)
            End Try
            Try
                moConn.Dispose()
            Catch ex As Exception
                moExceptionList.Add(ex)
            End Try
            Try
                moConn = Nothing
            Catch ex As Exception
                moExceptionList.Add(ex)
            End Try
        Else
            SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
        End If
        '
        If (msConnectionString = "") Then
            Return Nothing
        End If
        '
        'Try
        Dim bFailed As Boolean = False
        Dim oNewConn As OleDb.OleDbConnection = Nothing
        Try
            ' The error is set before Open so that a failed open leaves this code and message in
            ' place. The caught exception is kept in moExceptionList. Read both before making any
            ' other call, because the next success clears them. The password is masked in the message.
            SetKHError(KHErrorCodes.ConnectionFailure, "Connection failed: " & System.Text.RegularExpressions.Regex.Replace(msConnectionString, "(Pwd|Password)=[^;]*", "$1=*****"))
            oNewConn = New OleDb.OleDbConnection
            oNewConn.ConnectionString = msConnectionString
            oNewConn.Open()
        Catch ex As Exception
            moExceptionList.Add(ex)
            bFailed = True
        End Try
        '
        If bFailed = True Then
            'Try closing the connection
            Try
                ' A failed Open leaves the object closed, so Close runs only if it somehow reached
                ' the Open state; either way the object is dropped and Nothing is returned.
                If Not oNewConn Is Nothing Then
                    If oNewConn.State = ConnectionState.Open Then
                        oNewConn.Close()
                    End If
                End If
            Catch ex As Exception
            End Try
            oNewConn = Nothing
        End If
        '
        If oNewConn Is Nothing Then
            Return Nothing
        End If
        '
        'Opened OK. Remove connection blockers
        Try
            ' Runs the stored procedure [dbo].[ky_NETSPRemoveBlockers] once for each new
            ' connection, with the sam.ini timeout. Every failure here is swallowed, including a
            ' missing procedure, so the connection is returned even when the call did nothing.
            If Not oNewConn Is Nothing Then
                If oNewConn.State = ConnectionState.Open Then
                    Dim oCmd2 As OleDb.OleDbCommand = Nothing
                    Try
                        oCmd2 = New OleDb.OleDbCommand("[dbo].[ky_NETSPRemoveBlockers]", oNewConn)
                        oCmd2.CommandType = CommandType.StoredProcedure
                        oCmd2.CommandTimeout = mnCommandTimeout
                    Catch ex As Exception
                        Try
                            oCmd2.Dispose()
                            oCmd2 = Nothing
                        Catch ex1 As Exception
                        End Try
                    End Try
                    If Not oCmd2 Is Nothing Then
                        Try
                            oCmd2.ExecuteNonQuery()
                        Catch
                        End Try
                        Try
                            oCmd2.Dispose()
                        Catch
                        End Try
                        oCmd2 = Nothing
                    End If
                End If
            End If
        Catch
        End Try
        ' Clearing also replaces the exception list, so exceptions gathered while dropping an old
        ' connection are gone once a new one opens.
        ClearKHError()
        moConn = oNewConn
        Return oNewConn
        '
    End Function
    ''' <summary>
    ''' Runs a SQL text query and keeps the first result table as the cursor for ReadFirst, ReadNext
    ''' and RowItemString, positioned on row 0 when there is one. It returns True even when the
    ''' query returns no rows, and False when there is no connection or the query fails, with
    ''' DataError and the SQL text in KHError. The query runs outside any transaction, and the
    ''' adapter's command keeps its default timeout because mnCommandTimeout is not applied here.
    ''' </summary>
    Public Function GetSQLTable(ByVal strSQL As String) As Boolean
        Dim oAdp As OleDb.OleDbDataAdapter
        Dim oCon As OleDb.OleDbConnection
        Dim oDs As DataSet
        '
        If Not (moRow Is Nothing) Then
            Try
                moRow = Nothing
            Catch ex As Exception
            End Try
        End If
        If Not (moTable Is Nothing) Then
            Try
                moTable.Dispose()
                moTable = Nothing
            Catch ex As Exception
            End Try
        End If
        mnTableRowIndex = 0
        '
        oCon = EvlavelConnection()
        If (oCon Is Nothing) Then
            Return False
        End If
        oAdp = Nothing
        oDs = Nothing
        SetKHError(KHErrorCodes.DataError, "Unable to run query")
        Try
            oAdp = New OleDb.OleDbDataAdapter(strSQL, oCon)
            oDs = New DataSet
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString & " - " & ex.Message & vbCrLf & vbCrLf & strSQL
            Try
                oDs.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                oAdp.Dispose()
            Catch ex2 As Exception
            End Try
            oAdp = Nothing
            oDs = Nothing
            Return False
        End Try
        If oAdp Is Nothing Then
            Try
                oDs.Dispose()
            Catch ex As Exception
            End Try
            oDs = Nothing
            Return False
        End If
        SetKHError(KHErrorCodes.DataError, "Unable to retrieve data")
        Try
            ' AddWithKey also loads key and column schema, so primary keys and column constraints
            ' are set on the filled table, and Passthrough keeps the result's own column names.
            oAdp.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oAdp.MissingMappingAction = MissingMappingAction.Passthrough
            oAdp.Fill(oDs)
        Catch ex As Exception
            msError = msError & vbCrLf & ex.ToString & " - " & ex.Message & vbCrLf & vbCrLf & strSQL
            oDs = Nothing
            oAdp.Dispose()
            oAdp = Nothing
            Return False
        End Try
        oAdp.Dispose()
        oAdp = Nothing
        ' Statements that return no result set, such as an UPDATE, leave the data set with no
        ' tables and end here with DataError.
        If oDs.Tables.Count = 0 Then
            SetKHError(KHErrorCodes.DataError, "No tables returned")
            oDs.Dispose()
            Return False
        End If
        ' Only the first result set is kept; the table stays reachable through moTable after the
        ' data set is disposed below.
        moTable = oDs.Tables(0)
        mnTableRowIndex = 0
        If moTable.Rows.Count > 0 Then
            Try
                moRow = moTable.Rows(0)
            Catch ex As Exception

            End Try
        End If
        '
        oDs.Dispose()
        ClearKHError()
        Return True
        '
    End Function

    ''' <summary>
    ''' Moves the cursor back to row 0 and returns True, or returns False when there is no table or
    ''' it is empty. An empty table is disposed, so every later cursor call also reports no data
    ''' until GetSQLTable runs again.
    ''' </summary>
    Public Function ReadFirst() As Boolean
        moRow = Nothing
        Dim nCount As Integer
        '
        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return False
        End If
        '
        nCount = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception
        End Try
        '
        If nCount = 0 Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception
            End Try
            Return False
        End If
        '
        mnTableRowIndex = 0
        moRow = moTable.Rows(mnTableRowIndex)
        Return True
        '
    End Function

    ''' <summary>
    ''' Moves to the next row and returns True, boxed in an Object. Past the last row it disposes
    ''' the table and returns False, and ReadFirst cannot restart after that. A loop reads row 0
    ''' after GetSQLTable or ReadFirst, then calls ReadNext until it returns False. Example: with 3
    ''' rows the index becomes 1 and 2 with True, and the third call reaches 3, which is not below
    ''' the count, so it returns False.
    ''' </summary>
    Public Function ReadNext() As Object
        moRow = Nothing
        Dim nCount As Integer
        '
        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return False
        End If
        '
        nCount = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception
        End Try
        '
        mnTableRowIndex += 1
        If mnTableRowIndex >= nCount Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception
            End Try
            Return False
        End If
        '
        moRow = moTable.Rows(mnTableRowIndex)
        Return True
        '
    End Function

    ''' <summary>
    ''' Returns a column of the current row as a String, despite the Object return type. DBNull
    ''' gives an empty string and a DateTime gives 17 digits in the pattern yyyyMMddHHmmssfff, year
    ''' down to milliseconds, so such values sort correctly as text; other types use ToString. An
    ''' unknown column name makes both lookups throw, and the result is then an empty string.
    ''' </summary>
    Public Function RowItemString(ByVal sItemName As String) As Object
        Dim dValue As Date
        Dim nCount As Integer
        Dim sValue As String
        '
        'Read from the current row first
        If Not (moRow Is Nothing) Then
            Try
                sValue = ""
                Select Case moRow(sItemName).GetType().ToString()
                    Case "System.DBNull"
                        sValue = ""
                    Case "System.DateTime"
                        dValue = CDate(moRow(sItemName))
                        sValue = dValue.ToString("yyyyMMddHHmmssfff")
                    Case Else
                        sValue = moRow(sItemName).ToString()
                End Select
                Return sValue
            Catch ex As Exception
            End Try
        End If
        '
        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return ""
        End If
        '
        nCount = 0
        ' Reached when there is no current row or the typed read above threw. An index at or past
        ' the row count disposes the table, as ReadNext does, and the index path below uses plain
        ' ToString, so a date comes back in the current culture's format.
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception
        End Try
        '
        If mnTableRowIndex >= nCount Then
            Try
                moTable.Dispose()
                moTable = Nothing
                mnTableRowIndex = 0
            Catch ex As Exception
            End Try
            Return ""
        End If
        '
        sValue = ""
        Try
            sValue = moTable.Rows(mnTableRowIndex)(sItemName).ToString()
        Catch ex As Exception
        End Try
        Return sValue
        '
    End Function

    ''' <summary>
    ''' Runs SQL text with ExecuteNonQuery on the shared connection, outside any transaction and
    ''' with the sam.ini timeout, and discards the row count. It returns False only when no
    ''' connection is available. A failure is logged through LogError, recorded as CommandFailure
    ''' and rethrown, so callers must catch it.
    ''' </summary>
    Public Function RunSQLCommand(ByVal strSQL As String) As Boolean
        Dim oCmd As OleDb.OleDbCommand
        Dim oCon As OleDb.OleDbConnection = EvlavelConnection()
        If oCon Is Nothing Then Return False
        '
        SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")
        Try
            oCmd = New OleDb.OleDbCommand(strSQL, oCon)
        Catch ex As Exception
            Try
                LogError(ex)
            Catch
            End Try
            msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
            oCmd = Nothing
            Throw ex
        End Try
        '
        SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command")
        Try
            oCmd.CommandTimeout = mnCommandTimeout
            oCmd.ExecuteNonQuery()
        Catch ex As Exception
            Try
                LogError(ex)
            Catch
            End Try
            msError = msError & vbCrLf & ex.ToString & " - " & ex.Message
            oCmd.Dispose()
            oCmd = Nothing
            Throw ex
        End Try
        '
        oCmd.Dispose()
        oCmd = Nothing
        ClearKHError()
        Return True
        '
    End Function

    ''' <summary>
    ''' Drops the cursor and closes and disposes the shared connection; the next data call opens a
    ''' fresh one through EvlavelConnection, which also runs the blocker cleanup again. The settings
    ''' and the connection string are kept.
    ''' </summary>
    Public Sub CloseConnection()
        moRow = Nothing
        '
        'Close table
        If Not (moTable Is Nothing) Then
            Try
                moTable.Dispose()
            Catch ex As Exception
            End Try
            Try
                moTable = Nothing
            Catch ex As Exception
            End Try
        End If
        '
        'Close connection
        If Not (moConn Is Nothing) Then
            Try
                moConn.Close()
            Catch ex As Exception
            End Try
            Try
                moConn.Dispose()
            Catch ex As Exception
            End Try
            moConn = Nothing
        End If
        '
    End Sub

    ''' <summary>
    ''' Runs a stored procedure with no parameters and returns its first result set as a DataTable,
    ''' inside a transaction at the sam.ini isolation level. It returns Nothing when no connection
    ''' is available, and any failure is logged, rolled back and rethrown. With bKeepConnectionOpen
    ''' False the connection is closed and disposed afterwards, and the next call opens a new one.
    ''' </summary>
    Public Function FillDataTable(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataTable


        'Set oTable
        Dim oTable As DataTable = Nothing

        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Dim da As OleDb.OleDbDataAdapter
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            ' cmd is still Nothing when the command constructor itself threw, so this Dispose
            ' throws and the catch records that secondary exception in KHError; the original
            ' exception is then logged and rethrown.
            Try
                cmd.Dispose()
            Catch ex1 As Exception
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try
            Try
                LogError(ex)
            Catch
            End Try

            'Error
            Throw ex
        End Try

        'Create the data adapter
        da = Nothing
        Try
            da = New OleDb.OleDbDataAdapter()
            da.SelectCommand = cmd
        Catch ex As Exception
            Try
                LogError(ex)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                cmd.Dispose()
            Catch
            End Try

            Try
                da.Dispose()
            Catch
            End Try

            'Error
            Throw ex
        End Try

        'Start transaction
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Set transaction
                da.SelectCommand.Transaction = oTrans
                ' The 120-second timeout replaces the sam.ini value set when the command was
                ' created, so LockTimeOut has no effect on the Fill methods.
                da.SelectCommand.CommandTimeout = 120
                da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                da.MissingMappingAction = MissingMappingAction.Passthrough

                'Run the command
                oTable = New DataTable
                da.Fill(oTable)

                'Commit transaction
                oTrans.Commit()
            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    ' Rollback comes before LogError, so the error-log insert that LogError makes
                    ' through ExecuteNonQuery is not undone with it. That insert runs on the same
                    ' shared connection, which is still open because it is disposed only
                    ' afterwards.
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    LogError(ex)
                Catch

                End Try

                'Destroy table
                Try
                    oTable.Dispose()
                Catch

                End Try
                oTable = Nothing

                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                ' The shared connection is disposed before the exception is rethrown. moConn still
                ' refers to it, but its state is no longer Open, so the next EvlavelConnection
                ' call builds a fresh one.
                Try
                    conn.Dispose()
                Catch

                End Try

                'Error
                Throw ex

            Finally

                ' The Finally block also runs after the Catch has rethrown, so cmd and da are
                ' disposed a second time, which the empty catches absorb. With bKeepConnectionOpen
                ' True the connection stays open as the shared one for later calls.
                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If

            End Try
        End Using

        Return oTable

    End Function

    ''' <summary>
    ''' Same as the overload above, with parameters added. OLE DB binds stored procedure parameters
    ''' by position, so the array order must match the procedure's declared order, whatever the
    ''' names are. AddRange attaches the parameter objects to this command, and a parameter cannot
    ''' belong to two commands' collections at once, so pass new parameter objects to each call.
    ''' </summary>
    Public Function FillDataTable(ByVal procedureName As String, ByVal parameters As OleDb.OleDbParameter(), Optional ByVal bKeepConnectionOpen As Boolean = True) As DataTable

        'Set oTable
        Dim oTable As DataTable = Nothing

        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Dim da As OleDb.OleDbDataAdapter
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                cmd.Dispose()
            Catch ex1 As Exception
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try
            Try
                LogError(ex)
            Catch
            End Try

            'Error
            Throw ex
        End Try

        'Add parameters
        If Not parameters Is Nothing Then

            ' Parameters are added outside the Try below, so a bad parameter array throws from
            ' here with no logging or KHError entry.
            cmd.Parameters.AddRange(parameters)

        End If

        'Create the data adapter
        da = Nothing
        Try
            da = New OleDb.OleDbDataAdapter()
            da.SelectCommand = cmd
        Catch ex As System.Exception
            Try
                LogError(ex)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                cmd.Dispose()
            Catch
            End Try

            Try
                da.Dispose()
            Catch
            End Try

            'Error
            Throw ex
        End Try

        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Set transaction
                da.SelectCommand.Transaction = oTrans
                da.SelectCommand.CommandTimeout = 120
                da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                da.MissingMappingAction = MissingMappingAction.Passthrough

                'Run the command
                oTable = New DataTable()
                da.Fill(oTable)

                'Commit transaction
                oTrans.Commit()

            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    LogError(ex)
                Catch

                End Try

                'Destroy table
                Try
                    oTable.Dispose()
                Catch

                End Try
                oTable = Nothing

                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                Try
                    conn.Dispose()
                Catch

                End Try

                'Error
                Throw ex

            Finally

                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If

            End Try
        End Using

        Return oTable

    End Function

    ''' <summary>
    ''' Runs a stored procedure with no parameters and returns all of its result sets, one DataTable
    ''' per result set in order, inside a transaction at the sam.ini isolation level. Failure
    ''' handling and the bKeepConnectionOpen rule are the same as in FillDataTable.
    ''' </summary>
    Public Function FillDataSet(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        'Set oSet
        Dim oSet As DataSet = Nothing

        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Dim da As OleDb.OleDbDataAdapter
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try

            'Error
            Throw ex
        End Try

        'Create the data adapter
        da = Nothing
        Try
            da = New OleDb.OleDbDataAdapter()
            da.SelectCommand = cmd
        Catch ex As Exception
            Try
                LogError(ex)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                cmd.Dispose()
            Catch
            End Try

            Try
                da.Dispose()
            Catch
            End Try

            'Error
            Throw ex
        End Try

        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Set transaction
                da.SelectCommand.Transaction = oTrans
                da.SelectCommand.CommandTimeout = 120
                da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                da.MissingMappingAction = MissingMappingAction.Passthrough

                'Run the command
                oSet = New DataSet()
                ' Fill names the tables Table, Table1, Table2 and so on, so callers pick result
                ' sets by index or by these names.
                da.Fill(oSet)

                'Commit transaction
                oTrans.Commit()

            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    LogError(ex)
                Catch

                End Try

                'Destroy data set
                Try
                    oSet.Dispose()
                Catch

                End Try
                oSet = Nothing

                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                Try
                    conn.Dispose()
                Catch

                End Try

                'Error
                Throw ex

            Finally

                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If

            End Try
        End Using

        Return oSet

    End Function

    ''' <summary>
    ''' Parameters follow the same rules as in the FillDataTable overload with parameters: binding
    ''' is by position, and each call needs fresh parameter objects.
    ''' </summary>
    Public Function FillDataSet(ByVal procedureName As String, ByVal parameters As OleDb.OleDbParameter(), Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        'Set oSet
        Dim oSet As DataSet = Nothing

        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Dim da As OleDb.OleDbDataAdapter
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try

            'Error
            Throw ex
        End Try

        'Add parameters
        If Not parameters Is Nothing Then

            cmd.Parameters.AddRange(parameters)

        End If

        'Create the data adapter
        da = Nothing
        Try
            da = New OleDb.OleDbDataAdapter()
            da.SelectCommand = cmd
        Catch ex As System.Exception
            Try
                LogError(ex)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                cmd.Dispose()
            Catch
            End Try

            Try
                da.Dispose()
            Catch
            End Try

            'Error
            Throw ex
        End Try

        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Set transaction
                da.SelectCommand.Transaction = oTrans
                da.SelectCommand.CommandTimeout = 120
                da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                da.MissingMappingAction = MissingMappingAction.Passthrough

                'Run the command
                oSet = New DataSet()
                da.Fill(oSet)

                'Commit transaction
                oTrans.Commit()

            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    LogError(ex)
                Catch

                End Try

                'Destroy data set
                Try
                    oSet.Dispose()
                Catch

                End Try
                oSet = Nothing

                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                Try
                    conn.Dispose()
                Catch

                End Try

                'Error
                Throw ex

            Finally

                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    da.Dispose()
                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If

            End Try
        End Using

        Return oSet

    End Function

    ''' <summary>
    ''' Runs a stored procedure with no parameters and returns the first column of the first row,
    ''' inside a transaction committed before returning. It returns Nothing both when no connection
    ''' is available and when the procedure returns no rows, while a database NULL comes back as
    ''' DBNull, so callers must test for both. Failures are logged, rolled back, recorded as
    ''' CommandFailure and rethrown after the shared connection is disposed.
    ''' </summary>
    Public Function ExecuteScalar(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            Try
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try

            'Error
            Throw ex
        End Try

        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Dim oValue As Object
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Set transaction
                cmd.Transaction = oTrans

                'Run the command
                oValue = cmd.ExecuteScalar()

                'Commit transaction
                oTrans.Commit()

            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    LogError(ex)
                Catch

                End Try

                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try

                Try
                    conn.Dispose()
                Catch

                End Try

                'Error
                Throw ex

            Finally

                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()
                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If

            End Try
        End Using

        Return oValue

    End Function

    ''' <summary>
    ''' Unlike the Fill overloads, this one adds the parameters inside the transaction's Try, so a
    ''' bad parameter array is caught, rolled back, logged and rethrown like any failed call. The
    ''' positional binding rule and the rule of fresh parameter objects per call still apply.
    ''' </summary>
    Public Function ExecuteScalar(ByVal procedureName As String, ByVal parameters As OleDb.OleDbParameter(), Optional ByVal bKeepConnectionOpen As Boolean = True) As Object


        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception

            Try
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch ex2 As Exception
                End Try

                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try


            Throw ex
        End Try


        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Dim oValue As Object
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Add parameters
                If Not parameters Is Nothing Then

                    cmd.Parameters.AddRange(parameters)

                End If

                'Set transaction
                cmd.Transaction = oTrans

                'Run the command
                oValue = cmd.ExecuteScalar()

                'Commit transaction
                oTrans.Commit()

            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    LogError(ex)
                Catch

                End Try

                'Cleanup
                Try
                    cmd.Dispose()

                Catch

                End Try

                Try
                    conn.Dispose()

                Catch

                End Try

                'Error
                Throw ex

            Finally

                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()

                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()

                    Catch

                    End Try
                End If

            End Try
        End Using

        Return oValue

    End Function
    ''' <summary>
    ''' Runs SQL text, not a stored procedure, inside a transaction and returns the number of rows
    ''' affected; -1 means no connection was available. The CurrentHandlerCode setter uses it.
    ''' Failures are handled as in ExecuteNonQuery: logged, rolled back, recorded and rethrown after
    ''' the shared connection is disposed.
    ''' </summary>
    Private Function ExecuteStatement(ByVal sStatement As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        '
        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return -1
        '
        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Try
            cmd = New OleDb.OleDbCommand(sStatement, conn)
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            '
            Try
                cmd.Dispose()

            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try
            '
            'Error
            Throw ex
            '
        End Try
        '
        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
            '
        End If
        '
        'Start transaction
        Dim nRows As Integer
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try
                '
                'Set transaction
                cmd.Transaction = oTrans
                '
                'Run the command
                nRows = cmd.ExecuteNonQuery()
                '
                'Commit transaction
                oTrans.Commit()
                '
            Catch ex As Exception
                '
                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                '
                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try
                '
                'Log error
                Try
                    LogError(ex)
                Catch

                End Try
                '
                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try
                Try
                    conn.Dispose()
                Catch

                End Try
                '
                'Error
                Throw ex
                '
            Finally
                '
                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If
                '
                Try
                    cmd.Dispose()
                Catch

                End Try
                '
                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If
                '
            End Try
        End Using
        '
        Return nRows
        '
    End Function
    ''' <summary>
    ''' Runs a stored procedure with no parameters inside a transaction and returns the row count
    ''' the provider reports. It returns -1 without an error when no connection can be opened. The
    ''' provider also reports -1 when the procedure sends no count, for example under SET NOCOUNT
    ''' ON, so KHErrorCode tells the two apart: it stays 0 after a successful call, because
    ''' EvlavelConnection cleared it.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        '
        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return -1
        '
        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception
            '
            Try
                cmd.Dispose()

            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try
            '
            'Error
            Throw ex
            '
        End Try
        '
        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
            '
        End If
        '
        'Start transaction
        Dim nRows As Integer
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try
                '
                'Set transaction
                cmd.Transaction = oTrans
                '
                'Run the command
                nRows = cmd.ExecuteNonQuery()
                '
                'Commit transaction
                oTrans.Commit()
                '
            Catch ex As Exception
                '
                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                '
                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try
                '
                'Log error
                Try
                    LogError(ex)
                Catch

                End Try
                '
                'Cleanup
                Try
                    cmd.Dispose()
                Catch

                End Try
                Try
                    conn.Dispose()
                Catch

                End Try
                '
                'Error
                Throw ex
                '
            Finally
                '
                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If
                '
                Try
                    cmd.Dispose()
                Catch

                End Try
                '
                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()
                    Catch

                    End Try
                End If
                '
            End Try
        End Using
        '
        Return nRows
        '
    End Function

    ''' <summary>
    ''' The overload LogError uses to run spInsertErrorLog. Parameters are added inside the
    ''' transaction's Try, as in ExecuteScalar with parameters.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal procedureName As String, ByVal parameters As OleDb.OleDbParameter(), Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        '
        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return -1
        '
        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception

            Try
                cmd.Dispose()

            Catch ex1 As Exception
                Try
                    ' Same guard as in the Catch further down, applied to the cleanup exception.
                    If Not (procedureName = "spInsertErrorLog") Then
                        LogError(ex1)
                    End If

                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try

            'Error
            Throw ex
        End Try

        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Dim nRows As Integer
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Add parameters
                If Not parameters Is Nothing Then

                    cmd.Parameters.AddRange(parameters)

                End If

                'Set transaction
                cmd.Transaction = oTrans

                'Run the command
                nRows = cmd.ExecuteNonQuery()

                'Commit transaction
                oTrans.Commit()

            Catch ex As Exception

                'Set failure reason
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                'Rollback on error
                Try
                    oTrans.Rollback()
                Catch

                End Try

                'Log error
                Try
                    ' A failure while writing the error log is not passed to LogError, which would
                    ' call this method again. The exception is rethrown, and LogError's own Catch
                    ' then writes the log file. The name comparison is exact and case-sensitive.
                    If Not (procedureName = "spInsertErrorLog") Then
                        LogError(ex)
                    End If

                Catch

                End Try

                'Cleanup
                Try
                    cmd.Dispose()

                Catch

                End Try

                Try
                    conn.Dispose()

                Catch

                End Try

                'Error
                Throw ex

            Finally

                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()

                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()

                    Catch

                    End Try
                End If

            End Try
        End Using
        '
        Return nRows
        '
    End Function


    Public Function ExecuteReader(ByVal procedureName As String, ByVal parameters As OleDb.OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As String

        Dim logoIsChanged As String = String.Empty

        'Check the connection
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing


        'Create the command
        Dim cmd As OleDb.OleDbCommand = Nothing
        Try
            cmd = New OleDb.OleDbCommand(procedureName, conn)
            cmd.CommandType = System.Data.CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As System.Exception

            Try
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1)
                Catch

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbCrLf & ex1.Message)
            End Try


            Throw ex
        End Try

        'Set connection open
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If

        'Start transaction
        Using oTrans As OleDb.OleDbTransaction = conn.BeginTransaction(moIsolationLevel)
            Try

                'Add parameter
                If Not parameters Is Nothing Then
                    cmd.Parameters.Add(parameters)
                End If
                cmd.Transaction = oTrans
                ' The reader must be closed before output parameters are read, because OLE DB
                ' fills them only after the reader is closed; the rows themselves are discarded. A
                ' DBNull output gives an empty string.
                cmd.ExecuteReader().Close()
                logoIsChanged = cmd.Parameters("@IsLogoChanged").Value.ToString()
                oTrans.Commit()
                ' Return runs the Finally block and then the Using disposal, after the Commit
                ' above.
                Return logoIsChanged
            Finally
                If Not bKeepConnectionOpen Then
                    Try
                        'Cleanup
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                        End If
                    Catch

                    End Try
                End If

                Try
                    cmd.Dispose()

                Catch

                End Try

                If Not bKeepConnectionOpen Then
                    Try
                        conn.Dispose()

                    Catch

                    End Try
                End If

            End Try
        End Using


    End Function

    ''' <summary>
    ''' Writes an exception to the database through spInsertErrorLog and returns OK. If that throws,
    ''' it appends a text report to a file and returns the file's path, or FAIL when neither works.
    ''' OK means only that ExecuteNonQuery did not throw; when no connection can be opened it
    ''' returns -1 without an exception, and OK is returned then too. The data methods here wrap
    ''' every call in a Try, so a failure in this method never replaces their own exception.
    ''' </summary>
    Public Function LogError(ByVal objEx As Exception) As String

        'Given a system exception, log that error in the error log database.
        'Return OK if succeed, otherwise the log file name or FAIL.
        'Set up the parameters
        Dim parameters As OleDb.OleDbParameter() = New OleDb.OleDbParameter(4) {}
        Dim sFile As String
        Dim sFolder As String
        Try
            'Parameters
            If Not String.IsNullOrEmpty(CurrentHandlerCode) Then
                ' The five parameters are bound by position, so their order here must match the
                ' declared parameter order of spInsertErrorLog.
                parameters(0) = New OleDb.OleDbParameter("@CurrentLogOn", CurrentHandlerCode)
            Else
                parameters(0) = New OleDb.OleDbParameter("@CurrentLogOn", "")
            End If
            Try
                ' The message is cut to the first 500 characters: a ToString of 500 characters
                ' passes whole, while one of 800 keeps characters 0 to 499.
                If objEx.ToString().Length() < 501 Then
                    parameters(1) = New OleDb.OleDbParameter("@ExceptionMessage", objEx.ToString())
                Else
                    parameters(1) = New OleDb.OleDbParameter("@ExceptionMessage", objEx.ToString.Substring(0, 500))
                End If
            Catch

            End Try
            parameters(2) = New OleDb.OleDbParameter("@Source", objEx.Source)
            If Not (objEx.TargetSite Is Nothing) Then
                parameters(3) = New OleDb.OleDbParameter("@MethodName", objEx.TargetSite.ToString())
            Else
                parameters(3) = New OleDb.OleDbParameter("@MethodName", String.Empty)
            End If

            ' The stack trace is passed whole, with no length limit like the one on the message.
            parameters(4) = New OleDb.OleDbParameter("@StackTrace", objEx.StackTrace)

            'Run it
            ExecuteNonQuery("spInsertErrorLog", parameters)

            Return "OK"
        Catch ex As System.Exception
            '
            'We were unable to save exception into database. Perhaps the DB is down.
            'Save the exception in a file.
            '
            'First try getting an app data folder
            '
            Try
                ' The first choice of folder is %AppData%\Evlavel\Errors\. The temp folder is
                ' used only if this one cannot be made. A message box appears only when neither
                ' folder can be made.
                sFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
                If Right(sFolder, 1) <> "\" Then sFolder += "\"
                sFolder += "Evlavel"
                If IO.Directory.Exists(sFolder) = False Then
                    IO.Directory.CreateDirectory(sFolder)
                End If
                sFolder += "\Errors"
                If IO.Directory.Exists(sFolder) = False Then
                    IO.Directory.CreateDirectory(sFolder)
                End If
                sFolder += "\"
            Catch ex2 As Exception
                sFolder = ""
            End Try
            If sFolder = "" Then
                '
                'No luck. Fall back to temp path
                '
                Try
                    ' Same Evlavel and Errors subfolders, created under the temp path instead of
                    ' the roaming application data folder.
                    sFolder = IO.Path.GetTempPath
                    If Right(sFolder, 1) <> "\" Then sFolder += "\"
                    sFolder += "Evlavel"
                    If IO.Directory.Exists(sFolder) = False Then
                        IO.Directory.CreateDirectory(sFolder)
                    End If
                    sFolder += "\Errors"
                    If IO.Directory.Exists(sFolder) = False Then
                        IO.Directory.CreateDirectory(sFolder)
                    End If
                    sFolder += "\"
                Catch
                    sFolder = ""
                    MsgBox("Unable to log error" & vbCrLf & vbCrLf & objEx.ToString)
                    Return "FAIL"
                End Try
            End If
            '
            'Create the file name
            sFile = sFolder & "LOGHandler" & CurrentHandlerCode & ".txt"
            '
            'Try to save exception in the file
            Try
                ' File name example: handler code H1 gives LOGHandlerH1.txt in the chosen folder,
                ' and an empty code gives LOGHandler.txt, so all reports for one handler code
                ' collect in one file. The file is created empty when missing and then opened for
                ' appending, so each report follows the earlier ones.
                If IO.File.Exists(sFile) = False Then
                    IO.File.Create(sFile).Close()
                End If
                ' Each report lists the time, the user id, the message, the source, the target
                ' method and the stack trace, each under its own heading; an exception while
                ' writing any of them makes the method return FAIL.
                Using writer As New IO.StreamWriter(sFile, True)
                    writer.WriteLine("")
                    writer.WriteLine("")
                    writer.WriteLine("This is the current Error Logged Time : ")
                    writer.WriteLine("---------------------------------------------")
                    writer.WriteLine(Date.Now())
                    writer.WriteLine()
                    writer.WriteLine()
                    writer.WriteLine("This is the current Logged UserID : ")
                    writer.WriteLine("-------------------------------------------")
                    writer.WriteLine(intUserId.ToString())
                    writer.WriteLine()
                    writer.WriteLine()
                    writer.WriteLine("This is the current Error Message : ")
                    writer.WriteLine("--------------------------------------------")
                    writer.Write(objEx.Message)
                    writer.WriteLine()
                    writer.WriteLine()
                    writer.WriteLine("This is the current Source Error Log : ")
                    writer.WriteLine("-------------------------------------------")
                    writer.WriteLine(objEx.Source.ToString())
                    writer.WriteLine()
                    writer.WriteLine()
                    writer.WriteLine("This is the current TargetSite Error Log : ")
                    writer.WriteLine("-----------------------------------------------")
                    writer.WriteLine(objEx.TargetSite.ToString())
                    writer.WriteLine()
                    writer.WriteLine()
                    writer.WriteLine("This is the current StackTrace Error Log : ")
                    writer.WriteLine("-----------------------------------------------")
                    writer.Write(objEx.StackTrace.ToString())
                End Using

            Catch
                Return "FAIL"
            End Try
            Return sFile
        End Try
    End Function
#End Region

#Region "Exception repoting"

    ''' <summary>
    ''' Returns the live list, not a copy. ClearKHError replaces rather than clears it, so fetch it
    ''' right after the failing call to see that call's exceptions.
    ''' </summary>
    Public Function ExceptionList() As List(Of Exception)
        If moExceptionList Is Nothing Then
            Return New List(Of Exception)
        Else
            Return moExceptionList
        End If
    End Function

#End Region

#Region "Console"
    ''' <summary>
    ''' Reads any key from console.ini. It returns an empty string when no console.ini was found,
    ''' the key is missing or the key is empty, so these three cases look the same. Values are cut
    ''' to 255 characters.
    ''' </summary>
    Public Function GetConsoleValue(ByVal sSection As String, ByVal sValue As String) As String
        '
        'Check the console
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        If msEvlavelConsole = "" Then Return ""
        '
        'Read value from console file
        Dim sTemp As String = Space(256)
        Dim nSize As Integer = 256
        Dim nLen As Integer = GetPrivateProfileString(sSection, sValue, "", sTemp, nSize, msEvlavelConsole)
        sTemp = Left$(sTemp, nLen)
        If String.IsNullOrEmpty(sTemp) Then sTemp = ""
        '
        'Send it back
        Return sTemp
        '
    End Function

    ''' <summary>
    ''' Writes a key to console.ini and returns the result of WritePrivateProfileString. If the file
    ''' was deleted after it was found, an empty one is first created at the same path; a missing
    ''' folder makes WriteAllText throw to the caller.
    ''' </summary>
    Public Function SetConsoleValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean
        '
        'Check the console
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return False
        If msEvlavelConsole = "" Then Return False
        '
        If Not IO.File.Exists(msEvlavelConsole) Then
            IO.File.WriteAllText(msEvlavelConsole, "")
        End If
        '
        'Write it
        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelConsole)
        '
    End Function
#End Region

#Region "SAM"
    ''' <summary>
    ''' Same as GetConsoleValue, but against sam.ini; it returns an empty string when sam.ini was
    ''' not found at construction.
    ''' </summary>
    Public Function GetSAMValue(ByVal sSection As String, ByVal sValue As String) As String
        '
        'Check the SAM file
        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""
        If msEvlavelSAMIni = "" Then Return ""
        '
        'Read value from SAM file
        Dim sTemp As String = Space(256)
        Dim nSize As Integer = 256
        Dim nLen As Integer = GetPrivateProfileString(sSection, sValue, "", sTemp, nSize, msEvlavelSAMIni)
        sTemp = Left$(sTemp, nLen)
        If String.IsNullOrEmpty(sTemp) Then sTemp = ""
        '
        'Send it back
        Return sTemp
        '
    End Function

    ''' <summary>
    ''' Same as SetConsoleValue, but against sam.ini. The constructor has already read its settings,
    ''' so a value written here takes effect only in instances created afterwards.
    ''' </summary>
    Public Function SetSAMValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean
        '
        'Check the SAM file
        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return False
        If msEvlavelSAMIni = "" Then Return False
        '
        If Not IO.File.Exists(msEvlavelSAMIni) Then
            IO.File.WriteAllText(msEvlavelSAMIni, "")
        End If
        '
        'Write it
        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelSAMIni)
        '
    End Function

#End Region

#Region "INI"

    ''' <summary>
    ''' Reads a key from an INI file located by Where. With ExePath or ConsolePath the name is
    ''' joined to the folder of sam.ini or console.ini, and .ini is appended unless the name already
    ''' contains .ini anywhere, ignoring case: settings becomes settings.ini, while Settings.INI or
    ''' a.ini.bak is kept as it is. AbsolutePath uses IniFile unchanged. A missing file gives an
    ''' empty string, and nothing is created.
    ''' </summary>
    Public Function GetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String) As String

        Select Case Where

            Case INIFileLocations.ExePath

                If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""

                Try
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                        IniFile += ".ini"
                    End If
                    IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) & IniFile
                Catch
                End Try

            Case INIFileLocations.ConsolePath

                If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""

                ' This branch has no Try, unlike the ExePath branch, so a Nothing IniFile throws
                ' to the caller.
                If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    IniFile += ".ini"
                End If
                IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) & IniFile

        End Select

        Try
            ' A name without a folder is looked up by the Win32 profile calls in the Windows
            ' folder, but by File.Exists in the current directory. For both to see the same file,
            ' AbsolutePath callers should pass a full path.
            If Not IO.File.Exists(IniFile) Then Return ""
        Catch
            Return ""
        End Try

        Dim sTemp As String = Space(256)
        Dim nSize As Integer = 256
        '
        Dim nLen As Integer = GetPrivateProfileString(sSection, sValue, "", sTemp, nSize, IniFile)
        '
        sTemp = Left$(sTemp, nLen)
        If String.IsNullOrEmpty(sTemp) Then sTemp = ""
        '
        Return sTemp

    End Function

    ''' <summary>
    ''' Writes a key to an INI file located as in GetINIValue, first creating an empty file when it
    ''' is missing, and reports the outcome as a SetIniErrors value instead of throwing. The second
    ''' existence check tells a file that still could not be created apart from an exception during
    ''' the check.
    ''' </summary>
    Public Function SetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As SetIniErrors

        Select Case Where
            Case INIFileLocations.ExePath
                If String.IsNullOrEmpty(msEvlavelSAMIni) Then
                    Return SetIniErrors.SAMIniNotSet
                End If
                Try
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                        IniFile += ".ini"
                    End If
                    IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) & IniFile
                Catch
                    Return SetIniErrors.CannotDetermineIniFileOnSAMPath
                End Try
            Case INIFileLocations.ConsolePath
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    Return SetIniErrors.ConsoleIniNotSet
                End If
                Try
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
                        IniFile += ".ini"
                    End If
                    IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) & IniFile
                Catch
                    Return SetIniErrors.CannotDetermineIniFileOnConsolePath
                End Try
        End Select
        Try
            If Not IO.File.Exists(IniFile) Then
                ' WriteAllText creates the file but not its folder, so a missing folder throws and
                ' is reported as CannotDetermineIniFileExistence.
                IO.File.WriteAllText(IniFile, "")
            End If
        Catch
            Return SetIniErrors.CannotDetermineIniFileExistence
        End Try
        Try
            If Not IO.File.Exists(IniFile) Then
                Return SetIniErrors.IniFileDoesNotExist
            End If
        Catch
            Return SetIniErrors.CannotDetermineIniFileExistence
        End Try
        '
        Try
            ' WritePrivateProfileString returns False on failure, which gives WriteFailureFalse;
            ' an exception from the call itself gives WriteFailureCatch.
            If WritePrivateProfileString(sSection, sValue, sContent, IniFile) = True Then
                Return SetIniErrors.Success
            Else
                Return SetIniErrors.WriteFailureFalse
            End If
        Catch
            Return SetIniErrors.WriteFailureCatch
        End Try
    End Function

#End Region

#Region "Common dispose actions"


    ''' <summary>
    ''' Set once Dispose has run, so that a second call does nothing.
    ''' </summary>
    Private disposedValue As Boolean        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The cursor table and the shared connection are released only on the disposing path.
        ' Nothing else reads disposedValue, so a data call made afterwards finds moConn Nothing
        ' and opens a new connection through EvlavelConnection.
        If Not Me.disposedValue Then
            If disposing Then
                'Close table and connection
                If Not moTable Is Nothing Then
                    Try
                        moTable.Dispose()
                    Catch ex As Exception
                    End Try
                    moTable = Nothing
                End If

                If Not moConn Is Nothing Then
                    Try
                        moConn.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        moConn.Dispose()
                    Catch ex As Exception
                    End Try
                    moConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
