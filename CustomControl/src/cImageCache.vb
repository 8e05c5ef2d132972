' Loads images from disk and caches them in a shared Hashtable keyed by lower-cased path, so each
' file is read only once per process. FindImage is the cached entry point. On a miss it calls
' ImageFromFile, which opens the file with retries, copies the decoded bitmap so it no longer
' needs the stream, and can key out a colour for files that isBitMap accepts. ClearCache disposes
' every cached image and empties the table, so images handed out earlier can no longer be used.
Imports System.Drawing
Imports System.Runtime

Namespace CustomControl
Public Class cImageCache

    ''' <summary>
    ''' Shared by all callers; keys are lower-cased full paths, and a value can be Nothing when the
    ''' load for that path failed.
    ''' </summary>
    Private Shared m_CollImages As New Hashtable

    Public Shared Function LoadResource(ByVal objBMP As Bitmap) As Bitmap

        If objBMP Is Nothing = False Then
            Try
                ' MakeTransparent with no colour keys out the colour of the bitmap's lower-left
                ' pixel; the bitmap is changed in place, the same instance is returned, and any
                ' exception is swallowed.
                objBMP.MakeTransparent()
            Catch ex As Exception
            End Try
        End If

        Return objBMP

    End Function

    Private Shared Function isBitMap(ByVal szFile As String) As Boolean

        Dim szExt As String = String.Empty

        Try
            szExt = System.IO.Path.GetExtension(szFile)
        Catch
            szExt = String.Empty
        End Try

        If szExt Is Nothing = False AndAlso szExt.Length > 0 Then
            ' Only ".bmp" returns True; ".png", ".jpg", ".gif" and every other extension fall
            ' through to False, as does a path that GetExtension rejects.
            Select Case szExt.ToLower
                Case Is = ".bmp" : Return True
                Case Is = ".png"
                Case Is = ".jpg"
                Case Is = ".gif"
                Case Else
            End Select
        End If

        Return False

    End Function

    Public Shared Function ImageFromFile(ByVal szFullImageFileName As String, ByVal bMakeTransparant As Boolean) As Image

        Dim objBMP As Bitmap = Nothing

        If szFullImageFileName Is Nothing OrElse szFullImageFileName.Length <= 0 OrElse System.IO.File.Exists(szFullImageFileName) = False Then
            Return Nothing
        End If

        '   Load from file into bitmap
        Dim myImage As System.IO.FileStream = Nothing

        ' The file is opened up to five times with a 300 ms pause after each failure, so a locked
        ' file waits about 1.5 s before Nothing is returned.
        For ii As Integer = 1 To 5
            Try
                myImage = New System.IO.FileStream(szFullImageFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Catch ex As Exception
                myImage = Nothing
            End Try

            If myImage Is Nothing = False Then
                Exit For
            End If

            Threading.Thread.Sleep(300)

        Next

        If myImage Is Nothing Then
            Return Nothing
        End If

        Try
            ' The second Bitmap is a copy, so the bitmap tied to the stream can be disposed and
            ' the result no longer depends on the open stream; a decode failure yields Nothing.
            Using objStreamBMP As New Bitmap(myImage)
                objBMP = New Bitmap(objStreamBMP)
            End Using
        Catch ex As Exception
            objBMP = Nothing
        End Try

        If bMakeTransparant Then
            ''memory optimization (image is loaded into memory in it's loaded state then converted to transparant bitmap)
            If objBMP Is Nothing = False AndAlso isBitMap(szFullImageFileName) = True Then
                ' The transparency key is built from ARGB (0, 0, 255, 255) and is applied only
                ' when isBitMap accepts the path.
                Dim objKeyColor As Color = Color.FromArgb(0, 0, 255, 255)
                Try
                    objBMP.MakeTransparent(objKeyColor)
                Catch ex As Exception
                End Try
            End If
        End If
        '   close the stream
        Try
            myImage.Close()
        Catch ex As Exception
        End Try

        Try
            myImage.Dispose()
        Catch ex As Exception
        End Try

        myImage = Nothing

        Return objBMP

    End Function

    Public Shared Function FindImage(ByVal szFullImageFileName As String, ByVal bMakeTransparant As Boolean) As Image

        ' A hit returns the stored image whatever bMakeTransparant is, so the flag from the first
        ' load of a path decides; a failed load cached as Nothing also comes back as Nothing.
        If m_CollImages.Contains(szFullImageFileName.ToLower) Then
            Return CType(m_CollImages.Item(szFullImageFileName.ToLower), Image)
        End If

        Dim objImage As Image = Nothing

        If System.IO.File.Exists(szFullImageFileName) = True Then
            objImage = ImageFromFile(szFullImageFileName, bMakeTransparant)
            m_CollImages.Add(szFullImageFileName.ToLower, objImage)
            Return objImage
        End If

        Return Nothing

    End Function

    Public Shared Sub ClearCache()
        If m_CollImages Is Nothing = False Then
            For Each objItem As DictionaryEntry In m_CollImages
                Dim objImage As Image = CType(objItem.Value, Image)
                If objImage Is Nothing = False Then
                    ' Disposing here also makes unusable any image that a caller still holds from
                    ' FindImage.
                    objImage.Dispose()
                    objImage = Nothing
                End If
            Next
            m_CollImages.Clear()
        End If
    End Sub

End Class
End Namespace
