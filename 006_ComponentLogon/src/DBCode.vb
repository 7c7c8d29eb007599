' Runs queries through one shared KHData object that the class creates on first use and keeps
' across calls. FillDataSetStayConnected opens a connection through OpenDBConnection, binds its
' string values as positional OleDb parameters and leaves the connection open, so
' CloseDBConnection must be called to release the shared object. Failures come back as False or
' Nothing rather than as exceptions.
Imports GalvoNix.KHData
Imports System.Data.OleDb

Class DBCode
    Friend Shared mnLastErrorCode As Integer
    Friend Shared msLastError As String

    Friend Shared moKHD As GalvoNix.KHData = Nothing

    Friend Shared Function OpenDBConnection(ByVal sApplicationName As String) As Boolean
        Dim DBConn As OleDb.OleDbConnection

        ' The application name is applied only when the object is created, so later calls with a
        ' different name keep the first one.
        If moKHD Is Nothing Then
            moKHD = New GalvoNix.KHData
            moKHD.ApplicationName(sApplicationName)
        End If

        Try
            DBConn = moKHD.EvlavelConnection()
        Catch ex As Exception
            OpenDBConnection = False
            Exit Function
        End Try

        If DBConn Is Nothing Then
            OpenDBConnection = False
        ElseIf DBConn.State <> ConnectionState.Open Then
            OpenDBConnection = False
        Else
            OpenDBConnection = True
        End If
    End Function

    Friend Shared Function CloseDBConnection() As Boolean
        Try
            If moKHD Is Nothing Then Return True

            moKHD.CloseConnection()
            moKHD.Dispose()
            ' Clearing the field lets the next OpenDBConnection build a fresh object.
            moKHD = Nothing
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function FillDataSetStayConnected(ByVal sSQLID As String, ByVal sApplicationName As String, ByVal ParamArray sValues() As String) As DataSet
        Try
            If OpenDBConnection(sApplicationName) Then
                Dim oParms() As OleDbParameter = Nothing
                Dim nLoop As Integer

                Dim iCount As Integer = sValues.Length
                If iCount > 0 Then
                    ReDim oParms(iCount - 1)
                    For nLoop = 0 To iCount - 1
                        oParms(nLoop) = New OleDbParameter
                        ' The parameters are unnamed, so they bind by position: values ("A", "B")
                        ' fill the first and second placeholders in that order.
                        oParms(nLoop).ParameterName = ""
                        oParms(nLoop).Value = sValues(nLoop)
                    Next
                End If

                ' With no extra arguments the ParamArray is empty, so the overload without
                ' parameters is used.
                If iCount = 0 Then
                    FillDataSetStayConnected = moKHD.FillDataSet(sSQLID, True)
                Else
                    FillDataSetStayConnected = moKHD.FillDataSet(sSQLID, oParms, True)
                End If
            Else
                FillDataSetStayConnected = Nothing
            End If
        Catch ex As Exception
            FillDataSetStayConnected = Nothing
        Finally

        End Try
    End Function

End Class
