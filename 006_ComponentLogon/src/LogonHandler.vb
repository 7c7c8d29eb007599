' Decides whether the current Windows user on this machine can be logged on without a prompt, by
' checking values stored in the database against values stored in the user's registry, compared
' through HMAC-SHA512 hashes. LogonToEvlavel opens the database connection, reads the CK, finds a
' handler name in the registry, reads that handler's logon row, and then runs two hash checks
' built by HashString with the CK as part of the key. GetAppRegistryKey supplies the root registry
' key, and CKName adds the domain and machine to the second hash key. The result is returned as a
' Boolean, while the shared nPrivileges and sHandler hold the privilege bits and the handler name
' for callers. The connection is closed before each Return that follows its opening.
Imports GalvoNix
Imports Microsoft.Win32.Registry
Imports System.Security.Principal
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text

Public Class LogonHandler
    ''' <summary>
    ''' Set from the handler row's BitWiseID column and reset to 0 on the failures after the handler
    ''' lookup, so it only means something after a True result.
    ''' </summary>
    Public Shared Property nPrivileges As Long = 0
    ''' <summary>
    ''' Keeps the handler name found by the last LogonToEvlavel call, so callers can read which
    ''' handler was used.
    ''' </summary>
    Public Shared Property sHandler As String = ""

    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String) As Boolean

        Dim oRegKeyForWindow As RegistryKey
        Dim ds As DataSet = Nothing
        Dim dr As DataRow = Nothing
        ' Part of the key for every HashString call, so a different CK changes every expected
        ' hash.
        Dim sCK As String
        Dim bEvlavelLogon As Boolean
        Dim sSupervisor As String = ""
        Dim sPasswordHash As String = ""
        Dim sIsRegistered As String = ""

        'Get the registry tree
        Dim oRegKeyApp As RegistryKey = GetAppRegistryKey(sApplicationName)

        DBCode.OpenDBConnection(sApplicationName)

        'Get the CK
        sCK = ""
        ' Any failure of the CK query leaves dr Nothing and sCK empty, and the check below turns
        ' that into a False result.
        Try
            ds = DBCode.FillDataSetStayConnected("[dbo].[ky_NETGetCK]", sApplicationName)
            dr = ds.Tables(0).Rows(0)
        Catch ex As Exception
        End Try
        Try
            If Not dr Is Nothing Then
                sCK = CStr(dr("CK"))
                dr = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Catch ex As Exception
        End Try

        If sCK = "" Then
            'Without the CK no registration can be verified
            DBCode.CloseDBConnection()
            Return False
        End If

        bEvlavelLogon = False
        Dim ThisProcess As Process = Process.GetCurrentProcess()
        ' The per-session CURRENTLYRUNNING key is only read when a KHFramework process runs in
        ' this process's session. Such processes in other sessions, for example other users on the
        ' same host, are ignored.
        For Each oProcess As Process In Process.GetProcessesByName("KHFramework")
            If oProcess.SessionId = ThisProcess.SessionId Then
                bEvlavelLogon = True
                Exit For
            End If
        Next

        'Look for a Stored Handler
        oRegKeyForWindow = Nothing
        If bEvlavelLogon Then
            Try
                oRegKeyForWindow = oRegKeyApp.OpenSubKey("CURRENTLYRUNNING", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
        End If

        'Get the subkey for the Server
        Dim oRegKeyServer As RegistryKey = Nothing
        Try
            ' Values are kept per server and then per database, so two databases on one server
            ' keep separate handlers and confirmations.
            oRegKeyServer = oRegKeyApp.OpenSubKey(DBCode.moKHD.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch
        End Try
        If oRegKeyServer Is Nothing Then
            Try
                oRegKeyServer = oRegKeyApp.CreateSubKey(DBCode.moKHD.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
        End If

        'get the subkey for the database
        Dim oRegKey As RegistryKey = Nothing
        Try
            oRegKey = oRegKeyServer.OpenSubKey(DBCode.moKHD.GalvoNixbase(), RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch
        End Try
        If oRegKey Is Nothing Then
            Try
                oRegKey = oRegKeyServer.CreateSubKey(DBCode.moKHD.GalvoNixbase(), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
        End If
        If oRegKey Is Nothing Then
            DBCode.CloseDBConnection()
            Return False
        End If

        ' Lookup order is CURRENTLYRUNNING, then database, then server, then application key. A
        ' value found at server or application level is copied into the database key, so the next
        ' call finds it at the most specific level. For example, a handler stored only under the
        ' application key is written to the database key on first use.
        If Not oRegKeyForWindow Is Nothing Then
            sHandler = CStr(oRegKeyForWindow.GetValue("KHDesktopHandler", ""))
        End If
        If sHandler = "" Then
            sHandler = CStr(oRegKey.GetValue("KHDesktopHandler", ""))
            If sHandler = "" Then
                sHandler = CStr(oRegKeyServer.GetValue("KHDesktopHandler", ""))
                If sHandler = "" Then
                    sHandler = CStr(oRegKeyApp.GetValue("KHDesktopHandler", ""))
                    If sHandler <> "" Then
                        oRegKey.SetValue("KHDesktopHandler", sHandler)
                    End If
                Else
                    oRegKey.SetValue("KHDesktopHandler", sHandler)
                End If
            End If
        End If

        'Check whether this PC has a stored handler to log on to Evlavel
        If sHandler = "" Then
            'No handler
            DBCode.CloseDBConnection()
            Return False
        End If

        Try
            ds = Nothing
            ' Runs the handler logon query for this application and handler.
            ds = DBCode.FillDataSetStayConnected("[dbo].[ky_NETGetHandlerLogon]", sApplicationName, sHandler)
            If ds.Tables.Count = 0 Then
                'Just in case there'd be a problem
                ds.Dispose()
                ds = Nothing
                DBCode.CloseDBConnection()
                Return False
            End If
            ' With no row, everything is blanked so the empty-password check below returns False.
            If ds.Tables(0).Rows.Count = 0 Then
                'The handler is not on the DB for this app
                sPasswordHash = ""
                sIsRegistered = ""
                sSupervisor = ""
                nPrivileges = 0
            Else
                ' Any missing column or failed conversion lands in the Catch below and gives
                ' False.
                sPasswordHash = CStr(ds.Tables(0).Rows(0).Item("Password"))
                sIsRegistered = CStr(ds.Tables(0).Rows(0).Item("Active"))
                sSupervisor = CStr(ds.Tables(0).Rows(0).Item("Supervisor"))
                nPrivileges = CLng(ds.Tables(0).Rows(0).Item("BitWiseID"))
            End If
        Catch ex As Exception
            nPrivileges = 0
            DBCode.CloseDBConnection()
            Return False
        End Try

        If sPasswordHash = "" Then
            'The handler has no logon on the DB for this app
            nPrivileges = 0
            DBCode.CloseDBConnection()
            Return False
        End If

        ' The Active column holds a hash rather than a flag. The handler is refused only when it
        ' equals the HMAC of "No" keyed by handler name and CK, and any other value passes this
        ' check.
        If sIsRegistered = HashString("No", sHandler, sCK) Then
            'This windows station is logged on, but is not registered to the database
            nPrivileges = 0
            DBCode.CloseDBConnection()
            Return False
        End If

        'Look for a Stored Confirmation
        sIsRegistered = ""
        If Not oRegKeyForWindow Is Nothing Then
            sIsRegistered = CStr(oRegKeyForWindow.GetValue("KHDesktopConfirmation", ""))
        End If
        If sIsRegistered = "" Then
            sIsRegistered = CStr(oRegKey.GetValue("KHDesktopConfirmation", ""))
            If sIsRegistered = "" Then
                sIsRegistered = CStr(oRegKeyServer.GetValue("KHDesktopConfirmation", ""))
                If sIsRegistered = "" Then
                    sIsRegistered = CStr(oRegKeyApp.GetValue("KHDesktopConfirmation", ""))
                    If sIsRegistered <> "" Then
                        oRegKey.SetValue("KHDesktopConfirmation", sIsRegistered)
                    End If
                Else
                    oRegKey.SetValue("KHDesktopConfirmation", sIsRegistered)
                End If
            End If
        End If
        If sIsRegistered <> HashString(sPasswordHash, CKName() & WindowsIdentity.GetCurrent().Name, sCK) Then
            'This windows station is logged on, but is not registered to the database
            nPrivileges = 0
            DBCode.CloseDBConnection()
            Return False
        End If

        DBCode.CloseDBConnection()

        Return True

    End Function
    ''' <summary>
    ''' Returns HKCU\Software\Evlavel\&lt;sApplicationName&gt;, creating any missing level. Returns
    ''' Nothing if a level can neither be opened nor created.
    ''' </summary>
    Private Shared Function GetAppRegistryKey(ByVal sApplicationName As String) As RegistryKey

        'Get the user Software subkey
        Dim oRegKeySoftware As RegistryKey = Nothing
        Try
            ' Read-write access is requested at each level because LogonToEvlavel creates subkeys
            ' and writes values under the returned key.
            oRegKeySoftware = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegKeySoftware Is Nothing Then
            Try
                oRegKeySoftware = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oRegKeySoftware Is Nothing Then Return Nothing

        'Get the subkey for Evlavel
        Dim oRegKeyEvlavel As RegistryKey = Nothing
        Try
            oRegKeyEvlavel = oRegKeySoftware.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegKeyEvlavel Is Nothing Then
            Try
                oRegKeyEvlavel = oRegKeySoftware.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oRegKeyEvlavel Is Nothing Then Return Nothing

        'Get the subkey for the app
        Dim oRegKeyApp As RegistryKey = Nothing
        Try
            oRegKeyApp = oRegKeyEvlavel.OpenSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegKeyApp Is Nothing Then
            Try
                oRegKeyApp = oRegKeyEvlavel.CreateSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oRegKeyApp Is Nothing Then Return Nothing

        Return oRegKeyApp

    End Function

    ''' <summary>
    ''' The HMAC key is the UTF-32 bytes of sPrefix followed by CK, and the message is the UTF-32
    ''' bytes of StringToHash. HMAC-SHA512 yields 64 bytes, which Base64 turns into an 88-character
    ''' string. That string is what the database and registry values are compared against.
    ''' </summary>
    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String, ByVal CK As String) As String

        Dim utf As New UTF32Encoding()
        Dim StringBytes() As Byte
        Dim ByteSource() As Byte

        ' UTF-32 takes four bytes per character, so "No" becomes 8 bytes. The same strings must
        ' always use this encoding, or the stored hashes no longer match.
        StringBytes = utf.GetBytes(sPrefix & CK)
        ByteSource = utf.GetBytes(StringToHash)

        Using Hash As New HMACSHA512(StringBytes)
            Return Convert.ToBase64String(Hash.ComputeHash(ByteSource))
        End Using

    End Function

    ''' <summary>
    ''' Joins the user's domain and the machine name with a hyphen, for example WORK-PC7, which
    ''' binds the confirmation hash to this account context and machine.
    ''' </summary>
    Private Shared Function CKName() As String
        Return Environment.UserDomainName.ToString & "-" & Environment.MachineName.ToString
    End Function

End Class
