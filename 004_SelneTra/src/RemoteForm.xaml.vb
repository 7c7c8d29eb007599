' Runs a hidden window that watches each installed printer's queue and records printed jobs in a
' database. At construction it registers the print service's operational log, lists the printers
' and attaches a queue monitor to each one. Queue changes are marshalled onto the window's
' dispatcher, where the newest job's printer, id, document and user are copied into shared fields.
' When reading that job fails with InvalidOperationException, the code polls the print service log
' for the matching job id, refills the fields, multiplies pages by copies and inserts one row
' through a stored procedure. The isRecordFound flag links polling to the insert.
Imports GalvoNix
Imports Microsoft.Win32
Imports System.Data
Imports System.Diagnostics
Imports System.Net
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Windows.Controls
Public Class RemoteForm
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds the installed printer names; AssignChangeFlagEvent reads them as strings, so
    ''' GetPrinterList must run first.
    ''' </summary>
    Public lstPrinterList As New ListBox()

    ''' <summary>
    ''' Copies taken from event 805 for the current job; zero means no copies entry was found, and
    ''' the page count is then left unmultiplied.
    ''' </summary>
    Dim CopiesCount As Integer = 0
    ''' <summary>
    ''' JobId and the fields below hold one job's record at a time, written by GetJobDetails and
    ''' IterateEventLogEntries and read by AddPrintJobDetails.
    ''' </summary>
    Dim JobId As String
    Dim NoOfPages As String
    Dim deviceName As String
    Dim fileName As String
    Dim loggedinUser As String
    Dim SystemIP As String
    Dim Machinename As String
    Dim hostname As String = String.Empty
    Dim ip As IPHostEntry = New IPHostEntry
    Dim oKhData = New GalvoNix.KHData
    Dim errorlog As New System.Diagnostics.EventLog
    ''' <summary>
    ''' Set by IterateEventLogEntries when a 307 entry matches JobId; it ends polling in
    ''' GetPrintEventLogs and is cleared at the start of AddPrintJobDetails so the next job polls
    ''' again.
    ''' </summary>
    Dim isRecordFound As Boolean = False
    ''' <summary>
    ''' Order matters: the event source is set before any step can log, and the printer list must be
    ''' filled before monitors are attached.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        errorlog.Source = "PrintApplication-Server"
        errorlog.MachineName = "."
        'Create Registry Entry
        CreateRegEntry()
        'Get Printer List
        GetPrinterList()

        'Assign Printer Change Flag Events
        AssignChangeFlagEvent()

        ' The window is kept hidden; it serves to host the monitors and the dispatcher their
        ' events are marshalled onto.
        Me.Visibility = Windows.Visibility.Hidden

    End Sub
    ''' <summary>
    ''' Creates the PrintService Operational key under the EventLog services key in HKLM, which
    ''' needs write access to the local machine hive. Only SecurityException is caught and logged;
    ''' any other exception escapes into the constructor.
    ''' </summary>
    Public Sub CreateRegEntry()
        Try

            Dim rkSubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\EventLog\", True)
            ' SubKey for the new entry
            Dim rkNewSubKey As RegistryKey = rkSubKey.CreateSubKey("Microsoft-Windows-PrintService/Operational")
            rkNewSubKey.SetValue("", "Microsoft-Windows-PrintService/Operational")

            rkSubKey.Close()
            rkNewSubKey.Close()

        Catch ex As SecurityException
            errorlog.WriteEntry(ex.ToString(), EventLogEntryType.Error)
        End Try

    End Sub


    Public Sub GetPrinterList()
        For Each pkInstalledPrinters As Object In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            lstPrinterList.Items.Add(pkInstalledPrinters)
        Next
    End Sub
    ''' <summary>
    ''' Creates one monitor component per printer name, all raising PrinterInformationChanged into
    ''' the same handler, which tells them apart by its sender.
    ''' </summary>
    Private Sub AssignChangeFlagEvent()
        For Each pePrinter As String In lstPrinterList.Items
            Dim pmc As New PrinterQueueWatch.PrinterMonitorComponent
            pmc.AddPrinter(pePrinter)
            AddHandler pmc.PrinterInformationChanged, AddressOf AddedPrinterJob
        Next
    End Sub
    ''' <summary>
    ''' Dispatcher.Invoke runs GetJobDetails synchronously on the window's thread, so the shared job
    ''' fields are touched only there, whatever thread the monitor raises the event on.
    ''' </summary>
    Private Sub AddedPrinterJob(ByVal sender As Object, ByVal e As EventArgs)

        'if printer fires flag that JobArray has changed
        Dim s = CType(sender, PrinterQueueWatch.PrinterMonitorComponent)
        Try
            Me.Dispatcher.Invoke(Sub() GetJobDetails(s.PrintJobs))
        Catch ex As Exception
            errorlog.WriteEntry(ex.ToString, EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Polls the log at most 16 times, sleeping 2 seconds before each pass, so about 32 seconds can
    ''' pass before giving up. A match on pass i=3 makes pass i=4 log and exit; a match on the last
    ''' pass still reaches the insert because the flag is checked again after the loop.
    ''' </summary>
    Sub GetPrintEventLogs()
        Try

            errorlog.WriteEntry(" In GetPrintEventLogs Server: JOBID  " & JobId, EventLogEntryType.Information)
            For i = 0 To 15
                Thread.Sleep(2000)

                If isRecordFound = False Then
                    Call IterateEventLogEntries()
                Else
                    errorlog.WriteEntry(" In GetPrintEventLogs Server: Exiting For i value= " & i.ToString, EventLogEntryType.Information)
                    Exit For
                End If
            Next

            If (isRecordFound = True) Then
                AddPrintJobDetails()
            End If

        Catch ex As Exception

            errorlog.WriteEntry(ex.ToString() & " IsRecordFound: " & isRecordFound.ToString(), EventLogEntryType.Error)
        End Try


    End Sub
    ''' <summary>
    ''' Scans the whole PrintService Operational log on each pass, keeping only entries from the
    ''' last five minutes whose first replacement string equals JobId. Event 307 supplies file,
    ''' user, host, printer, IP and page count, and event 805 supplies copies; a later matching
    ''' entry overwrites an earlier one.
    ''' </summary>
    Private Sub IterateEventLogEntries()

        Dim myLogEntryLogs As New System.Diagnostics.EventLog()

        Try
            ' Read afresh on each pass, so a job without a copies entry is not multiplied by the
            ' count of an earlier job.
            CopiesCount = 0

            myLogEntryLogs.Log = "Microsoft-Windows-PrintService/Operational"

            ' set machine name
            myLogEntryLogs.MachineName = "."

            ' loop through log entries
            For Each myEntry As EventLogEntry In myLogEntryLogs.Entries
                ' if log event id matches criteria
                If myEntry.InstanceId = 307 And myEntry.TimeGenerated >= DateTime.Now.AddMinutes(-5) Then
                    If myEntry.ReplacementStrings(0) = JobId Then

                        isRecordFound = True
                        fileName = myEntry.ReplacementStrings(1) 'Filename
                        loggedinUser = myEntry.ReplacementStrings(2) 'UserName
                        Machinename = myEntry.ReplacementStrings(3) 'Hostname
                        deviceName = myEntry.ReplacementStrings(4)  'Printername
                        NoOfPages = myEntry.ReplacementStrings(7)   'Printed pages
                        SystemIP = myEntry.ReplacementStrings(5)   'Systemid

                    End If
                End If

                If myEntry.InstanceId = 805 And myEntry.TimeGenerated >= DateTime.Now.AddMinutes(-5) Then
                    If myEntry.ReplacementStrings(0) = JobId Then
                        CopiesCount = Convert.ToInt32(myEntry.ReplacementStrings(7)) 'Printed copies
                    End If
                End If
            Next
            errorlog.WriteEntry("In IterateEventLogEntries Server: IsRecordFound  " & isRecordFound.ToString(), EventLogEntryType.Information)
            ' Example: pages "3" with copies "2" becomes "6"; with no 805 entry, CopiesCount stays
            ' 0 and "3" is kept. A non-numeric page count makes Convert.ToInt32 throw, which the
            ' catch below logs.
            If (CopiesCount <> 0) Then
                NoOfPages = (Convert.ToInt32(NoOfPages) * CopiesCount).ToString
            End If
        Catch ex As Exception
            errorlog.WriteEntry(ex.ToString() & " IsRecordFound: " & isRecordFound.ToString(), EventLogEntryType.Error)
        Finally
            ' Disposes the log reader even when an entry throws partway through the scan.
            myLogEntryLogs.Dispose()
        End Try


    End Sub
    ''' <summary>
    ''' Copies the newest entry of the monitor's job collection into the shared fields. Only an
    ''' InvalidOperationException leads to polling the event log, and JobId then holds whatever the
    ''' last successful assignment left; other exceptions are only logged.
    ''' </summary>
    Private Sub GetJobDetails(ByVal Printjobs As PrinterQueueWatch.PrintJobCollection)
        Try
            deviceName = Printjobs.Last.Value.PrinterName.ToString()
            JobId = Printjobs.Last.Value.JobId.ToString()
            fileName = Printjobs.Last.Value.Document.ToString()
            loggedinUser = Printjobs.Last.Value.UserName.ToString()

            errorlog.WriteEntry("Get Job details server: Job id " & JobId, EventLogEntryType.Information)

        Catch ex As InvalidOperationException
            errorlog.WriteEntry("Get Job details server: Job id " & JobId, EventLogEntryType.Error)
            Call GetPrintEventLogs()
        Catch ex As Exception
            errorlog.WriteEntry(ex.ToString() & " JobID: " & JobId, EventLogEntryType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Inserts the current job through the stored procedure, using the "test" connection string.
    ''' The flag is cleared first, so even a failed insert leaves polling ready for the next job.
    ''' </summary>
    Private Sub AddPrintJobDetails()
        'Writing details in the print log
        Dim intReturn As Integer
        Dim oCommand As OleDb.OleDbCommand
        Dim oConnection As OleDb.OleDbConnection = Nothing
        Try
            isRecordFound = False


            Dim oParameters As OleDb.OleDbParameter()
            Dim connStr As String = ""
            connStr = ConfigurationManager.ConnectionStrings("test").ConnectionString

            oConnection = New OleDb.OleDbConnection(connStr)
            oConnection.Open()
            errorlog.WriteEntry("AddPrintJobDetails: In Insert function- Server, JOBID: " & JobId, EventLogEntryType.Information)


            ' OleDb passes stored-procedure parameters by position, so this order must match the
            ' procedure's parameter list. NOOFPAGES is converted here, so a missing or non-numeric
            ' page count fails before the command is built.
            oParameters = { _
            New OleDb.OleDbParameter("@CASECODE", ""), _
            New OleDb.OleDbParameter("@HANDLER", ""), _
            New OleDb.OleDbParameter("@JOBID", JobId), _
            New OleDb.OleDbParameter("@FILENAME", fileName), _
            New OleDb.OleDbParameter("@DEVICENAME", deviceName), _
            New OleDb.OleDbParameter("@NOOFPAGES", Convert.ToInt32(NoOfPages.ToString)), _
            New OleDb.OleDbParameter("@LOGGEDINUSER", loggedinUser), _
            New OleDb.OleDbParameter("@FUNCTION", "Insert"), _
            New OleDb.OleDbParameter("@STATUS", ""), _
            New OleDb.OleDbParameter("@SYSTEMIP", SystemIP), _
            New OleDb.OleDbParameter("@MACHINENAME", Machinename)}

            oCommand = New OleDb.OleDbCommand("ky_NETCONInsertPrintJobDetails", oConnection)
            oCommand.CommandType = CommandType.StoredProcedure

            Dim iParm As Integer
            ' Adds all 11 parameters, indexes 0 through 10; adding one to the array also needs
            ' this bound raised.
            For iParm = 0 To 10
                oCommand.Parameters.Add(oParameters(iParm))

            Next

            errorlog.WriteEntry("AddPrintJobDetails: JOBID: " & JobId & " Filename: " & fileName & " Devicename: " & deviceName & " noofpages: " & NoOfPages & " loggedinuser: " & loggedinUser & " Machine Name: " & Machinename, EventLogEntryType.Information)

            intReturn = oCommand.ExecuteNonQuery()
            oConnection.Close()
            errorlog.WriteEntry("AddPrintJobDetails: Details saved Server, JOBID: " & JobId & " intReturn : " & intReturn.ToString(), EventLogEntryType.Information)

        Catch ex As Exception
            ' Closes the connection if it was created, since the close inside the try is skipped
            ' when the command throws.
            If oConnection IsNot Nothing Then oConnection.Close()
            errorlog.WriteEntry(ex.ToString() & " IsRecordFound: " & isRecordFound.ToString(), EventLogEntryType.Error)
        End Try

    End Sub


End Class
