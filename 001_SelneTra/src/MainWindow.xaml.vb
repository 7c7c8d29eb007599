' Records which matter a print job belongs to, and whether the user printed or cancelled it. The
' constructor fills the read-only job fields and preloads the handler's most recent matter through
' a stored procedure. The lookup button lets the user pick a different matter from a search
' dialog. On load the window fills in the machine's IP address, which is later written to the job
' record. OK requires a matter before writing a "Printed" record, while Cancel writes "Cancelled"
' without validating; both then close the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Data.OleDb
Imports System.Net
Imports System.Xml


Public Class MainWindow

    Dim _sHandler As String = String.Empty
    ''' <summary>
    ''' One data connection shared by the preload query and the job update; the matter lookup opens
    ''' its own separate connection.
    ''' </summary>
    Dim oKhData = New GalvoNix.KHData()
    Dim JobId As String = String.Empty
    Dim JobUniqueId As String = String.Empty

    ''' <summary>
    ''' JobId and JobUniqueId are kept only so AddPrintJobDetails can send them to the job update.
    ''' </summary>
    Public Sub New(JobId As String, FileName As String, DeviceName As String, NoOfPages As String, LoggedInUser As String, MachineName As String, Status As String, LoggedInHandler As String, JobUniqueId As String)
        InitializeComponent()
        ' Runs after InitializeComponent so that the Width and Height set in XAML are available.
        PlaceLowerRight()

        Me.JobId = JobId
        txtFileName.Text = FileName
        txtDeviceName.Text = DeviceName
        txtNoOfPages.Text = NoOfPages
        txtLoggedInUser.Text = LoggedInUser
        txtMachineName.Text = MachineName
        txtLoggedInHandler.Text = LoggedInHandler
        ' The handler must be stored before GetCurrentCase runs, because that query filters on it.
        _sHandler = LoggedInHandler
        Me.JobUniqueId = JobUniqueId
        GetCurrentCase()
    End Sub

    Private Sub PlaceLowerRight()
        'Size of the primary monitor
        Dim workingArea As Rect = System.Windows.SystemParameters.WorkArea
        ' Anchors the window to the work area's bottom-right corner; for example, a 1920x1040 area
        ' and a 400x300 window give Left 1520 and Top 740.
        Me.Left = (workingArea.Right - Me.Width)
        Me.Top = (workingArea.Bottom - Me.Height)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Cancelling records the job without validation, so the stored matter code may be empty.
        AddPrintJobDetails("Cancelled")
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        If ValidateMandatoryFields() = True Then
            AddPrintJobDetails("Printed")
            Me.Close()
        End If
    End Sub

    Private Sub btnMatterLookup_Click(sender As Object, e As RoutedEventArgs)
        Dim oConfig As XmlDocument = Nothing
        Dim bCancelled As Boolean

        lblErrorMsg.Content += ""
        Dim casechoices As List(Of KHWPFMatSearch.MatterSearchChoice) = New List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim casechoice As KHWPFMatSearch.MatterSearchChoice = New KHWPFMatSearch.MatterSearchChoice()
        casechoice.ButtonOption = "Select"
        casechoice.DefaultOption = True
        casechoices.Add(casechoice)
        ' This connection is closed as soon as the search dialog returns.
        Dim useKHconnection As GalvoNix.KHData = New GalvoNix.KHData()
        Dim matSrch As KHWPFMatSearch.MatSearch = New KHWPFMatSearch.MatSearch()
        matSrch.oConn = useKHconnection
        Dim retrievedMatter As KHWPFMatSearch.MatterListEntry = Nothing
        matSrch.AdvancedMatterSearchForFramework(Window.GetWindow(Me), IntPtr.Zero, _sHandler, "", bCancelled, casechoices, retrievedMatter, False, False, False, "", oConfig)
        useKHconnection.CloseConnection()

        ' If the dialog returns no matter, the current selection and labels are left unchanged.
        If retrievedMatter IsNot Nothing Then
            txtCase.Text = retrievedMatter.Matter
            lblCase.Visibility = Windows.Visibility.Visible
            lblMatterDescription.Visibility = Windows.Visibility.Visible
            lblCase.Text = retrievedMatter.Name
            lblMatterDescription.Text = retrievedMatter.Description
        End If
    End Sub

    Private Sub AddPrintJobDetails(ByVal Status As String)
        Try
            ' The array holds seven parameters (indexes 0 to 6). OleDb binds parameters by
            ' position, so this order must match the procedure's parameter list.
            Dim oParam(6) As OleDbParameter
            oParam(0) = New OleDbParameter("@JobId", Me.JobId)
            oParam(1) = New OleDbParameter("@MatterCode", txtCase.Text.Trim())
            oParam(2) = New OleDbParameter("@FileName", txtFileName.Text.Trim())
            oParam(3) = New OleDbParameter("@SystemIP", txtSystemIP.Text.Trim())
            oParam(4) = New OleDbParameter("@Status", Status)
            oParam(5) = New OleDbParameter("@JobUniqueId", JobUniqueId)
            oParam(6) = New OleDbParameter("@Handler", txtLoggedInHandler.Text)
            oKhData.ExecuteNonQuery("ky_UpdateMatterDetailsForPrintJob", oParam)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Function ValidateMandatoryFields() As Boolean
        Dim bRetVal As Boolean = True
        ' Only an exactly empty code is rejected, so a whitespace-only code passes here and is
        ' trimmed to empty when saved.
        If txtCase.Text = "" Then
            lblErrorMsg.Content = "Please select matter."
            bRetVal = False
        End If
        ' Clears any earlier "Please select matter." message once the check passes.
        If bRetVal = True Then lblErrorMsg.Content = String.Empty
        Return bRetVal
    End Function

    Sub GetCurrentCase()
        Dim oDataTable As DataTable = New DataTable()
        Dim oRow As DataRow = Nothing
        Dim oParam(0) As OleDbParameter

        Try
            oParam(0) = New OleDbParameter("@JOBNAME", _sHandler)
            oDataTable = oKhData.FillDataTable("ky_NETPGetMostRecentMatterHeader", oParam)
            If oDataTable IsNot Nothing Then
                ' Only the first returned row is used; if there are no rows, the case fields stay
                ' blank and the labels stay hidden.
                If oDataTable.Rows.Count > 0 Then
                    oRow = oDataTable.Rows(0)
                    ' A NULL column would throw on assignment, and the Catch below reports it.
                    txtCase.Text = oRow("CODE")
                    lblCase.Visibility = Windows.Visibility.Visible
                    lblMatterDescription.Visibility = Windows.Visibility.Visible
                    lblCase.Text = oRow("Name")
                    lblMatterDescription.Text = oRow("DESCRIPTION")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        'Allows window to be draggable
        MyBase.OnMouseLeftButtonDown(e)
        ' DragMove needs the left button to be held down, which this handler guarantees.
        Me.DragMove()

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Me.txtSystemIP.Text = GetLocalIPAddress()
    End Sub

    Public Function GetLocalIPAddress() As String
        Dim strHostName As String = System.Net.Dns.GetHostName()
        Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(strHostName)

        ' Uses the first address the resolver returns, whatever its address family.
        Return iphe.AddressList(0).ToString

    End Function

End Class
