' Looks up localized strings and images in the executing assembly's resources. Each lookup first
' tries a resource set named after the assembly's simple name plus the current culture name, then
' falls back to the "en-IE" set. Strings have their %NN placeholders filled from the caller's
' values. Images are re-encoded from a System.Drawing.Bitmap into a WPF BitmapImage and kept in a
' shared cache, together with failed lookups.
Option Strict On
Option Explicit On

Imports System
Imports System.Reflection
Imports System.Resources
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup

Friend Class ResCode

    ''' <summary>
    ''' Cache keyed by identifier and shared by all callers. A Nothing entry records a failed
    ''' lookup, so later calls return Nothing without touching the resources again.
    ''' </summary>
    Private Shared colPNGBitmapImages As New Dictionary(Of String, BitmapImage)

    ''' <summary>
    ''' Returns "" for an empty identifier, for an unreadable assembly name, or when neither
    ''' resource set yields the string. sValues(0) fills %01, sValues(1) fills %02, and so on.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String

        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If

        Dim sAppName As String = ""
        Try
            sAppName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            ' The assembly's full name reads "Name, Version=..., Culture=...", so the text before
            ' the first comma is the simple name used as the resource base name.
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(sAppName) Then
            Return ""
        End If

        Dim res As ResourceManager
        Try
            ' The constructor only records the base name, for example "<name>.fr-FR"; a set that
            ' does not exist fails later, at GetString, which lands in the fallback below.
            res = New ResourceManager(sAppName & "." & System.Globalization.CultureInfo.CurrentCulture.Name, System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex1 As Exception
            Try
                res = New ResourceManager(sAppName & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly)
            Catch ex2 As Exception
                Return ""
            End Try
        End Try

        Dim sValue As String
        Try
            sValue = res.GetString(sIdentifier)
            ' A set without the identifier gives Nothing, which is sent to the en-IE fallback too.
            If sValue Is Nothing Then Throw New MissingManifestResourceException(sIdentifier)
        Catch ex As Exception
            Try
                res = New ResourceManager(sAppName & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly)
                Try
                    sValue = res.GetString(sIdentifier)
                    If sValue Is Nothing Then Return ""
                Catch ex1 As Exception
                    Return ""
                End Try
            Catch ex1c As Exception
                Return ""
            End Try
        End Try

        ' With two values, "%02" is replaced by sValues(1) first and then "%01" by sValues(0).
        ' Right keeps two digits: n=3 gives "003" and then "03". An empty argument list skips the
        ' loop entirely.
        For n As Integer = sValues.Length To 1 Step -1
            Dim sTmp As String = sValues(n - 1)
            If String.IsNullOrEmpty(sTmp) Then
                sTmp = ""
            End If
            Dim sNum As String = Right("00" & n.ToString(), 2)
            sValue = sValue.Replace("%" & sNum, sTmp)
        Next

        Return sValue

    End Function

    ''' <summary>
    ''' Returns the cached result when one exists. Otherwise it loads the bitmap, converts it, and
    ''' caches either the image or Nothing. An empty identifier or assembly name returns Nothing
    ''' without caching anything.
    ''' </summary>
    Friend Shared Function GetPNGBitmapImage(ByVal sIdentifier As String) As BitmapImage

        If String.IsNullOrEmpty(sIdentifier) Then
            Return Nothing
        End If

        If colPNGBitmapImages.ContainsKey(sIdentifier) Then
            Return colPNGBitmapImages(sIdentifier)
        End If

        Dim sAppName As String = ""
        Try
            sAppName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(sAppName) Then
            Return Nothing
        End If

        Dim sCurrentCultureName As String = System.Globalization.CultureInfo.CurrentCulture.Name

        Dim res As ResourceManager
        Try
            res = New ResourceManager(sAppName & "." & sCurrentCultureName, System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            ' With res left as Nothing, the GetObject call below throws, and control passes to the
            ' en-IE attempt.
            res = Nothing
        End Try

        Dim objGraphic As System.Drawing.Bitmap = Nothing
        Try
            ' A missing set, or an object that is not a Bitmap, throws and triggers the en-IE
            ' attempt. An existing set without the identifier returns Nothing without throwing, so
            ' that case reaches the final Nothing cache entry without trying en-IE.
            objGraphic = CType(res.GetObject(sIdentifier), System.Drawing.Bitmap)
        Catch ex As Exception
            Try
                res = New ResourceManager(sAppName & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly)
            Catch ex1 As Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try

            Try
                objGraphic = CType(res.GetObject(sIdentifier), System.Drawing.Bitmap)
            Catch ex1 As Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
        End Try

        If Not objGraphic Is Nothing Then

            Dim objMemoryStream As System.IO.MemoryStream = Nothing
            Try
                objMemoryStream = New MemoryStream()
                ' The image is encoded as PNG bytes so that WPF can decode it. If encoding fails,
                ' the stream is dropped, which leads to the Nothing cache entry at the end.
                objGraphic.Save(objMemoryStream, System.Drawing.Imaging.ImageFormat.Png)
            Catch ex As Exception
                Try
                    objMemoryStream.Dispose()
                Catch ex1 As Exception
                End Try
                Try
                    objMemoryStream = Nothing
                Catch ex1 As Exception
                End Try
            End Try
            objGraphic.Dispose()
            objGraphic = Nothing

            If Not objMemoryStream Is Nothing Then

                Dim objBitmapImage As BitmapImage = Nothing
                Try
                    objBitmapImage = New BitmapImage
                    objBitmapImage.BeginInit()
                    ' The BitmapImage reads from a separate stream built over a copy of the bytes,
                    ' so the temporary stream can be disposed right after EndInit.
                    objBitmapImage.StreamSource = New MemoryStream(objMemoryStream.ToArray)
                    objBitmapImage.EndInit()
                    Try
                        objMemoryStream.Dispose()
                    Catch ex As Exception
                    End Try
                    objMemoryStream = Nothing
                Catch ex As Exception
                    If Not objMemoryStream Is Nothing Then
                        Try
                            objMemoryStream.Dispose()
                        Catch ex3 As Exception
                        End Try
                        objMemoryStream = Nothing
                    End If
                    If Not objBitmapImage Is Nothing Then
                        Try
                            objBitmapImage.EndInit()
                        Catch ex2 As Exception
                        End Try
                        Try
                            objBitmapImage = Nothing
                        Catch ex1 As Exception
                            colPNGBitmapImages.Add(sIdentifier, Nothing)
                            Return Nothing
                        End Try
                    End If
                End Try
                ' On the failure path objBitmapImage has been set to Nothing, so the failure is
                ' cached here as well.
                colPNGBitmapImages.Add(sIdentifier, objBitmapImage)
                Return objBitmapImage

            End If

        End If

        ' Reached when no bitmap was loaded or PNG encoding failed.
        colPNGBitmapImages.Add(sIdentifier, Nothing)
        Return Nothing

    End Function

End Class
