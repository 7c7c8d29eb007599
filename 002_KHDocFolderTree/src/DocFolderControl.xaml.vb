' Shows a WPF tree of DocFolderItem folders and lets the user add, rename, delete, undelete,
' recolour and move folders, and drop documents onto them, while all loading and saving goes
' through events answered by the host. ReloadTreeview turns the first table of the DataSet
' returned by GetTreeView into linked DocFolderItem objects, and SaveChanges flattens those
' objects into a "folders" XML string for SaveDocFolderTree. Each edit changes the objects held in
' the ItemsSource list, swaps in an empty list and then calls LoadItems, which rebuilds the two
' id-keyed dictionaries pairing each item with its TreeViewItem container. Most handlers find the
' selected folder through those dictionaries. Unsaved folders get temporary ids from a running
' counter and carry IsNew, and deleted saved folders are only flagged IsDeleted so the saved XML
' can report them. Error messages appear in a banner that a DispatcherTimer hides again after
' about a second.
Imports System.Xml
Imports System.IO
Imports System.Windows


''' <summary>
''' Interaction logic for DocFolderControl.xaml
''' </summary>
Partial Public Class DocFolderControl
	Inherits System.Windows.Controls.UserControl


	''' <summary>
	''' Folder id passed to GetTreeView. After a reload it holds the id of the first loaded row, or
	''' 0 when nothing was loaded or the "All" node is shown.
	''' </summary>
	Private miFolderID As Integer

	''' <summary>
	''' Used by get/save
	''' </summary>
	''' <remarks></remarks>
	Private msKey As String

	''' <summary>
	''' Sent to GetTreeView. With no folder id, Unspecified builds a default root, and Matter mode
	''' shows the Reset option on root folders.
	''' </summary>
	Private miMaintenanceMode As DocFolderMaintenanceMode = DocFolderMaintenanceMode.Unspecified
	'''<summary>
	'''TreeView Items list
	'''</summary>
	'''<remarks></remarks>
	Private moFolderItems As System.Collections.Generic.Dictionary(Of Integer, DocFolderItem)

	'''<summary>
	'''TreeViewItem list
	'''</summary>
	'''<remarks></remarks>
	Private moFolderContainers As Generic.Dictionary(Of Integer, Controls.TreeViewItem)

	''' <summary>
	''' Icon bitmaps cached by icon id and shared by every instance of the control. Ids below 100
	''' are built-in colours from resources, and other ids are fetched from the host.
	''' </summary>
	Friend Shared moFolderIcons As System.Collections.Generic.Dictionary(Of Integer, System.Windows.Media.Imaging.BitmapImage)
	''' <summary>
	''' Counter for temporary ids of unsaved folders. It is incremented before use, so the first new
	''' folder gets 1000000001. It is never reset on reload, so ids keep rising for the life of the
	''' instance.
	''' </summary>
	Private mMax As Integer = 1000000000

	''' <summary>
	''' Recreated by each SetTimedError. Because the field is declared WithEvents, assigning a new
	''' timer rewires the Handles dpError.Tick handler to it.
	''' </summary>
	Private WithEvents dpError As System.Windows.Threading.DispatcherTimer

	''' <summary>
	''' Set by every edit and cleared by ReloadTreeview. The current value is reported through
	''' DirtyStatusChanged on each LoadItems.
	''' </summary>
	Private mbDirty As Boolean

	''' <summary>
	''' When set, drag and drop are off and a right click only selects the folder without opening
	''' the options menu.
	''' </summary>
	Private mbSelectionOnlyMode As Boolean = False

	''' <summary>
	''' When set, ReloadTreeview puts a synthetic "All" node with id 0 first in the root list.
	''' Documents cannot be dropped on it, and miFolderID is reset to 0 afterwards.
	''' </summary>
	Private mbIncludeAllNode As Boolean = False

	''' <summary>
	''' Time TryDrag started a folder drag. Drag checks reject folder drags seen less than 100 ms
	''' later.
	''' </summary>
	Private mdtDragStarted As Date

	''' <summary>
	''' Raised at the end of every LoadItems, not only when the value changes.
	''' </summary>
	Public Event DirtyStatusChanged(bDirty As Boolean)
	Public Event DoReset()
	''' <summary>
	''' FolderPath is the chain of ancestor names from root to the folder, joined with "
	''' &gt;&gt;&gt; ".
	''' </summary>
	Public Event SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String)
	'if folderid = 0 means "new" so new treeview would be needed
	''folder id corresponds to matter, etc in diary cases etc.
	'if maintenance mode = unspecified then this is ;ll folders
	Public Event GetTreeView(MaintenanceMode As DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet)
	''' <summary>
	''' Receives the XML built by SaveChanges. A DataSet returned by the host has the id of its
	''' first row copied into miFolderID.
	''' </summary>
	Public Event SaveDocFolderTree(sXML As String, ByRef oDS As DataSet)
	''' <summary>
	''' These three events receive the "copydocstofolders" XML built by DropDocuments, and the Link
	''' drop option raises DuplicateDocsToFolder.
	''' </summary>
	Public Event CopyDocsToFolder(sXML As String)
	Public Event MoveDocsToFolder(sXML As String)
	Public Event DuplicateDocsToFolder(sXML As String)
	'gets the type of document used in the application
	Public Event GetDocsType(ByRef oType As System.Type)

	''' <summary>
	''' The dragged document object is opaque to the control. The host reports how many documents it
	''' holds and a track reference for each index, and a reference of 0 skips that document.
	''' </summary>
	Public Event GetDraggedDocumentListCount(oDocs As Object, ByRef nItems As Integer)
	Public Event GetTrackReference(oDocs As Object, nItem As Integer, ByRef nTrackReference As Integer)
	''' <summary>
	''' All arguments are ByRef, so the host may overwrite the defaults. The event is raised from
	''' the Loaded handler.
	''' </summary>
	Public Event GetDisplaySettings(ByRef oFontFamily As System.Windows.Media.FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As System.Windows.Media.SolidColorBrush)
	Public Event MultiSelectChanged()
	''' <summary>
	''' The host must set bGoAhead to True, or DoReset is not raised.
	''' </summary>
	Public Event CheckResetRequest(ByRef bGoAhead As Boolean)
	''' <summary>
	''' StoreFolderIcon returns a new id for uploaded PNG bytes. GetFolderIcon returns the bytes for
	''' an id of 100 or more, and Nothing makes LoadIconID fall back to icon 1.
	''' </summary>
	Public Event StoreFolderIcon(oImg() As Byte, ByRef NewId As Integer)
	Public Event GetFolderIcon(nID As Integer, ByRef oImg() As Byte)
	''' <summary>
	''' DocumentsToPaste decides whether Paste appears in the options menu, and DocumentsPasted
	''' passes the id of the selected folder.
	''' </summary>
	Public Event DocumentsToPaste(ByRef bDocumentsPresent As Boolean)
	Public Event DocumentsPasted(nID As Integer)

	''' <summary>
	''' Data format type checked on document drags. While it is Nothing, only folder drags are
	''' recognised.
	''' </summary>
	Private moDocumentListType As System.Type = Nothing
	Private moFontFamily As System.Windows.Media.FontFamily
	''' <summary>
	''' Defaults used by the rename dialog and the control font unless GetDisplaySettings replaces
	''' them.
	''' </summary>
	Private mdFontSize As Double = 13
	Private mnDefaultTextBoxHeight As Integer = 25
	Private moWindowBackground As System.Windows.Media.SolidColorBrush

	''' <summary>
	''' When set, drag, drop and the options menu are off. Any selection change clears the
	''' selection, and folders are chosen through IsMultiSelected instead.
	''' </summary>
	Private mbMultiSelectMode As Boolean
	''' <summary>
	''' "selectedfolders" XML listing the ids of multi-selected folders, rebuilt by SetMultiSelect.
	''' </summary>
	Private moMultiSelect As System.Xml.XmlDocument
	''' <summary>
	''' LeftButton moves dropped documents at once. Any other value opens the drop menu to choose
	''' move, copy or link.
	''' </summary>
	Private mnDocumentButtonUsed As DocFolderDocumentDragDropButton

	Private msDefaultRootName As String = "Documents"

	''' <summary>
	''' The selection handler is attached here instead of with Handles because several methods
	''' detach and reattach it around selection changes made in code.
	''' </summary>
	Public Sub New()
		InitializeComponent()
		AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
	End Sub

	Public Property DefaultRootName As String
		Get
			Return msDefaultRootName
		End Get
		Set(value As String)
			' Null, empty or all-blank values are ignored, and others are stored trimmed, so "
			' Files " becomes "Files".
			If Not String.IsNullOrEmpty(value) Then
				If Not String.IsNullOrEmpty(value.Trim) Then
					msDefaultRootName = value.Trim
				End If
			End If
		End Set
	End Property

	Public Property DocumentDragButton As DocFolderDocumentDragDropButton
		Get
			Return mnDocumentButtonUsed
		End Get
		Set(value As DocFolderDocumentDragDropButton)
			mnDocumentButtonUsed = value
		End Set
	End Property

	''' <summary>
	''' Only the displayed list is emptied. The id dictionaries keep their entries until the next
	''' LoadItems.
	''' </summary>
	Public Sub Clear()
		tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)
	End Sub

	''' <summary>
	''' Takes effect at the next ReloadTreeview, which copies the value into each new DocFolderItem
	''' and sets AllowDrop.
	''' </summary>
	Public Property MultiSelectMode As Boolean
		Get
			Return mbMultiSelectMode
		End Get
		Set(value As Boolean)
			mbMultiSelectMode = value
		End Set
	End Property

	Public Property IncludeAllNode As Boolean
		Get
			Return mbIncludeAllNode
		End Get
		Set(value As Boolean)
			mbIncludeAllNode = value
		End Set
	End Property

	Public Property SelectionOnlyMode As Boolean
		Get
			Return mbSelectionOnlyMode
		End Get
		Set(value As Boolean)
			mbSelectionOnlyMode = value
		End Set
	End Property

	''' <summary>
	''' Set before ReloadTreeview to choose what GetTreeView loads, and read afterwards to learn
	''' what was actually loaded.
	''' </summary>
	Public Property FolderID As Integer
		Get
			Return miFolderID
		End Get
		Set(value As Integer)
			miFolderID = value
		End Set
	End Property

	Public Property KeyValue As String
		Get
			Return msKey
		End Get
		Set(value As String)
			msKey = value
		End Set
	End Property

	Public Property MaintenanceMode As DocFolderMaintenanceMode
		Get
			Return miMaintenanceMode
		End Get
		Set(value As DocFolderMaintenanceMode)
			miMaintenanceMode = value
		End Set
	End Property

	''' <summary>
	''' Fetches folder rows through GetTreeView, falls back to a default root when there is no data,
	''' builds the DocFolderItem hierarchy and hands the root list to LoadItems. FolderID, KeyValue
	''' and MaintenanceMode must be set first.
	''' </summary>
	Public Sub ReloadTreeview()

		Dim oDS As System.Data.DataSet
		Dim oDFI As DocFolderItem
		Dim oDFL As System.Collections.Generic.List(Of DocFolderItem)
		Dim oRow As System.Data.DataRow

		mbDirty = False

		' Dropping onto folders is allowed only outside selection-only and multi-select modes.
		If mbSelectionOnlyMode Then
			tvFolders.AllowDrop = False
		ElseIf mbMultiSelectMode Then
			tvFolders.AllowDrop = False
		Else
			tvFolders.AllowDrop = True
		End If


		oDFI = Nothing
		oDS = Nothing

		Try
			' A host exception is handled as "no data": the id becomes 0 and a default tree is
			' built below.
			RaiseEvent GetTreeView(MaintenanceMode, msKey, miFolderID, oDS)
		Catch
			'possible the folder id does not exist...
			'just calling for any folder therefore
			miFolderID = 0
		End Try

		' A requested folder that returned no DataSet is handled the same as no folder.
		If miFolderID > 0 Then
			If oDS Is Nothing Then
				miFolderID = 0
			End If
		End If


		If Not oDS Is Nothing Then
			' A DataSet without tables is discarded and handled as no data.
			If oDS.Tables.Count = 0 Then
				oDS.Dispose()
				oDS = Nothing
				miFolderID = 0
			Else


				'If we've done a reset or saved the case, then there will be two tables
				'We only ever want to load the first of these tables

				Do While oDS.Tables.Count > 1
					' Removing from the front leaves the last table as Tables(0). For example,
					' with three tables returned, only the third is loaded.
					oDS.Tables.RemoveAt(0)
				Loop

			End If

		End If

		If Not oDS Is Nothing Then
			' The id of the first row becomes the folder id. An empty table means no data.
			If oDS.Tables(0).Rows.Count = 0 Then
				miFolderID = 0
			Else
				miFolderID = oDS.Tables(0).Rows(0).Item("id")
			End If

		End If


		oDFL = New System.Collections.Generic.List(Of DocFolderItem)

		' The "All" node uses id 0 and no parent, and it always comes before any other root.
		If mbIncludeAllNode Then
			oDFI = New DocFolderItem
			oDFI.MultiSelectEnabled = mbMultiSelectMode
			oDFI.id = 0
			oDFI.parent = Nothing
			oDFI.foldername = "All"
			oDFI.IsNew = False
			oDFI.IsDeleted = False
			oDFI.FolderIconName = "FolderIconYellow"
			oDFL.Add(oDFI)
		End If

		'if folder ID is null (editing new or existing case) or first time a matter has been created)
		If miFolderID = 0 Then

			' With no folder data in Unspecified mode, a single new root named DefaultRootName is
			' created with a temporary id and IsNew, so the save will create it.
			If MaintenanceMode = DocFolderMaintenanceMode.Unspecified Then

				oDFI = New DocFolderItem
				oDFI.MultiSelectEnabled = mbMultiSelectMode
				mMax += 1
				oDFI.id = mMax
				oDFI.parent = Nothing
				oDFI.foldername = msDefaultRootName
				oDFI.IsNew = True
				oDFI.IsDeleted = False
				oDFI.FolderIconName = "FolderIconYellow"
				oDFL.Add(oDFI)

			Else
				'we have a KEY therefore we are a new case

				If Not String.IsNullOrEmpty(msKey) Then

					' In other modes a default root is created only when a key is set. Otherwise
					' the list holds at most the "All" node.
					oDFI = New DocFolderItem
					oDFI.MultiSelectEnabled = mbMultiSelectMode
					mMax += 1
					oDFI.id = mMax
					oDFI.parent = Nothing
					oDFI.foldername = msDefaultRootName
					oDFI.IsNew = True
					oDFI.IsDeleted = False
					oDFI.FolderIconName = "FolderIconYellow"
					oDFL.Add(oDFI)
				End If

			End If
		Else

			' Used only to look up parents while building the tree, and then replaced by
			' LoadItems.
			moFolderItems = New System.Collections.Generic.Dictionary(Of Integer, DocFolderItem)

			For Each oRow In oDS.Tables(0).Rows

				oDFI = New DocFolderItem

				oDFI.MultiSelectEnabled = mbMultiSelectMode
				oDFI.id = oRow.Item("id")
				oDFI.foldername = oRow.Item("foldername")
				' LoadIconID returns 1 when the stored icon cannot be loaded, so the item keeps a
				' usable icon id.
				oDFI.FolderIconId = LoadIconID(oRow.Item("foldericon"))

				moFolderItems.Add(oDFI.id, oDFI)

				' A parent above 0 makes the row a child. The parent must already have been added,
				' so rows need parents listed before children, or the lookup throws
				' KeyNotFoundException.
				If oRow.Item("parent") > 0 Then
					oDFI.parent = moFolderItems(oRow.Item("parent"))
					oDFI.parent.SubFolders.Add(oDFI)
				Else
					oDFI.parent = Nothing
					oDFL.Add(oDFI)
				End If
				oDFI.IsNew = False
				oDFI.IsDeleted = False

			Next

		End If

		If Not oDS Is Nothing Then
			oDS.Dispose()
			oDS = Nothing
		End If

		' LoadItems raises DirtyStatusChanged with the False set at the top.
		LoadItems(oDFL)

		' With the "All" node shown, the control reports folder 0 rather than the loaded tree's
		' first id.
		If mbIncludeAllNode Then
			miFolderID = 0
		End If

	End Sub

	''' <summary>
	''' Makes sure a bitmap for the icon id is in the shared cache and returns the id to store on
	''' the item. Ids below 100 map to built-in colours, with 1 to 9 named and any other value
	''' yellow, so 42 caches yellow under 42 and returns 42. Higher ids come from GetFolderIcon. If
	''' no bytes are returned or they fail to decode, nothing is cached and 1 is returned.
	''' </summary>
	Private Function LoadIconID(iIconId As Integer) As Integer

		Dim yData() As Byte = Nothing
		Dim oBI As System.Windows.Media.Imaging.BitmapImage
		Dim oMemStr As System.IO.MemoryStream

		'first load the system icons which will be prepopulated in the resources...

		If moFolderIcons Is Nothing Then
			moFolderIcons = New System.Collections.Generic.Dictionary(Of Integer, System.Windows.Media.Imaging.BitmapImage)
		End If

		If Not moFolderIcons.ContainsKey(iIconId) Then

			If iIconId < 100 Then

				Select Case iIconId

					Case 1
						' Any id already in the cache skips this and is returned unchanged.
						oBI = ResCode.GetPNGBitmapImage("FolderIconYellow")
					Case 2
						oBI = ResCode.GetPNGBitmapImage("FolderIconBlue")
					Case 3
						oBI = ResCode.GetPNGBitmapImage("FolderIconCyan")
					Case 4
						oBI = ResCode.GetPNGBitmapImage("FolderIconGreen")
					Case 5
						oBI = ResCode.GetPNGBitmapImage("FolderIconLime")
					Case 6
						oBI = ResCode.GetPNGBitmapImage("FolderIconOrange")
					Case 7
						oBI = ResCode.GetPNGBitmapImage("FolderIconPink")
					Case 8
						oBI = ResCode.GetPNGBitmapImage("FolderIconPurple")
					Case 9
						oBI = ResCode.GetPNGBitmapImage("FolderIconRed")
					Case Else
						oBI = ResCode.GetPNGBitmapImage("FolderIconYellow")
				End Select

				moFolderIcons.Add(iIconId, oBI)
				Return iIconId
			End If


			' Only ids of 100 or more reach the host.
			RaiseEvent GetFolderIcon(iIconId, yData)

			If yData Is Nothing Then
				Return 1
			Else

				oMemStr = Nothing
				Try
					oMemStr = New System.IO.MemoryStream(yData)

					oBI = New System.Windows.Media.Imaging.BitmapImage

					oBI.BeginInit()
					' OnLoad decodes the whole image during EndInit, so the stream can be closed
					' straight afterwards without losing the bitmap.
					oBI.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
					oBI.StreamSource = oMemStr
					oBI.EndInit()

					oMemStr.Close()
					oMemStr.Dispose()
					oMemStr = Nothing
					moFolderIcons.Add(iIconId, oBI)
				Catch
					If Not oMemStr Is Nothing Then
						Try
							oMemStr.Dispose()
							oMemStr = Nothing
						Catch
						End Try
					End If
				End Try

			End If
		End If

		If Not moFolderIcons.ContainsKey(iIconId) Then
			Return 1
		Else
			Return iIconId
		End If

	End Function

	''' <summary>
	''' Stops and drops the error banner timer for hosts tearing the control down. The banner's
	''' visibility is left as it is.
	''' </summary>
	Public Sub KillMyTimers()

		If Not dpError Is Nothing Then
			dpError.Stop()
			dpError.IsEnabled = False
			dpError = Nothing
		End If

	End Sub

	''' <summary>
	''' Works out which folder was right-clicked from the TextBlock, Image or Grid in its template,
	''' selects it and opens the options menu with options suited to the folder's state. It does
	''' nothing in multi-select mode.
	''' </summary>
	Private Sub tvFolders_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tvFolders.MouseRightButtonUp

		Dim oTB As Controls.TextBlock = Nothing
		Dim oI As Controls.Image
		Dim oG As Controls.Grid
		Dim oDFI As DocFolderItem = Nothing
		Dim nID As Integer = -1
		Dim oFL As System.Collections.Generic.List(Of DocFolderItem) = Nothing
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, DocFolderItem)
		Dim oParent As UIElement
		Dim bPresent As Boolean

		If mbMultiSelectMode Then

		Else

			Try
				oTB = TryCast(e.OriginalSource, Controls.TextBlock)
			Catch
			End Try

			'Just in case we've got the click on the Textblock within xaml now...


			If Not oTB Is Nothing Then

				Try
					'this is to stop an exception that seems to be related to click on a folder in documents, 
					'moving to DMS and coming back to there. One minute it is a DocFolderItem the next it is a String....
					'which is it when we click...
					oDFI = TryCast(oTB.DataContext, DocFolderItem)
				Catch

				End Try

			Else

				oI = TryCast(e.OriginalSource, Controls.Image)

				If Not oI Is Nothing Then
					Try
						oDFI = TryCast(oI.DataContext, DocFolderItem)
					Catch
					End Try
				Else
					'Possible we clicked the grid?
					oG = TryCast(e.OriginalSource, Controls.Grid)

					If Not oG Is Nothing Then
						Try
							oDFI = TryCast(oG.DataContext, DocFolderItem)
						Catch
						End Try
					End If
				End If

			End If

			oFL = Nothing

			' No tree loaded means there is nothing to act on.
			oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

			If oFL Is Nothing Then
				Exit Sub
			Else
				If oFL.Count = 0 Then
					Exit Sub
				End If
			End If

			nID = -1

			If Not mbSelectionOnlyMode Then

				' With the handler detached, every container is deselected without raising
				' SelectedFolderChanged. The id of the first focused folder is kept in nID. Both
				' dictionaries share keys because ListFolderItems adds to them together.
				RemoveHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

				For Each oKVP In moFolderItems
					If nID = -1 Then
						If moFolderContainers(oKVP.Key).IsFocused Then
							nID = moFolderItems(oKVP.Key).id
						End If
					End If
					moFolderContainers(oKVP.Key).IsSelected = False
				Next

				AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

			End If


			' A click that hit no folder element only clears the selection.
			If Not oDFI Is Nothing Then

				RemoveHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

				' The clearing pass skipped above runs here in selection-only mode.
				If mbSelectionOnlyMode Then
					For Each oKVP In moFolderItems
						If nID = -1 Then
							If moFolderContainers(oKVP.Key).IsFocused Then
								nID = moFolderItems(oKVP.Key).id
							End If
						End If
						moFolderContainers(oKVP.Key).IsSelected = False
					Next
				End If


				' If the clicked folder is not the focused one, the handler is reattached first so
				' selecting raises SelectedFolderChanged. Re-selecting the focused folder happens
				' with the handler still detached, so no event fires.
				If Not nID = oDFI.id Then

					AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

					moFolderContainers(oDFI.id).IsSelected = True
				Else
					moFolderContainers(oDFI.id).IsSelected = True
					AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

				End If

				' A deleted folder offers only Undo delete. If its parent is also deleted, no menu
				' opens, so the parent must be restored first.
				If oDFI.IsDeleted Then

					If Not oDFI.parent Is Nothing Then
						If oDFI.parent.IsDeleted Then
							Exit Sub
						End If
					End If

					tvDeleteOption.Visibility = Windows.Visibility.Collapsed
					tvUndoDeleteOption.Visibility = Windows.Visibility.Visible

					tvRenameOption.Visibility = Windows.Visibility.Collapsed
					tvAddOption.Visibility = Windows.Visibility.Collapsed
				Else

					tvUndoDeleteOption.Visibility = Windows.Visibility.Collapsed

					' Root folders cannot be deleted, so Delete is hidden for them and
					' FindAndDeleteFolder is not reached for a root through the menu.
					If oDFI.parent Is Nothing Then
						tvDeleteOption.Visibility = Windows.Visibility.Collapsed
					Else
						tvDeleteOption.Visibility = Windows.Visibility.Visible
					End If

					tvRenameOption.Visibility = Windows.Visibility.Visible
					tvAddOption.Visibility = Windows.Visibility.Visible
				End If

				tvResetOption.Visibility = Windows.Visibility.Collapsed
				' Reset is offered only on a root folder in Matter mode.
				If MaintenanceMode = DocFolderMaintenanceMode.Matter Then
					If oDFI.parent Is Nothing Then
						tvResetOption.Visibility = Windows.Visibility.Visible
					End If
				End If

				' In selection-only mode the click only selects, and no menu opens.
				If Not mbSelectionOnlyMode Then
					tvFolderColourList.Visibility = Windows.Visibility.Collapsed

					'This is here to position the dropdown where the mouse button was clicked not where the bloody dropdown was clicked (a long way away possibly)
					oParent = TryCast(e.OriginalSource, UIElement)

					If Not oParent Is Nothing Then
						tvOptions.PlacementTarget = oParent
						tvOptions.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
					Else
						tvOptions.PlacementTarget = Nothing
						tvOptions.Placement = System.Windows.Controls.Primitives.PlacementMode.Mouse
					End If

					bPresent = False
					' The host decides whether there is anything to paste.
					RaiseEvent DocumentsToPaste(bPresent)

					If bPresent Then
						tvPasteOption.Visibility = Windows.Visibility.Visible
					Else
						tvPasteOption.Visibility = Windows.Visibility.Collapsed
					End If

					tvOptions.IsOpen = True
				End If
			End If

		End If

	End Sub

	''' <summary>
	''' Records a folder and its container in both dictionaries, then recurses into its children.
	''' Adding an id twice makes Dictionary.Add throw ArgumentException.
	''' </summary>
	Private Sub ListFolderItems(oTreeItem As Controls.TreeViewItem, oFolderItem As DocFolderItem)


		moFolderContainers.Add(oFolderItem.id, oTreeItem)
		moFolderItems.Add(oFolderItem.id, oFolderItem)

		' Expanding the subtree makes child containers available to ContainerFromIndex, so the
		' tree is always shown fully expanded after a reload.
		If Not oTreeItem.IsExpanded Then
			oTreeItem.ExpandSubtree()
		End If

		Dim nMax As Integer
		Dim nCount As Integer

		nMax = oTreeItem.Items.Count

		For nCount = 0 To nMax - 1

			Dim oTVISub As Controls.TreeViewItem = Nothing
			Dim oDFSub As DocFolderItem = Nothing

			oDFSub = TryCast(oTreeItem.Items(nCount), DocFolderItem)

			' Children without a generated container are skipped and so are missing from both
			' dictionaries.
			oTVISub = TryCast(oTreeItem.ItemContainerGenerator.ContainerFromIndex(nCount), Controls.TreeViewItem)

			If Not oDFSub Is Nothing Then
				If Not oTVISub Is Nothing Then
					ListFolderItems(oTVISub, oDFSub)
				End If
			End If
		Next


	End Sub

	''' <summary>
	''' Displays the given root list and rebuilds the id-to-item and id-to-container dictionaries
	''' that the menu, drop and selection handlers use. Edit handlers first set ItemsSource to a new
	''' empty list, because assigning the same list instance again would not change the property and
	''' the tree would not regenerate.
	''' </summary>
	Public Sub LoadItems(oFolders As System.Collections.Generic.List(Of DocFolderItem))

		tvFolders.ItemsSource = oFolders
		moFolderItems = New System.Collections.Generic.Dictionary(Of Integer, DocFolderItem)
		moFolderContainers = New Generic.Dictionary(Of Integer, Controls.TreeViewItem)

		Dim nMax As Integer
		Dim nCount As Integer

		nMax = tvFolders.Items.Count

		For nCount = 0 To nMax - 1

			Dim oTVI As Controls.TreeViewItem = Nothing
			Dim oDF As DocFolderItem = Nothing

			oDF = TryCast(tvFolders.Items(nCount), DocFolderItem)

			oTVI = TryCast(tvFolders.ItemContainerGenerator.ContainerFromIndex(nCount), Controls.TreeViewItem)

			If Not oDF Is Nothing Then
				If Not oTVI Is Nothing Then
					ListFolderItems(oTVI, oDF)
				End If
			End If
		Next

		' Reports whatever dirty flag the caller left, so each edit reports True.
		RaiseEvent DirtyStatusChanged(mbDirty)

		' Rebuilds the multi-select XML and raises MultiSelectChanged on every load.
		SetMultiSelect()

	End Sub

	''' <summary>
	''' Renames the first selected folder through FolderNameDialog. The tree is marked dirty and
	''' reloaded even when the dialog is cancelled.
	''' </summary>
	Private Sub tvRenameClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim oFL As System.Collections.Generic.List(Of DocFolderItem)
		Dim oFN As DocFolderItem
		Dim oDN As FolderNameDialog
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)

		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then

				oFL = Nothing

				oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

				If oFL Is Nothing Then
					Exit Sub
				Else
					If oFL.Count = 0 Then
						Exit Sub
					End If
				End If

				oFN = moFolderItems(oKVP.Key)

				oDN = New FolderNameDialog(oFN.foldername)
				oDN.Background = moWindowBackground
				oDN.FontFamily = moFontFamily
				oDN.FontSize = mdFontSize
				oDN.tbFolderName.Height = mnDefaultTextBoxHeight

				' Owning the dialog by the hosting window keeps it centred on and above that
				' window.
				oDN.Owner = Window.GetWindow(Me)

				oDN.ShowDialog()

				If Not oDN.Cancelled Then
					oFN.foldername = oDN.FolderName
				End If

				oDN = Nothing

				tvOptions.IsOpen = False

				tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

				mbDirty = True

				LoadItems(oFL)


				Exit Sub
			End If
		Next

		' Reached only when no folder is selected.
		tvOptions.IsOpen = False
	End Sub

	''' <summary>
	''' Passes the first selected folder's id to the host, which does the actual pasting.
	''' </summary>
	Private Sub tvPasteClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)

		tvOptions.IsOpen = False

		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then

				RaiseEvent DocumentsPasted(oKVP.Key)

				Exit Sub
			End If
		Next


	End Sub

	''' <summary>
	''' Adds an unsaved "(New Folder)" child under the first selected folder, reloads so it appears,
	''' selects it, then asks for its name and reloads again.
	''' </summary>
	Private Sub tvAddClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim oFL As System.Collections.Generic.List(Of DocFolderItem)
		Dim oDF As DocFolderItem
		Dim oPar As DocFolderItem
		Dim oDN As FolderNameDialog
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)

		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then

				oFL = Nothing

				oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

				If oFL Is Nothing Then
					Exit Sub
				Else
					If oFL.Count = 0 Then
						Exit Sub
					End If
				End If

				oPar = moFolderItems(oKVP.Key)

				oDF = New DocFolderItem

				oDF.MultiSelectEnabled = mbMultiSelectMode

				' For example, with the counter at 1000000000 the new folder gets id 1000000001.
				mMax += 1
				oDF.id = mMax
				oDF.IsDeleted = False
				oDF.IsNew = True
				oDF.parent = oPar
				oDF.foldername = "(New Folder)"
				oDF.FolderIconName = "FolderIconYellow"

				oPar.SubFolders.Add(oDF)

				tvOptions.IsOpen = False

				tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

				mbDirty = True

				LoadItems(oFL)

				' The new id is missing only if its container was not generated during the reload.
				If moFolderItems.ContainsKey(oDF.id) Then
					moFolderContainers(oDF.id).IsSelected = True
				Else

					' Fallback: the first registered folder named "(New Folder)" is selected and
					' renamed through tvRenameClicked instead. If none is found, the dialog below
					' still renames the new item.
					Dim nMax As Integer = moFolderItems.Keys.Count

					Dim nCount As Integer

					For nCount = 0 To nMax - 1
						If moFolderItems(moFolderItems.Keys(nCount)).foldername = "(New Folder)" Then
							oDF = moFolderItems(moFolderItems.Keys(nCount))
							moFolderContainers(oDF.id).IsSelected = True
							tvRenameClicked(sender, e)
							Exit Sub
						End If
					Next

				End If


				' The default name "(New Folder)" is shown so the user can replace it.
				oDN = New FolderNameDialog(oDF.foldername)
				oDN.Background = moWindowBackground
				oDN.FontFamily = moFontFamily
				oDN.FontSize = mdFontSize

				oDN.tbFolderName.Height = mnDefaultTextBoxHeight

				oDN.Owner = Window.GetWindow(Me)

				oDN.ShowDialog()

				If Not oDN.Cancelled Then
					oDF.foldername = oDN.FolderName
				End If

				oDN = Nothing

				tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

				mbDirty = True

				LoadItems(oFL)

				Exit Sub
			End If
		Next

		tvOptions.IsOpen = False
	End Sub


	''' <summary>
	''' Deletes the first selected folder through FindAndDeleteFolder.
	''' </summary>
	Private Sub tvDeleteClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)

		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then

				FindAndDeleteFolder(moFolderItems(oKVP.Key))

				tvOptions.IsOpen = False

				Exit Sub
			End If
		Next

		tvOptions.IsOpen = False
	End Sub


	''' <summary>
	''' Asks the host for permission and then raises DoReset. The control does not reload itself
	''' afterwards.
	''' </summary>
	Private Sub tvResetClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim bGoAhead As Boolean = False

		tvOptions.IsOpen = False

		RaiseEvent CheckResetRequest(bGoAhead)

		If Not bGoAhead Then
			Exit Sub
		End If

		RaiseEvent DoReset()

	End Sub


	''' <summary>
	''' Unsaved folders are removed from the tree outright, and their children go with them. Saved
	''' non-root folders are only flagged, with their descendants, so the save can report them.
	''' Either way the tree is marked dirty and reloaded.
	''' </summary>
	Private Sub FindAndDeleteFolder(oFI As DocFolderItem)

		If oFI Is Nothing Then
			Exit Sub
		End If

		Dim oFL As System.Collections.Generic.List(Of DocFolderItem)
		Dim [oF] As DocFolderItem


		oFL = Nothing

		oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

		If oFL Is Nothing Then
			Exit Sub
		Else
			If oFL.Count = 0 Then
				Exit Sub
			End If
		End If

		If oFI.IsNew Then
			' The search starts from each root and looks only in SubFolders lists, so a folder
			' held directly in the root list is not removed this way.
			For Each [oF] In oFL
				DeleteNewFolderFrom([oF], oFI)
			Next
		Else
			If oFI.parent Is Nothing Then
				Exit Sub
			Else
				DeleteExistingFolder(oFI)
			End If
		End If

		tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

		mbDirty = True

		LoadItems(oFL)
	End Sub

	''' <summary>
	''' Depth-first search that removes every SubFolders entry that is the same object as oFI. After
	''' a removal the index stays put and the count drops, so the next sibling shifts into the
	''' checked slot and is not skipped.
	''' </summary>
	Private Sub DeleteNewFolderFrom(oFolder As DocFolderItem, oFI As DocFolderItem)

		If oFolder Is Nothing Then
			Exit Sub
		End If

		Dim nMax As Integer
		Dim nCount As Integer

		nMax = oFolder.SubFolders.Count

		nCount = 0
		Do While nCount < nMax
			If oFolder.SubFolders(nCount) Is oFI Then
				oFolder.SubFolders.RemoveAt(nCount)
				nMax -= 1
			Else
				DeleteNewFolderFrom(oFolder.SubFolders(nCount), oFI)
				nCount += 1
			End If
		Loop

	End Sub

	''' <summary>
	''' Flags the folder and its saved descendants IsDeleted and removes unsaved descendants. For
	''' example, a saved A with a new child B and a saved child C ends up as A and C flagged, with B
	''' gone.
	''' </summary>
	Private Sub DeleteExistingFolder(oFolder As DocFolderItem)

		Dim nMax As Integer
		Dim nCount As Integer
		Dim oFI As DocFolderItem

		oFolder.IsDeleted = True

		nMax = oFolder.SubFolders.Count

		nCount = 0
		Do While nCount < nMax
			oFI = oFolder.SubFolders.Item(nCount)
			If oFI.IsNew Then
				' This removes the item at the current index from oFolder, so the count drops
				' while the index stays.
				DeleteNewFolderFrom(oFolder, oFI)
				nMax -= 1
			Else
				DeleteExistingFolder(oFI)
				nCount += 1
			End If
		Loop

	End Sub


	''' <summary>
	''' Restores only the selected folder. Its flagged descendants stay deleted, and the menu only
	''' reaches here when the parent is not deleted.
	''' </summary>
	Private Sub tvUndoDeleteClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim oFL As System.Collections.Generic.List(Of DocFolderItem)
		Dim oFI As DocFolderItem
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)


		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then


				oFL = Nothing

				oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

				If oFL Is Nothing Then
					Exit Sub
				Else
					If oFL.Count = 0 Then
						Exit Sub
					End If
				End If

				oFI = moFolderItems(oKVP.Key)

				oFI.IsDeleted = False

				oFI = Nothing

				tvOptions.IsOpen = False

				tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

				mbDirty = True

				LoadItems(oFL)

				Exit Sub
			End If
		Next

	End Sub

	''' <summary>
	''' Writes the whole tree, deleted and new folders included, to XML for SaveDocFolderTree. An
	''' empty or missing tree saves nothing.
	''' </summary>
	Public Sub SaveChanges()
		Dim oList As System.Collections.Generic.List(Of DocFolderItem) = Nothing

		Dim nMax As Integer
		Dim nCount As Integer
		Dim oDS As System.Data.DataSet

		oList = Nothing

		oList = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

		If oList Is Nothing Then
			Exit Sub
		Else
			If oList.Count = 0 Then
				Exit Sub
			End If
		End If

		Dim oXML As XmlDocument
		Dim oRoot As XmlElement

		oXML = New XmlDocument
		oRoot = oXML.CreateElement("folders")
		oXML.AppendChild(oRoot)


		nMax = oList.Count

		' For example, a saved root 5 with a new child "Letters" gives two folder elements, the
		' second with parent="5" and newfolder="True".
		For nCount = 0 To nMax - 1
			AppendFolderXML(oXML, oRoot, oList(nCount))
		Next


		oDS = Nothing

		Try
			' A host exception is shown in the error banner. The dirty flag is not cleared and the
			' tree is not reloaded here. New folders keep their temporary ids and IsNew until
			' ReloadTreeview runs.
			RaiseEvent SaveDocFolderTree(oXML.OuterXml, oDS)
		Catch ex As Exception
			SetTimedError(ex.Message)
		End Try

		' If the host returns a DataSet, the id of its first row, when an "id" column and a row
		' exist, becomes the current folder id.
		If Not oDS Is Nothing Then

			If Not oDS.Tables Is Nothing Then
				If oDS.Tables.Count > 0 Then
					If Not oDS.Tables(0).Columns Is Nothing Then
						If oDS.Tables(0).Columns.Contains("id") Then
							If Not oDS.Tables(0).Rows Is Nothing Then
								If oDS.Tables(0).Rows.Count > 0 Then
									miFolderID = oDS.Tables(0).Rows(0).Item("id")
								End If
							End If
						End If
					End If
				End If
			End If

			Try
				oDS.Dispose()
			Catch
			End Try

			oDS = Nothing

		End If

	End Sub

	''' <summary>
	''' Writes one folder element and then recurses, so all folders sit flat under the root in
	''' pre-order with each parent before its children. That is the row order ReloadTreeview needs.
	''' Booleans are written by ToString as "True" or "False", and a root gets parent "0".
	''' </summary>
	Private Sub AppendFolderXML(oXML As System.Xml.XmlDocument, oRoot As XmlElement, oFolder As DocFolderItem)

		Dim oFE As XmlElement
		Dim oFA As XmlAttribute
		Dim nMax As Integer
		Dim nCount As Integer

		oFE = oXML.CreateElement("folder")
		oRoot.AppendChild(oFE)


		oFA = oXML.CreateAttribute("id")
		oFA.Value = oFolder.id.ToString
		oFE.Attributes.SetNamedItem(oFA)

		oFA = oXML.CreateAttribute("parent")

		If oFolder.parent Is Nothing Then
			oFA.Value = "0"
		Else
			oFA.Value = oFolder.parent.id.ToString
		End If
		oFE.Attributes.SetNamedItem(oFA)


		oFA = oXML.CreateAttribute("foldername")
		oFA.Value = oFolder.foldername.ToString
		oFE.Attributes.SetNamedItem(oFA)

		oFA = oXML.CreateAttribute("foldericon")
		oFA.Value = oFolder.FolderIconId.ToString
		oFE.Attributes.SetNamedItem(oFA)

		oFA = oXML.CreateAttribute("newfolder")
		oFA.Value = oFolder.IsNew.ToString
		oFE.Attributes.SetNamedItem(oFA)

		oFA = oXML.CreateAttribute("deletefolder")
		oFA.Value = oFolder.IsDeleted.ToString
		oFE.Attributes.SetNamedItem(oFA)

		nMax = oFolder.SubFolders.Count

		For nCount = 0 To nMax - 1
			AppendFolderXML(oXML, oRoot, oFolder.SubFolders(nCount))
		Next


	End Sub



	''' <summary>
	''' Starts a folder drag from a folder's TextBlock, carrying the DocFolderItem as data. It does
	''' nothing in selection-only or multi-select mode. DoDragDrop returns only when the drag ends.
	''' </summary>
	Private Sub TryDrag(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		If mbSelectionOnlyMode Then
			Exit Sub
		End If

		If mbMultiSelectMode Then
			Exit Sub
		End If

		Dim oTB As Controls.TextBlock = Nothing
		oTB = TryCast(sender, Controls.TextBlock)

		If oTB Is Nothing Then Exit Sub

		Dim oDFI As DocFolderItem = Nothing

		oDFI = TryCast(oTB.DataContext, DocFolderItem)

		If oDFI Is Nothing Then Exit Sub

		' Recorded before the drag so the drop checks can measure how soon the folder is dragged
		' over a target.
		mdtDragStarted = Date.Now

		DragDrop.DoDragDrop(oTB, oDFI, DragDropEffects.Move)

	End Sub


	''' <summary>
	''' Shows the message in the error banner and starts a fresh one-second timer, replacing any
	''' running one, so the banner stays for a second after the latest message.
	''' </summary>
	Private Sub SetTimedError(sError As String)
		If Not dpError Is Nothing Then
			dpError.Stop()
			dpError.IsEnabled = False
			dpError = Nothing
		End If
		gError.Visibility = Windows.Visibility.Visible
		tbError.Text = sError

		' ApplicationIdle priority lets the tick run only once the dispatcher has no more urgent
		' work.
		dpError = New System.Windows.Threading.DispatcherTimer(Windows.Threading.DispatcherPriority.ApplicationIdle)

		dpError.Interval = TimeSpan.FromSeconds(1)

		dpError.IsEnabled = True

	End Sub


	''' <summary>
	''' One-shot: the timer is discarded on its first tick and the banner hidden.
	''' </summary>
	Private Sub dpError_Tick(sender As Object, e As System.EventArgs) Handles dpError.Tick
		If Not dpError Is Nothing Then
			dpError.Stop()
			dpError.IsEnabled = False
			dpError = Nothing
		End If
		gError.Visibility = Windows.Visibility.Collapsed
	End Sub


	''' <summary>
	''' Runs the same validation as a drop so the cursor effect and error banner update while
	''' dragging. The out values are discarded.
	''' </summary>
	Private Sub CheckDrag(sender As Object, e As System.Windows.DragEventArgs)
		DragDropCheckSourceAndTarget(sender, e, Nothing, Nothing, Nothing)
	End Sub

	''' <summary>
	''' Drop handler. Folder drags are moved at once. Document drags are moved at once with the
	''' left-button setting, and otherwise the drop menu opens with the target and documents kept in
	''' tvDrop.Tag.
	''' </summary>
	Private Sub CheckDrop(sender As Object, e As System.Windows.DragEventArgs)

		Dim oDFI As DocFolderItem = Nothing
		Dim oDFOver As DocFolderItem = Nothing
		Dim oDocs As Object = Nothing

		If Not DragDropCheckSourceAndTarget(sender, e, oDFI, oDFOver, oDocs) Then
			Exit Sub
		End If

		If oDFOver Is Nothing Then Exit Sub

		If Not oDFI Is Nothing Then
			DropFolder(oDFI, oDFOver)
		Else

			If mnDocumentButtonUsed = DocFolderDocumentDragDropButton.LeftButton Then
				'default Move on left button
				DropDocuments(oDFOver, oDocs, DocFolderDropOption.Move)

			Else

				' The drop menu handlers read this container back from tvDrop.Tag after the user
				' chooses.
				Dim oDFDC As New DocFolderDropContainer
				oDFDC.oDFOver = oDFOver
				oDFDC.oDocs = oDocs

				tvDrop.Tag = oDFDC
				Dim oOpener As UIElement

				oOpener = TryCast(sender, UIElement)

				tbDropCopy.FontWeight = Windows.FontWeights.Normal
				tbDropLink.FontWeight = Windows.FontWeights.Normal
				tvDropMove.Visibility = Windows.Visibility.Visible
				tvDropLink.Visibility = Windows.Visibility.Visible

				Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, DocFolderItem)

				' If a selected folder is the drop target, only Copy remains and is shown bold. If
				' the "All" node is selected, Move is hidden and Link is shown bold.
				For Each oKVP In moFolderItems
					If moFolderContainers(oKVP.Key).IsSelected Then
						If moFolderItems(oKVP.Key) Is oDFOver Then
							tvDropLink.Visibility = Windows.Visibility.Collapsed
							tbDropCopy.FontWeight = Windows.FontWeights.Bold
							tvDropMove.Visibility = Windows.Visibility.Collapsed
						End If

						If moFolderItems(oKVP.Key).id = 0 Then
							tbDropLink.FontWeight = Windows.FontWeights.Bold
							tvDropMove.Visibility = Windows.Visibility.Collapsed
						End If
					End If
				Next


				If Not oOpener Is Nothing Then
					tvDrop.PlacementTarget = oOpener
					tvDrop.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
				Else
					tvDrop.PlacementTarget = Nothing
					tvDrop.Placement = System.Windows.Controls.Primitives.PlacementMode.Mouse
				End If

				tvDrop.IsOpen = True
			End If
		End If

	End Sub


	''' <summary>
	''' Detaches the folder from its current parent by reference and appends it at the end of the
	''' target's SubFolders. It relies on DragDropCheckSourceAndTarget having rejected root folders,
	''' drops onto the same parent, and drops into the folder's own subtree.
	''' </summary>
	Private Sub DropFolder(oDFI As DocFolderItem, oDFOver As DocFolderItem)
		Dim oDFIOld As DocFolderItem = oDFI.parent
		Dim nMax As Integer
		Dim nCount As Integer

		nMax = oDFIOld.SubFolders.Count
		nCount = 0
		Do While nCount < nMax
			If oDFIOld.SubFolders(nCount) Is oDFI Then
				oDFIOld.SubFolders.RemoveAt(nCount)
				nMax -= 1
			Else
				nCount += 1
			End If
		Loop

		oDFI.parent = oDFOver
		oDFOver.SubFolders.Add(oDFI)

		Dim oFL As System.Collections.Generic.List(Of DocFolderItem)


		oFL = Nothing

		oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

		If oFL Is Nothing Then
			Exit Sub
		Else
			If oFL.Count = 0 Then
				Exit Sub
			End If
		End If

		tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

		mbDirty = True

		LoadItems(oFL)

	End Sub


	''' <summary>
	''' Builds the "copydocstofolders" XML for the dropped documents, raises the event matching the
	''' chosen option and selects the target folder. For example, references 11, 0 and 14 dropped on
	''' folder 7 give two copy elements with tofolder="7".
	''' </summary>
	Private Sub DropDocuments(oDFOver As DocFolderItem, oDocs As Object, nOption As DocFolderDropOption)

		If oDFOver Is Nothing Then
			Exit Sub
		End If

		Dim nTo As Integer

		nTo = oDFOver.id

		If oDocs Is Nothing Then
			Exit Sub
		End If


		Dim nMax As Integer = 0

		RaiseEvent GetDraggedDocumentListCount(oDocs, nMax)

		' Nothing is raised when the host reports no documents.
		If nMax = 0 Then
			Exit Sub
		End If

		Dim nCount As Integer = 0
		Dim oDocDoc As System.Xml.XmlDocument
		Dim oDocRoot As System.Xml.XmlElement
		Dim nTrackReference As Integer
		Dim oElem As XmlElement
		Dim oAttr As XmlAttribute

		oDocDoc = New XmlDocument
		oDocRoot = oDocDoc.CreateElement("copydocstofolders")
		oDocDoc.AppendChild(oDocRoot)

		Do While nCount < nMax

			nTrackReference = 0

			RaiseEvent GetTrackReference(oDocs, nCount, nTrackReference)

			If Not nTrackReference = 0 Then

				oElem = oDocDoc.CreateElement("copy")
				oDocRoot.AppendChild(oElem)

				oAttr = oDocDoc.CreateAttribute("trackreference")
				oAttr.Value = nTrackReference.ToString
				oElem.Attributes.SetNamedItem(oAttr)

				oAttr = oDocDoc.CreateAttribute("tofolder")
				oAttr.Value = nTo.ToString
				oElem.Attributes.SetNamedItem(oAttr)

			End If

			nCount += 1
		Loop

		' The event is still raised when every reference was 0 and the XML has no copy elements.
		Select Case nOption

			Case DocFolderDropOption.Copy
				RaiseEvent CopyDocsToFolder(oDocDoc.OuterXml)
			Case DocFolderDropOption.Move
				RaiseEvent MoveDocsToFolder(oDocDoc.OuterXml)
			Case DocFolderDropOption.Link
				RaiseEvent DuplicateDocsToFolder(oDocDoc.OuterXml)
		End Select

		' SelectFolderId reattaches the selection handler before selecting, so the host also gets
		' SelectedFolderChanged for the target.
		SelectFolderId(nTo)

	End Sub


	'returns doc id list IF it is a document drag
	'returns folder item if it is a folder drag
	Private Function DragDropCheckSourceAndTarget(sender As Object, e As System.Windows.DragEventArgs, ByRef oDFI As DocFolderItem,
															 ByRef oDFOver As DocFolderItem, ByRef oDocs As Object) As Boolean

		' Decides whether a drop is allowed, sets e.Effects to match, and fills oDFOver with the
		' target. It fills oDocs for a document drag or oDFI for a folder drag. Every rejection
		' sets Effects to None and marks the event handled.
		If mbMultiSelectMode Then
			e.Effects = DragDropEffects.None
			e.Handled = True
			Return False
		End If

		' The DocFolderItem type is looked up by the executing assembly's name plus
		' ".DocFolderItem", and that type is the data format set by TryDrag.
		Dim sAssemblyName As String = Reflection.Assembly.GetExecutingAssembly.GetName.Name
		Dim oDFIType As System.Type = System.Type.GetType(sAssemblyName & ".DocFolderItem")


		Dim oTB As Controls.TextBlock = Nothing
		oTB = Nothing

		'13-3-13 - trying a new trick to help the dragdrop when the image can't me dtragged...
		Dim oG As Controls.Grid = Nothing
		' The target folder comes from the DataContext of either the Grid or the TextBlock in the
		' folder template.
		oG = TryCast(sender, Controls.Grid)

		If Not oG Is Nothing Then
			oDFOver = TryCast(oG.DataContext, DocFolderItem)
		End If

		If oDFOver Is Nothing Then
			oTB = TryCast(sender, Controls.TextBlock)
			If oTB Is Nothing Then
				e.Effects = DragDropEffects.None
				e.Handled = True
				Return False
			Else
				oDFOver = TryCast(oTB.DataContext, DocFolderItem)
			End If
		End If

		If oDFOver Is Nothing Then
			e.Effects = DragDropEffects.None
			e.Handled = True
			Return False
		Else

			' Documents are checked before folders. Any folder except "All" accepts them, and Copy
			' is shown as the drag effect whatever option is later chosen.
			If Not moDocumentListType Is Nothing Then
				If e.Data.GetDataPresent(moDocumentListType) Then
					If oDFOver.id = 0 Then
						SetTimedError(ResCode.GetResourceString("DocFolderCannotCopyToAllNode"))
						e.Effects = DragDropEffects.None
						e.Handled = True
						Return False
					End If
					e.Effects = DragDropEffects.Copy
					e.Handled = True
					gError.Visibility = Windows.Visibility.Collapsed

					oDocs = e.Data.GetData(moDocumentListType)

					Return True

				End If
			End If

			Dim dt As Date = Date.Now

			'Works out likeliness of accidental drag...

			Dim nTicks As Long

			nTicks = dt.Ticks - mdtDragStarted.Ticks

			' A tick is 100 ns, so 1,000,000 ticks is 100 ms. A folder drag over a target within
			' that time of TryDrag is ignored as accidental, and document drags never reach this
			' check.
			If nTicks < 1000000 Then
				e.Effects = DragDropEffects.None
				e.Handled = True
				Return False
			End If


			If e.Data.GetDataPresent(oDFIType) Then
				oDFI = e.Data.GetData(oDFIType)
			End If

			If oDFI Is Nothing Then
				e.Effects = DragDropEffects.None
				e.Handled = True
				Return False
			Else
				' Folders that are unsaved, deleted, or dropped into unsaved or deleted targets
				' are refused with a message, so moves only involve folders that exist on the
				' host.
				If oDFI.IsNew Then
					SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveUnsaved"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				If oDFI.IsDeleted Then
					SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveDeleted"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				If oDFOver.IsNew Then
					SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveIntoUnsaved"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				If oDFOver.IsDeleted Then
					SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveIntoDeleted"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				' Roots cannot move, and a drop onto the current parent would change nothing.
				If oDFI.parent Is Nothing Then
					SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveRoot"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				If oDFOver Is oDFI.parent Then
					SetTimedError(ResCode.GetResourceString("DocFolderNothingMoved"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				If oDFOver Is oDFI Then
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				End If

				Dim bInnerChild As Boolean = False

				' Walks from the target up to its root. Meeting the dragged folder means the
				' target lies inside it, so for A moved onto A >>> B >>> C the walk C, B, A finds
				' A and refuses.
				Dim oPar As DocFolderItem = oDFOver

				Do While Not oPar Is Nothing

					If oPar Is oDFI Then
						bInnerChild = True
						Exit Do
					End If

					oPar = oPar.parent
				Loop


				If bInnerChild Then
					SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveToChild"))
					e.Effects = DragDropEffects.None
					e.Handled = True
					Return False
				Else

					gError.Visibility = Windows.Visibility.Collapsed

					Return True
				End If
			End If
		End If

	End Function

	''' <summary>
	''' Reports the newly selected folder with its id, name and root-to-folder path. In multi-select
	''' mode it clears the selection instead, so tree selection never sticks there.
	''' </summary>
	Private Sub tvFolders_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))

		If mbMultiSelectMode Then
			SelectFolderId(-1)
		Else

			Dim oDFI As DocFolderItem = Nothing

			If Not tvFolders Is Nothing Then
				If Not tvFolders.SelectedItem Is Nothing Then
					Try
						oDFI = TryCast(tvFolders.SelectedItem, DocFolderItem)
					Catch
					End Try
				End If
			End If

			If oDFI Is Nothing Then
				' No selection is reported as id 0 with empty name and path.
				RaiseEvent SelectedFolderChanged(0, "", "")
			Else
				Dim sPath As String = String.Empty

				Dim nID As Integer
				Dim sFolder As String
				nID = oDFI.id
				sFolder = oDFI.foldername
				' The path is built from the folder upwards by prefixing each ancestor, for
				' example "Documents >>> Letters >>> Sent".
				Do While Not oDFI Is Nothing
					If Not String.IsNullOrEmpty(sPath) Then
						sPath = " >>> " & sPath
					End If
					sPath = oDFI.foldername & sPath
					oDFI = oDFI.parent
				Loop

				RaiseEvent SelectedFolderChanged(nID, sFolder, sPath)
			End If
		End If

	End Sub

	''' <summary>
	''' Deselects every folder and then selects the one with the given id, raising
	''' SelectedFolderChanged. An unknown id, such as -1, leaves nothing selected.
	''' </summary>
	Public Sub SelectFolderId(nId As Integer)

		If moFolderContainers Is Nothing Then
			Exit Sub
		End If

		If moFolderContainers.Count = 0 Then
			Exit Sub
		End If

		' Deselecting runs with the handler detached so only the final selection raises an event.
		RemoveHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, DocFolderItem)

		For Each oKVP In moFolderItems
			moFolderContainers(oKVP.Key).IsSelected = False
		Next

		AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged

		If Not moFolderContainers.ContainsKey(nId) Then
			Exit Sub
		End If

		Try
			moFolderContainers(nId).IsSelected = True
		Catch
		End Try

	End Sub

	''' <summary>
	''' Asks the host for the document drag type and display settings. While the host leaves the
	''' type Nothing, this runs again on every Loaded, and a font size of 0 or less is not applied.
	''' </summary>
	Private Sub DocFolderControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

		If moDocumentListType Is Nothing Then
			RaiseEvent GetDocsType(moDocumentListType)

			'FontFamily, FontSize, DefaultTextBoxHeight, WindowBackground

			RaiseEvent GetDisplaySettings(moFontFamily, mdFontSize, mnDefaultTextBoxHeight, moWindowBackground)

			If Not moFontFamily Is Nothing Then
				Me.FontFamily = moFontFamily
			End If

			If mdFontSize > 0 Then
				Me.FontSize = mdFontSize
			End If
		End If
	End Sub

	Private Sub MultiSelectChange(sender As Object, e As System.Windows.RoutedEventArgs)
		SetMultiSelect()
	End Sub

	''' <summary>
	''' Rebuilds the "selectedfolders" XML from folders with IsMultiSelected, in dictionary order,
	''' and tells the host. Folders missing from moFolderItems are not listed.
	''' </summary>
	Private Sub SetMultiSelect()
		moMultiSelect = New XmlDocument
		Dim oRoot As XmlElement
		oRoot = moMultiSelect.CreateElement("selectedfolders")
		moMultiSelect.AppendChild(oRoot)

		Dim oDFI As DocFolderItem
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, DocFolderItem)
		Dim oFE As XmlElement
		Dim oFA As XmlAttribute

		For Each oKVP In moFolderItems

			oDFI = oKVP.Value
			If oDFI.IsMultiSelected Then
				oFE = moMultiSelect.CreateElement("folder")
				oRoot.AppendChild(oFE)

				oFA = moMultiSelect.CreateAttribute("id")
				oFA.Value = oDFI.id.ToString
				oFE.Attributes.SetNamedItem(oFA)
			End If
		Next
		RaiseEvent MultiSelectChanged()
	End Sub

	''' <summary>
	''' Nothing until the first LoadItems has run.
	''' </summary>
	Public ReadOnly Property MultiSelect As XmlDocument
		Get
			Return moMultiSelect
		End Get
	End Property


	''' <summary>
	''' Entering any other menu option hides the colour submenu that ShowFolderColours opened.
	''' </summary>
	Private Sub GenericEnterMenuOption(sender As Object, e As System.Windows.Input.MouseEventArgs)
		HideFolderColours(sender, e)
	End Sub

	Private Sub HideFolderColours(sender As Object, e As System.Windows.Input.MouseEventArgs)
		tvFolderColourList.Visibility = Windows.Visibility.Collapsed
	End Sub

	Private Sub ShowFolderColours(sender As Object, e As System.Windows.Input.MouseEventArgs)
		tvFolderColourList.Visibility = Windows.Visibility.Visible
	End Sub

	''' <summary>
	''' Sets the icon of the first selected folder through LoadIconID, which also caches the bitmap,
	''' then marks the tree dirty and reloads. The colour handlers below pass 1 to 9, the built-in
	''' colours.
	''' </summary>
	Private Sub SetFolderColour(sender As Object, e As System.Windows.Input.MouseButtonEventArgs, nColourID As Integer)
		Dim oFL As System.Collections.Generic.List(Of DocFolderItem) = Nothing
		Dim oDFI As DocFolderItem
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)

		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then

				oFL = Nothing

				oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

				If oFL Is Nothing Then
					Exit Sub
				Else
					If oFL.Count = 0 Then
						Exit Sub
					End If
				End If

				oDFI = moFolderItems(oKVP.Key)

				oDFI.FolderIconId = LoadIconID(nColourID)

				tvOptions.IsOpen = False

				tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

				mbDirty = True

				LoadItems(oFL)

				Exit Sub
			End If
		Next

		tvOptions.IsOpen = False

	End Sub


	Private Sub tvFolderColourYellowClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 1)
	End Sub


	Private Sub tvFolderColourBlueClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 2)

	End Sub

	Private Sub tvFolderColourCyanClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 3)
	End Sub

	Private Sub tvFolderColourGreenClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 4)

	End Sub

	Private Sub tvFolderColourLimeClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 5)

	End Sub

	Private Sub tvFolderColourOrangeClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 6)

	End Sub

	Private Sub tvFolderColourPinkClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 7)

	End Sub

	Private Sub tvFolderColourPurpleClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 8)

	End Sub

	Private Sub tvFolderColourRedClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		SetFolderColour(sender, e, 9)
	End Sub

	''' <summary>
	''' Lets the user pick a PNG as the icon for the first selected folder. The image is decoded
	''' locally, the bytes are stored through StoreFolderIcon, and the returned id is assigned to
	''' the folder.
	''' </summary>
	Private Sub tvFolderColourUploadClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim bFound As Boolean
		Dim nFind As Integer
		Dim sFilename As String = String.Empty
		Dim oFD As System.Windows.Forms.FileDialog
		Dim yBytes() As Byte
		Dim oDFI As DocFolderItem = Nothing
		Dim oFL As System.Collections.Generic.List(Of DocFolderItem) = Nothing
		Dim oKVP As System.Collections.Generic.KeyValuePair(Of Integer, Controls.TreeViewItem)

		tvOptions.IsOpen = False

		For Each oKVP In moFolderContainers
			If oKVP.Value.IsSelected Then

				oFL = TryCast(tvFolders.ItemsSource, System.Collections.Generic.List(Of DocFolderItem))

				If oFL Is Nothing Then
					Exit Sub
				Else
					If oFL.Count = 0 Then
						Exit Sub
					End If
				End If

				oDFI = moFolderItems(oKVP.Key)
				Exit For
			End If
		Next

		If oDFI Is Nothing Then
			Exit Sub
		End If


		oFD = New System.Windows.Forms.OpenFileDialog
		oFD.CheckPathExists = True
		oFD.CheckFileExists = True
		oFD.FileName = "*.png"
		oFD.Filter = "PNG Image Files|*.png"

		bFound = False

		If oFD.ShowDialog = Forms.DialogResult.OK Then
			sFilename = oFD.FileName
			' The name must end in ".png" in any letter case. "a.png.txt" fails, because the text
			' after the last ".png" is not exactly ".png".
			nFind = sFilename.ToLower.LastIndexOf(".png")

			If nFind > -1 Then
				If sFilename.Substring(nFind).ToLower = ".png" Then
					bFound = True
				End If
			End If

		End If

		oFD.Dispose()
		oFD = Nothing

		If Not bFound Then
			Exit Sub
		End If

		'use a memory stream as the image source?


		yBytes = System.IO.File.ReadAllBytes(sFilename)

		Dim msFolderIcon As MemoryStream

		msFolderIcon = New MemoryStream(yBytes)
		' Decoding happens before StoreFolderIcon, so a file that cannot be decoded raises here
		' and the host never receives it.
		Dim oBI As New System.Windows.Media.Imaging.BitmapImage
		oBI.BeginInit()

		oBI.StreamSource = msFolderIcon

		oBI.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad

		oBI.EndInit()
		msFolderIcon.Close()
		msFolderIcon.Dispose()
		msFolderIcon = Nothing


		Dim nNewID As Integer = 0

		RaiseEvent StoreFolderIcon(yBytes, nNewID)

		If moFolderIcons Is Nothing Then
			moFolderIcons = New System.Collections.Generic.Dictionary(Of Integer, System.Windows.Media.Imaging.BitmapImage)
		End If

		' Caching the already decoded bitmap under the new id means LoadIconID finds it and does
		' not ask the host for the bytes again.
		If Not moFolderIcons.ContainsKey(nNewID) Then
			moFolderIcons.Add(nNewID, oBI)
		End If

		oDFI.FolderIconId = LoadIconID(nNewID)


		tvOptions.IsOpen = False

		tvFolders.ItemsSource = New System.Collections.Generic.List(Of DocFolderItem)

		mbDirty = True

		LoadItems(oFL)
	End Sub

	''' <summary>
	''' Applies the drop option chosen from the drop menu to the stored target and documents. A host
	''' exception is shown in the error banner, and the stored drop is cleared either way.
	''' </summary>
	Private Sub tvDropMoveClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

		Dim oDFDC As DocFolderDropContainer

		oDFDC = TryCast(tvDrop.Tag, DocFolderDropContainer)

		If oDFDC Is Nothing Then
			Exit Sub
		End If

		Try
			DropDocuments(oDFDC.oDFOver, oDFDC.oDocs, DocFolderDropOption.Move)
		Catch ex As Exception
			SetTimedError(ex.Message)
		End Try

		tvDrop.Tag = Nothing

		tvDrop.IsOpen = False

	End Sub
	Private Sub tvDropCopyClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		Dim oDFDC As DocFolderDropContainer

		oDFDC = TryCast(tvDrop.Tag, DocFolderDropContainer)

		If oDFDC Is Nothing Then
			Exit Sub
		End If

		Try
			DropDocuments(oDFDC.oDFOver, oDFDC.oDocs, DocFolderDropOption.Copy)
		Catch ex As Exception
			SetTimedError(ex.Message)
		End Try

		tvDrop.Tag = Nothing

		tvDrop.IsOpen = False
	End Sub
	Private Sub tvDropLinkClicked(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
		Dim oDFDC As DocFolderDropContainer

		oDFDC = TryCast(tvDrop.Tag, DocFolderDropContainer)

		If oDFDC Is Nothing Then
			Exit Sub
		End If

		Try
			DropDocuments(oDFDC.oDFOver, oDFDC.oDocs, DocFolderDropOption.Link)
		Catch ex As Exception
			SetTimedError(ex.Message)
		End Try

		tvDrop.Tag = Nothing

		tvDrop.IsOpen = False
	End Sub

	''' <summary>
	''' Clears the pending drop whenever the menu closes, so a later menu click without a fresh drop
	''' does nothing.
	''' </summary>
	Private Sub tvDrop_Closed(sender As Object, e As System.EventArgs) Handles tvDrop.Closed
		tvDrop.Tag = Nothing
	End Sub


End Class
