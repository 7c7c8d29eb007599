' Stand-in for the KHWPFMatSearch library's matter-search dialog, which the print client
' (001_SelneTra's MainWindow) opens to pick a matter. The real library is not to be had, so this
' dialog holds only the members that the client calls: a search box, the matters that the
' procedure ky_NETPSearchMatters returns through oConn (columns CODE, Name, DESCRIPTION), one
' button per choice and Cancel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.OleDb
Imports System.Xml

''' <summary>
''' One button of the dialog: its caption, and whether it is the default button.
''' </summary>
Public Class MatterSearchChoice
    Public Property ButtonOption As String
    Public Property DefaultOption As Boolean
End Class

''' <summary>
''' The matter chosen in the dialog.
''' </summary>
Public Class MatterListEntry
    Public Property Matter As String
    Public Property Name As String
    Public Property Description As String
End Class

Public Class MatSearch

    ''' <summary>
    ''' The data object through which the matters are read.
    ''' </summary>
    Public oConn As GalvoNix.KHData

    Private moMatter As MatterListEntry = Nothing

    ''' <summary>
    ''' Shows the dialog. Choosing a row with one of the choice buttons fills oMatter; Cancel or
    ''' closing sets bCancelled and leaves oMatter Nothing. The handle, handler, flags, filter and
    ''' configuration are taken as the call gives them and not used here.
    ''' </summary>
    Public Sub AdvancedMatterSearchForFramework(ByVal oOwner As Window, ByVal hOwner As IntPtr, ByVal sHandler As String, ByVal sSearchText As String, ByRef bCancelled As Boolean, ByVal oChoices As List(Of MatterSearchChoice), ByRef oMatter As MatterListEntry, ByVal bFlag1 As Boolean, ByVal bFlag2 As Boolean, ByVal bFlag3 As Boolean, ByVal sFilter As String, ByVal oConfig As XmlDocument)
        Owner = oOwner
        For Each oChoice As MatterSearchChoice In oChoices
            Dim btnChoice As New Button With {.Content = oChoice.ButtonOption, .IsDefault = oChoice.DefaultOption, .MinWidth = 75, .Margin = New Thickness(6, 0, 0, 0)}
            AddHandler btnChoice.Click, AddressOf Choice_Click
            spButtons.Children.Insert(spButtons.Children.Count - 1, btnChoice)
        Next
        txtSearch.Text = sSearchText
        LoadMatters()
        ShowDialog()
        oMatter = moMatter
        bCancelled = moMatter Is Nothing
    End Sub

    Private Sub LoadMatters()
        Dim oParam(0) As OleDbParameter
        oParam(0) = New OleDbParameter("@SearchText", txtSearch.Text.Trim())
        Dim oTable As DataTable = Nothing
        Try
            oTable = oConn.FillDataTable("ky_NETPSearchMatters", oParam)
        Catch
        End Try
        lvMatters.ItemsSource = If(oTable Is Nothing, Nothing, oTable.DefaultView)
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        If IsLoaded Then LoadMatters()
    End Sub

    Private Sub Choice_Click(sender As Object, e As RoutedEventArgs)
        Dim oRow As DataRowView = TryCast(lvMatters.SelectedItem, DataRowView)
        If oRow Is Nothing Then Return
        moMatter = New MatterListEntry With {.Matter = CStr(oRow("CODE")), .Name = CStr(oRow("Name")), .Description = CStr(oRow("DESCRIPTION"))}
        Close()
    End Sub
End Class
