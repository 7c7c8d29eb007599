''' <summary>
''' Hosts a DocFolderControl: it answers the folder tree as a small DataSet, shows the XML that the
''' control saves, and saves when the ImageCaptionButton is clicked.
''' </summary>
Class MainWindow

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        dfcFolders.ReloadTreeview()
    End Sub

    Private Sub dfcFolders_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfcFolders.GetTreeView
        Dim oTable As New DataTable("folders")
        oTable.Columns.Add("id", GetType(Integer))
        oTable.Columns.Add("parent", GetType(Integer))
        oTable.Columns.Add("foldername", GetType(String))
        oTable.Columns.Add("foldericon", GetType(Integer))
        oTable.Rows.Add(1, 0, "Documents", 1)
        oTable.Rows.Add(2, 1, "Correspondence", 2)
        oTable.Rows.Add(3, 1, "Pleadings", 9)
        oTable.Rows.Add(4, 2, "Letters out", 4)
        oDS = New DataSet()
        oDS.Tables.Add(oTable)
    End Sub

    Private Sub dfcFolders_SaveDocFolderTree(sXML As String, ByRef oDS As DataSet) Handles dfcFolders.SaveDocFolderTree
        MessageBox.Show(sXML, "SaveDocFolderTree")
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        dfcFolders.SaveChanges()
    End Sub

End Class
