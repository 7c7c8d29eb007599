''' <summary>
''' Shows what KHData reads from console.ini and sam.ini, tries the database, then asks
''' LogonHandler to sign in the application named on the command line.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim sApplicationName As String = If(args.Length > 0, args(0), "DataExample")

        Using oData As New GalvoNix.KHData()
            Console.WriteLine("Server:                 " & oData.EvlavelServer())
            Console.WriteLine("Database:               " & oData.GalvoNixbase())
            Console.WriteLine("Port:                   " & oData.EvlavelPort())
            Console.WriteLine("Document naming method: " & oData.DocumentNamingMethod())
            Console.WriteLine("Provider:               " & oData.EvlavelProvider())
            Console.WriteLine("Current logon:          " & oData.CurrentLogon())

            Dim oConn As OleDb.OleDbConnection = oData.EvlavelConnection()
            Console.WriteLine("Connection open:        " & (oConn IsNot Nothing))
            Console.WriteLine("KHErrorCode:            " & oData.KHErrorCode())
            Console.WriteLine("KHError:                " & oData.KHError())
        End Using

        Console.WriteLine("LogonToEvlavel(" & sApplicationName & "): " & ComponentLogon.LogonHandler.LogonToEvlavel(sApplicationName))
    End Sub

End Module
