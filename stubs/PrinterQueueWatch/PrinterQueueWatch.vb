' Stand-in for the PrinterQueueWatch library, which watches the Windows print spooler and raises an
' event when a printer's queue changes. There is no spooler here, so this stand-in only keeps the
' printers it is given and an empty job collection, and never raises PrinterInformationChanged.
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
    Private ReadOnly moPrinters As New List(Of String)
    Private ReadOnly moPrintJobs As New PrintJobCollection

    Public Event PrinterInformationChanged As EventHandler

    Public Sub AddPrinter(ByVal sPrinterName As String)
        moPrinters.Add(sPrinterName)
    End Sub

    Public ReadOnly Property PrintJobs As PrintJobCollection
        Get
            Return moPrintJobs
        End Get
    End Property
End Class
