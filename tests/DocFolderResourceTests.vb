Imports System.Reflection
Imports Xunit

Public Class DocFolderResourceTests

    ''' <summary>
    ''' Every string and folder icon that KHDocFolderTree's resource class names is found in the
    ''' KHDocFolderTree.en-IE set (WPF itself does not run here, so the class is reached by
    ''' reflection).
    ''' </summary>
    <Fact>
    Public Sub EveryNamedResourceIsFound()
        Dim oType As Type = Assembly.Load("KHDocFolderTree").GetType("KHDocFolderTree.My.Resources.en_IE", True)
        Dim nFound As Integer = 0
        For Each oProp As PropertyInfo In oType.GetProperties(BindingFlags.NonPublic Or BindingFlags.Static)
            If oProp.PropertyType Is GetType(String) OrElse oProp.PropertyType Is GetType(System.Drawing.Bitmap) Then
                Assert.True(oProp.GetValue(Nothing) IsNot Nothing, oProp.Name)
                nFound += 1
            End If
        Next
        Assert.Equal(22, nFound)
    End Sub

End Class
