' Runs a WPF window that asks for a folder name. It starts from the name passed in, which it fills
' and selects when loaded. While the user types, FolderName holds the trimmed text, and OK is
' enabled only when that text is non-empty. Cancelled starts True and only OK sets it False, so
' any other way of closing reads as cancelled.
Imports System.Windows
Imports System.Windows.Controls

Public Class FolderNameDialog
  Implements IDisposable
  Private msFolderName As String
  Property Cancelled As Boolean = True
  Public ReadOnly Property FolderName As String
    Get
      Return msFolderName
    End Get
  End Property
  Sub New(ByVal sFolderName As String)
    msFolderName = sFolderName
    InitializeComponent()
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls
  ''' <summary>
  ''' Holds no resources; it only records that disposal happened.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    Cancelled = True
    Close()
  End Sub
  Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
    Cancelled = False
    Close()
  End Sub
  Private Sub tbFolderName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbFolderName.TextChanged
    ' Trimming means a name of only spaces counts as empty and keeps OK disabled.
    msFolderName = tbFolderName.Text.Trim
    If String.IsNullOrEmpty(msFolderName) = True Then
      btnOk.IsEnabled = False
    Else
      btnOk.IsEnabled = True
    End If
  End Sub

  Private Sub DocFolderName_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ' Setting the text raises TextChanged, which re-trims the name and sets OK's enabled state for
    ' the starting value.
    tbFolderName.Text = msFolderName
    tbFolderName.SelectAll()
    tbFolderName.Focus()
  End Sub
End Class
