Namespace My.Resources

  <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
   Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
  Friend Class en_IE

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
      MyBase.New()
    End Sub

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
      Get
        If Object.ReferenceEquals(resourceMan, Nothing) Then
          Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("KHDocFolderTree.en-IE", GetType(en_IE).Assembly)
          resourceMan = temp
        End If
        Return resourceMan
      End Get
    End Property

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
      Get
        Return resourceCulture
      End Get
      Set(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
      End Set
    End Property

    Friend Shared ReadOnly Property DocFolderCannotCopyToAllNode() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotCopyToAllNode", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveDeleted() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveDeleted", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveIntoDeleted() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveIntoDeleted", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveIntoUnsaved() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveIntoUnsaved", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveRoot() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveRoot", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveToChild() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveToChild", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveToSelf() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveToSelf", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderCannotMoveUnsaved() As String
      Get
        Return ResourceManager.GetString("DocFolderCannotMoveUnsaved", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderNothingMoved() As String
      Get
        Return ResourceManager.GetString("DocFolderNothingMoved", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderPleaseReinstateParentFirst() As String
      Get
        Return ResourceManager.GetString("DocFolderPleaseReinstateParentFirst", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderRightClickToReinstate() As String
      Get
        Return ResourceManager.GetString("DocFolderRightClickToReinstate", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property DocFolderRoot() As String
      Get
        Return ResourceManager.GetString("DocFolderRoot", resourceCulture)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconBlue() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconBlue", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconCyan() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconCyan", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconGreen() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconGreen", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconLime() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconLime", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconOrange() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconOrange", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconPink() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconPink", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconPurple() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconPurple", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconRed() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconRed", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property FolderIconYellow() As Global.System.Drawing.Bitmap
      Get
        Dim obj As Object = ResourceManager.GetObject("FolderIconYellow", resourceCulture)
        Return CType(obj, Global.System.Drawing.Bitmap)
      End Get
    End Property

    Friend Shared ReadOnly Property RightClickForOptions() As String
      Get
        Return ResourceManager.GetString("RightClickForOptions", resourceCulture)
      End Get
    End Property
  End Class
End Namespace
