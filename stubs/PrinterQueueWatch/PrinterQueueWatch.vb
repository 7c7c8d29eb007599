' Stand-in for the PrinterQueueWatch library, which watches the Windows print spooler and raises an
' event when a printer's queue changes. It polls each printer's queue about once a second through
' System.Printing, so it runs on Windows only.
' It holds only the members that the print server (004_SelneTra's RemoteForm) calls.

''' <summary>
''' One print job as the server reads it.
''' </summary>
Public Class PrintJob
    Public Property PrinterName As String
    Public Property JobId As Integer
    Public Property Document As String
    Public Property UserName As String
End Class

''' <summary>
''' The jobs of a printer, keyed by job id. Last (from LINQ) throws InvalidOperationException when
''' it is empty.
''' </summary>
Public Class PrintJobCollection
    Inherits SortedList(Of Integer, PrintJob)
End Class

''' <summary>
''' Watches the printers added to it.
''' </summary>
Public Class PrinterMonitorComponent
    Private ReadOnly moPrintJobs As New PrintJobCollection

    ''' <summary>
    ''' Raised from the watching thread, with this monitor as sender, when the set of queued jobs
    ''' changes. The next read starts only after the handlers have returned.
    ''' </summary>
    Public Event PrinterInformationChanged As EventHandler

    ''' <summary>
    ''' Starts a background thread that watches the named printer's queue. The running thread
    ''' keeps this monitor alive.
    ''' </summary>
    Public Sub AddPrinter(ByVal sPrinterName As String)
        Dim oThread As New Thread(Sub() WatchPrinter(sPrinterName))
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Private Sub WatchPrinter(ByVal sPrinterName As String)
        Do
            ' Waiting before the first read lets the caller add its handler after AddPrinter.
            Thread.Sleep(1000)
            Try
                Dim oJobs As New PrintJobCollection
                Using oServer As New LocalPrintServer(), oQueue As PrintQueue = oServer.GetPrintQueue(sPrinterName),
                      oJobInfos As PrintJobInfoCollection = oQueue.GetPrintJobInfoCollection()
                    For Each oJobInfo As PrintSystemJobInfo In oJobInfos
                        oJobs(oJobInfo.JobIdentifier) = New PrintJob With {.PrinterName = sPrinterName, .JobId = oJobInfo.JobIdentifier, .Document = oJobInfo.Name, .UserName = oJobInfo.Submitter}
                    Next
                End Using
                If Not oJobs.Keys.SequenceEqual(moPrintJobs.Keys) Then
                    moPrintJobs.Clear()
                    For Each oJob As PrintJob In oJobs.Values
                        moPrintJobs.Add(oJob.JobId, oJob)
                    Next
                    RaiseEvent PrinterInformationChanged(Me, EventArgs.Empty)
                End If
            Catch ex As Exception
                ' The queue cannot be read now (no such printer, spooler stopped): try again at the
                ' next read.
            End Try
        Loop
    End Sub

    Public ReadOnly Property PrintJobs As PrintJobCollection
        Get
            Return moPrintJobs
        End Get
    End Property
End Class
