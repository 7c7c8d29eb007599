''' <summary>
''' Bundles a DocFolderItem reference, oDFOver, with an untyped oDocs value.
''' </summary>
Friend Class DocFolderDropContainer
  Public oDFOver As DocFolderItem
  Public oDocs
End Class
