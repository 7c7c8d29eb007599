' Watches a SQL Server stored procedure for print jobs through query notifications and opens a
' MainWindow dialog for each new job whose machine name contains the local machine name.
' Window_Loaded starts the SqlDependency listener and runs the first query. GetPrinterJob
' registers a one-shot dependency, reads the rows and hands them to FillPrintJobList on the UI
' thread. Each change notification calls GetPrinterJob again, which registers a fresh dependency.
' Errors are written to lbEventLog and switch the status images to the failed state.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Effects

Public Class HomePage

    Public lstPrinterList As New ListBox
    Dim connectionString As String = ConfigurationManager.ConnectionStrings("EvlavelPrintJobConn").ConnectionString
    ''' <summary>
    ''' CBool needs a value it can convert, such as "True" or "False", or this initializer throws
    ''' while the page is being constructed.
    ''' </summary>
    Private IsEnableDebugging As Boolean = CBool(ConfigurationManager.AppSettings("EnableDebugging").ToString())
    Private ShowDBConfig As Boolean = CBool(ConfigurationManager.AppSettings("ShowDBConfiguration").ToString())
    ''' <summary>
    ''' Index 0 holds the program path, so an optional user profile code can only come from index 1.
    ''' </summary>
    Dim cmdAruguments As String() = System.Environment.GetCommandLineArgs()

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Demands unrestricted SqlClient permission; on failure the message is logged and the page
    ''' shows the failed status, so GetPrinterJob stops before touching the database.
    ''' </summary>
    Private Function DoesUserHavePermission() As Boolean
        Try
            Dim permission As New SqlClientPermission(System.Security.Permissions.PermissionState.Unrestricted)
            permission.Demand()
            Return True
        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
            Return False
        End Try
    End Function

    Public Sub GetPrinterJob()
        If Not DoesUserHavePermission() Then Return

        'set up a connection
        Using conn As New SqlConnection(connectionString)

            'setup a command
            Using comm As SqlCommand = conn.CreateCommand()
                comm.CommandType = System.Data.CommandType.StoredProcedure
                comm.CommandText = "FetchJobCollection"
                'always set no SqlNotificationRequest object on the command. 
                'Because when a SqlNotificationRequest object is associated with a command, the command can be used only to register for query notification. 
                'You cannot use the command to execute other statements in SQL Server.
                comm.Notification = Nothing

                'setup a dependency 
                Dim dep As New SqlDependency(comm)
                ' The dependency must be bound to the command before it runs so the query is
                ' registered for notification, and it fires only once.
                AddHandler dep.OnChange, AddressOf dep_onchange

                conn.Open()
                Using dr As SqlDataReader = comm.ExecuteReader
                    ' Invoke is synchronous, so the reader stays open until FillPrintJobList has
                    ' read every row and any dialogs it opened have closed.
                    Me.Dispatcher.Invoke(New Action(Sub() FillPrintJobList(dr)))
                End Using
            End Using
        End Using
    End Sub

    Private Sub FillPrintJobList(ByVal dr As SqlDataReader)
        Try
            ' This counts how many times the job list was filled; if the text is not a number,
            ' Parse throws and no rows are processed.
            txtEventCall.Text = (Integer.Parse(txtEventCall.Text) + 1).ToString


            Dim JobId As String = String.Empty
            Dim FileName As String = String.Empty
            Dim DeviceName As String = String.Empty
            Dim NoOfPages As String = String.Empty
            Dim LoggedInUser As String = String.Empty
            Dim MachineName As String = String.Empty
            Dim Status As String = String.Empty
            Dim UserProfileCode As String
            Dim PrintJobPrimaryKey As String = String.Empty
            While dr.Read()
                ' lbPrintLog holds the primary keys already handled, so a job repeated by a later
                ' notification is skipped. Clearing the list lets those jobs open again.
                If Not lbPrintLog.Items.Contains(dr.GetValue(0)) Then
                    lbPrintLog.Items.Add(dr.GetValue(0))
                    PrintJobPrimaryKey = dr.GetValue(0).ToString
                    ' Columns 1 to 7 are read as non-null strings by position, so the procedure
                    ' must return them in this order.
                    JobId = dr.GetString(1)
                    FileName = dr.GetString(2)
                    DeviceName = dr.GetString(3)
                    NoOfPages = dr.GetString(4)
                    LoggedInUser = dr.GetString(5)
                    MachineName = dr.GetString(6)
                    Status = dr.GetString(7)
                    UserProfileCode = String.Empty
                    ' With no argument or an empty first argument the code defaults to "ADM";
                    ' running "app.exe MGR" gives "MGR".
                    If cmdAruguments.Length > 1 Then
                        If (cmdAruguments(1) = "") Then
                            UserProfileCode = "ADM"
                        Else
                            UserProfileCode = cmdAruguments(1)
                        End If
                    Else
                        UserProfileCode = "ADM"
                    End If
                    ' This is a substring match, so a machine name containing "PC010" also matches
                    ' machine "PC01".
                    If MachineName.Contains(System.Environment.MachineName) Then
                        Dim newWindow = New MainWindow(JobId, FileName, DeviceName, NoOfPages, LoggedInUser, MachineName, Status, UserProfileCode, PrintJobPrimaryKey)
                        ' ShowDialog blocks on the UI thread, so later rows wait until this window
                        ' closes.
                        newWindow.ShowDialog()
                    End If
                End If
            End While
        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub

    ''' <summary>
    ''' Runs GetPrinterJob to read the changed data and register the next dependency, then detaches
    ''' this handler from the dependency that has already fired.
    ''' </summary>
    Private Sub dep_onchange(ByVal sender As Object, ByVal e As SqlNotificationEventArgs)
        Try
            GetPrinterJob()

            Dim dep As SqlDependency = DirectCast(sender, SqlDependency)
            RemoveHandler dep.OnChange, AddressOf dep_onchange

        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub


    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ChangePrinterSatus("Good")
            lblDebuggingStatus.Text = "Debugging Mode: " & IsEnableDebugging.ToString()
            ChangeVisibility()
            ' Start must run before any SqlDependency is created in GetPrinterJob, or registration
            ' fails.
            SqlDependency.Start(connectionString)
            GetPrinterJob()
            If Not IsEnableDebugging Then
                ' With debugging off the page stays hidden and keeps reacting to notifications in
                ' the background.
                Me.Visibility = Windows.Visibility.Hidden
            End If

        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        Try
            ' Stops the notification listener that was started for this connection string in
            ' Window_Loaded.
            SqlDependency.[Stop](connectionString)
        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub


    Private Sub btnClearLog_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            lbPrintLog.Items.Clear()
        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact string "Failed" counts as failure, and only failure reveals
    ''' lblDebuggingStatus; any other value simply shows the good image.
    ''' </summary>
    Private Sub ChangePrinterSatus(Status As String)
        If Status = "Failed" Then
            lblDebuggingStatus.Visibility = Windows.Visibility.Visible
            imgPrinterStatusError.Visibility = Windows.Visibility.Visible
            imgPrinterStatusGood.Visibility = Windows.Visibility.Hidden
        Else
            imgPrinterStatusError.Visibility = Windows.Visibility.Hidden
            imgPrinterStatusGood.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Collapses the debugging controls when debugging is off, and can show connection details
    ''' without the password.
    ''' </summary>
    Private Sub ChangeVisibility()
        If Not IsEnableDebugging Then

            lbEventLog.Visibility = Windows.Visibility.Collapsed
            btnClearLog.Visibility = Windows.Visibility.Collapsed
            txtEventCall.Visibility = Windows.Visibility.Collapsed
            lbPrintLog.Visibility = Windows.Visibility.Collapsed
            btnClearException.Visibility = Windows.Visibility.Collapsed
            btnRestart.Visibility = Windows.Visibility.Collapsed
        End If
        If ShowDBConfig Then
            Dim dbInfo As String = connectionString
            ' Cuts the text at the first "Password", ignoring case, so
            ' "Server=A;User=B;Password=C" is shown as "Server=A;User=B;".
            Dim passwordIndex As Integer = dbInfo.IndexOf("Password", StringComparison.OrdinalIgnoreCase)
            If passwordIndex >= 0 Then dbInfo = dbInfo.Substring(0, passwordIndex)
            lbDatabaseInfo.Text = dbInfo
        End If
    End Sub

    Private Sub btnClearException_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            lbEventLog.Items.Clear()
        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub

    Private Sub btnRestart_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Stopping and then starting the listener restarts notifications, after which the
            ' status and controls are reset and the query is registered again.
            SqlDependency.[Stop](connectionString)
            SqlDependency.Start(connectionString)
            ChangePrinterSatus("Good")
            lblDebuggingStatus.Text = "Debugging Mode: " & IsEnableDebugging.ToString()
            ChangeVisibility()
            GetPrinterJob()
        Catch ex As Exception
            Me.Dispatcher.Invoke(New Action(Sub() lbEventLog.Items.Add(ex.Message)))
            Me.Dispatcher.Invoke(New Action(Sub() ChangePrinterSatus("Failed")))
        End Try
    End Sub

    Private Sub Window_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        ' DragMove lets the window be dragged from any point, and it works only while the left
        ' button is held down.
        Me.DragMove()
    End Sub
End Class
