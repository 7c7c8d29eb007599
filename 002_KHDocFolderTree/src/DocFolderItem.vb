' Models one node of a bindable document-folder tree: an id, a name, a parent link, a SubFolders
' list, new/deleted and multi-select flags, and a folder icon, with PropertyChanged raised so
' bound views refresh. FolderIconId and FolderIconName keep each other in step, mapping the
' built-in ids 1–9 to named icons. Other ids resolve through DocFolderControl.moFolderIcons or
' fall back to yellow. FolderIcon loads its bitmap lazily and caches it, and both icon setters
' clear that cache. The visibility, colour, strikethrough and tooltip properties are derived from
' IsNew, IsDeleted and parent, so those setters also announce the derived names.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class DocFolderItem
  Implements System.ComponentModel.INotifyPropertyChanged

  Event PropertyChanged(ByVal sender As Object,
                        ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
  Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

  Private miid As Integer
  Private mbIsNew As Boolean
  Private mbIsDeleted As Boolean
  Private mbIsMultiSelected As Boolean
  Private mbMultiSelectEnabled As Boolean
  Private msfoldername As String
  Private moparent As DocFolderItem
  ''' <summary>
  ''' Icon id: 0 until set, 1–9 for the built-in colours. The FolderIcon getter looks up values
  ''' above 99 in DocFolderControl.moFolderIcons.
  ''' </summary>
  Private mnFolderIcon As Integer = 0
  Private msFolderIcon As String
  ''' <summary>
  ''' Cached bitmap; Nothing means the next FolderIcon read loads it again.
  ''' </summary>
  Private moFolderIcon As BitmapImage = Nothing

  Public Property FolderIconId As Integer
    Get
      Return mnFolderIcon
    End Get
    Set(value As Integer)
      mnFolderIcon = value
      Select Case value
        Case 1
          msFolderIcon = "FolderIconYellow"
        Case 2
          msFolderIcon = "FolderIconBlue"
        Case 3
          msFolderIcon = "FolderIconCyan"
        Case 4
          msFolderIcon = "FolderIconGreen"
        Case 5
          msFolderIcon = "FolderIconLime"
        Case 6
          msFolderIcon = "FolderIconOrange"
        Case 7
          msFolderIcon = "FolderIconPink"
        Case 8
          msFolderIcon = "FolderIconPurple"
        Case 9
          msFolderIcon = "FolderIconRed"
        ' Unknown ids fall back to yellow unless the shared icon dictionary has the key. Example:
        ' 0 becomes id 1 "FolderIconYellow". 150 with a dictionary entry keeps id 150 and a blank
        ' name, so FolderIcon takes it from the dictionary.
        Case Else
          If DocFolderControl.moFolderIcons Is Nothing Then
            msFolderIcon = "FolderIconYellow"
            mnFolderIcon = 1
          ElseIf Not DocFolderControl.moFolderIcons.ContainsKey(value) Then
            msFolderIcon = "FolderIconYellow"
            mnFolderIcon = 1
          Else
            msFolderIcon = ""
          End If
      End Select
      ' Drop the cached bitmap so the new id takes effect on the next FolderIcon read.
      moFolderIcon = Nothing
      NotifyPropertyChanged("FolderIconId")
      NotifyPropertyChanged("FolderIconName")
      NotifyPropertyChanged("FolderIcon")
    End Set
  End Property
  Public Property FolderIconName As String
    Get
      Return msFolderIcon
    End Get
    Set(value As String)
      ' Reverse of FolderIconId. An unrecognised name sets id 0 but is still stored, so FolderIcon
      ' tries to load a resource by that name.
      Select Case value
        Case "FolderIconYellow"
          mnFolderIcon = 1
        Case "FolderIconBlue"
          mnFolderIcon = 2
        Case "FolderIconCyan"
          mnFolderIcon = 3
        Case "FolderIconGreen"
          mnFolderIcon = 4
        Case "FolderIconLime"
          mnFolderIcon = 5
        Case "FolderIconOrange"
          mnFolderIcon = 6
        Case "FolderIconPink"
          mnFolderIcon = 7
        Case "FolderIconPurple"
          mnFolderIcon = 8
        Case "FolderIconRed"
          mnFolderIcon = 9
        Case Else
          mnFolderIcon = 0
      End Select
      msFolderIcon = value
      moFolderIcon = Nothing
      NotifyPropertyChanged("FolderIconName")
      NotifyPropertyChanged("FolderIconId")
      NotifyPropertyChanged("FolderIcon")
    End Set
  End Property
  ''' <summary>
  ''' A custom id (above 99) returns the dictionary bitmap at once. A missing entry resets id and
  ''' name to yellow, without raising PropertyChanged, and then loads the resource. If the named
  ''' resource fails to load, the yellow one is tried, and if that fails too the getter returns
  ''' Nothing.
  ''' </summary>
  Public ReadOnly Property FolderIcon As BitmapImage
    Get
      If moFolderIcon Is Nothing Then
        If mnFolderIcon > 99 Then
          If DocFolderControl.moFolderIcons Is Nothing Then
            msFolderIcon = "FolderIconYellow"
            mnFolderIcon = 1
          ElseIf Not DocFolderControl.moFolderIcons.ContainsKey(mnFolderIcon) Then
            msFolderIcon = "FolderIconYellow"
            mnFolderIcon = 1
          Else
            moFolderIcon = DocFolderControl.moFolderIcons.Item(mnFolderIcon)
            Return moFolderIcon
          End If
        End If
        Try
          moFolderIcon = ResCode.GetPNGBitmapImage(msFolderIcon)
        Catch
          Try
            moFolderIcon = ResCode.GetPNGBitmapImage("FolderIconYellow")
          Catch

          End Try
        End Try
      End If

      Return moFolderIcon
    End Get
  End Property
  ''' <summary>
  ''' Bindings match on these strings, so each name passed must equal a property name exactly.
  ''' </summary>
  Private Sub NotifyPropertyChanged(ByVal info As String)
    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
  End Sub

  Public Property id() As Integer
    Get
      Return miid
    End Get
    Set(ByVal value As Integer)
      miid = value
      NotifyPropertyChanged("id")
    End Set
  End Property
  Public Property IsNew() As Boolean
    Get
      Return mbIsNew
    End Get
    Set(ByVal value As Boolean)
      ' NewVisibility and the other derived properties are recomputed from the flags, so they must
      ' be announced here or bound views keep stale values.
      mbIsNew = value
      NotifyPropertyChanged("IsNew")
      NotifyPropertyChanged("NewVisibility")
      NotifyPropertyChanged("DeletedVisibility")
      NotifyPropertyChanged("FolderColour")
      NotifyPropertyChanged("FolderDecorations")
      NotifyPropertyChanged("ToolTip")

    End Set
  End Property
  Public ReadOnly Property NewVisibility As Windows.Visibility
    Get
      If IsNew = True Then
        Return Windows.Visibility.Visible
      Else
        Return Windows.Visibility.Collapsed
      End If
    End Get
  End Property
  Public ReadOnly Property DeletedVisibility As Windows.Visibility
    Get
      If IsDeleted = True Then
        Return Windows.Visibility.Visible
      Else
        Return Windows.Visibility.Collapsed
      End If
    End Get
  End Property
  Public ReadOnly Property FolderColour As Brush
    Get
      If IsDeleted = True Then
        Return Brushes.LightGray
      Else
        Return Brushes.Black
      End If
    End Get
  End Property
  Public ReadOnly Property FolderDecorations As TextDecorationCollection
    Get
      If IsDeleted = True Then
        Return TextDecorations.Strikethrough
      Else
        Return Nothing
      End If
    End Get
  End Property
  ''' <summary>
  ''' A live item with no parent is treated as the root. A deleted item reads parent.IsDeleted, so
  ''' it is expected to have a parent, and it asks for the parent to be reinstated first when that
  ''' parent is also deleted.
  ''' </summary>
  Public ReadOnly Property ToolTip As String
    Get
      If IsDeleted = False Then
        If parent Is Nothing Then
          Return ResCode.GetResourceString("DocFolderRoot")
        Else
          Return ResCode.GetResourceString("RightClickForOptions")
        End If
      Else
        If parent.IsDeleted = True Then
          Return ResCode.GetResourceString("DocFolderPleaseReinstateParentFirst")
        Else
          Return ResCode.GetResourceString("DocFolderRightClickToReinstate")
        End If
      End If
    End Get
  End Property
  Public Property IsDeleted() As Boolean
    Get
      Return mbIsDeleted
    End Get
    Set(ByVal value As Boolean)
      ' Deleting greys the name, strikes it through, shows the deleted marker and changes the
      ' tooltip, so all of those are announced.
      mbIsDeleted = value
      NotifyPropertyChanged("IsDeleted")
      NotifyPropertyChanged("NewVisibility")
      NotifyPropertyChanged("DeletedVisibility")
      NotifyPropertyChanged("FolderColour")
      NotifyPropertyChanged("FolderDecorations")
      NotifyPropertyChanged("ToolTip")
    End Set
  End Property
  Public Property foldername() As String
    Get
      Return msfoldername
    End Get
    Set(ByVal value As String)
      msfoldername = value
      NotifyPropertyChanged("foldername")
    End Set
  End Property
  Public Property parent() As DocFolderItem
    Get
      Return moparent
    End Get
    Set(ByVal value As DocFolderItem)
      moparent = value
      NotifyPropertyChanged("parent")
    End Set
  End Property
  ''' <summary>
  ''' Child list; it is separate from each child's parent property, so adding to it does not set the
  ''' child's parent.
  ''' </summary>
  Property SubFolders As New Generic.List(Of DocFolderItem)
  Sub New()
    NotifyPropertyChanged("SubFolders")
  End Sub

#Region "MultiSelection"
  Public Property IsMultiSelected As Boolean
    Get
      Return mbIsMultiSelected
    End Get
    Set(value As Boolean)
      mbIsMultiSelected = value
      ' This is not a visible property but we need to update the
      'multiselect' property of the TreeViewItem
      NotifyPropertyChanged("IsMultiSelected")
    End Set
  End Property
  Public Property MultiSelectEnabled As Boolean
    Get
      Return mbMultiSelectEnabled
    End Get
    Set(value As Boolean)
      ' ShowMultiSelectBox is derived from this flag, so it is announced with it.
      mbMultiSelectEnabled = value
      NotifyPropertyChanged("MultiSelectEnabled")
      NotifyPropertyChanged("ShowMultiSelectBox")
    End Set
  End Property
  Public ReadOnly Property ShowMultiSelectBox As Visibility
    Get
      If mbMultiSelectEnabled Then
        Return Visibility.Visible
      Else
        Return Visibility.Collapsed
      End If
    End Get
  End Property
#End Region
End Class
