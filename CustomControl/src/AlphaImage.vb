' Wraps one picture so it can be drawn with native imaging calls on Windows CE and with
' System.Drawing on every other platform. Each constructor fills the field that matches the
' platform from a file, a bitmap, a resource or a byte array, then reads the size once into the
' cached width and height. Every Draw overload makes the same platform check, so the field it uses
' is the one the constructor filled. Dispose frees whichever field is set and clears both, and the
' finalizer calls it too.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Reflection

Namespace CustomControl
Public Class AlphaImage
    Implements IDisposable
    ''' <summary>
    ''' Cached pixel size, set once after loading; on Windows CE both stay zero if the native size
    ''' query fails.
    ''' </summary>
    Private m_height As Integer
    Private m_width As Integer
    ''' <summary>
    ''' Set only when running on Windows CE; otherwise it stays Nothing.
    ''' </summary>
    Private iimage As NativeMethodsCE.IImage
    ''' <summary>
    ''' Set only off Windows CE; on Windows CE it stays Nothing.
    ''' </summary>
    Private image As Image

    Public Sub New(ByVal Path As String)
        LoadImage(Path)
        LoadImageInfos()
    End Sub

    Public Sub New(ByVal bmp As Bitmap)
        ' The bitmap is encoded to PNG and loaded again from bytes, so it follows the same decode
        ' route as the byte array constructor on both platforms.
        Dim ms As New MemoryStream()
        bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        ' The buffer is taken before the stream is closed, and the array stays usable afterwards.
        ' GetBuffer can return an array longer than the written data, with unused bytes at the
        ' end.
        Dim ImageBuffer As Byte() = ms.GetBuffer
        ' Errors from closing or disposing the stream are ignored, so only a decode failure in
        ' LoadImage can stop construction.
        Try
            ms.Close()
        Catch ex As System.Exception
        End Try
        Try
            ms.Dispose()
        Catch ex As System.Exception
        End Try
        LoadImage(ImageBuffer)
        LoadImageInfos()
    End Sub

    Public Sub New(ByVal ResPath As String, ByVal ResName As String, ByVal ResAssembly As Assembly, ByVal Culture As CultureInfo)
        LoadImage(ResPath, ResName, ResAssembly, Culture)
        LoadImageInfos()
    End Sub

    Public Sub New(ByVal FullResName As String, ByVal ResAssembly As Assembly)
        LoadImage(FullResName, ResAssembly)
        LoadImageInfos()
    End Sub

    Public Sub New(ByVal ByteArray() As Byte)
        LoadImage(ByteArray)
        LoadImageInfos()
    End Sub

    ''' <summary>
    ''' Dispose clears both fields, so a run from the finalizer after an explicit Dispose finds
    ''' nothing left to free.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Dispose()
    End Sub

    Public ReadOnly Property Width() As Integer
        Get
            Return m_width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_height
        End Get
    End Property

    Private Sub LoadImage(ByVal ByteArray() As Byte)
        ' On Windows CE the native loader keeps the image; elsewhere a managed bitmap is decoded
        ' from the bytes.
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            iimage = NativeMethodsCE.LoadFromResource(ByteArray)
        Else
            Dim ms As New MemoryStream(ByteArray)
            ' A decode failure is passed on to the caller. The decoded picture is copied so it
            ' does not depend on the stream closed below.
            Try
                Using tmp As New Bitmap(ms)
                    image = New Bitmap(tmp)
                End Using
            Catch ex As System.Exception
                Throw
            End Try
            Try
                ms.Close()
            Catch ex As System.Exception
            End Try
            Try
                ms.Dispose()
            Catch ex As System.Exception
            End Try
        End If
    End Sub

    Private Sub LoadImage(ByVal Path As String)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            iimage = NativeMethodsCE.LoadFromFile(Path)
        Else
            ' A bitmap built from a path keeps the file open for as long as the bitmap lives.
            image = New Bitmap(Path)
        End If
    End Sub

    Private Sub LoadImage(ByVal ResPath As String, ByVal ResName As String, ByVal ResAssembly As Assembly, ByVal Culture As CultureInfo)
        Dim ByteArray() As Byte
        ' Fetches the resource bytes, then reuses the byte array loader so both platforms share
        ' one path.
        ByteArray = NativeMethods.LoadFromResourceAsByteArray(ResPath, ResName, ResAssembly, Culture)
        LoadImage(ByteArray)
    End Sub

    Private Sub LoadImage(ByVal FullResName As String, ByVal ResAssembly As Assembly)
        Dim ByteArray() As Byte
        ByteArray = NativeMethods.LoadFromEmbeddedResourceAsByteArray(FullResName, ResAssembly)
        LoadImage(ByteArray)
    End Sub

    ''' <summary>
    ''' Must run after LoadImage, because it reads the field that LoadImage filled.
    ''' </summary>
    Private Sub LoadImageInfos()
        'load infos
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            Try
                Dim ii As NativeMethodsCE.ImageInfo
                ii = NativeMethodsCE.GetImageInfo(iimage)
                m_width = ii.Width
                m_height = ii.Height
            Catch ex As System.Exception
                ' The helper sets the height to 0 and returns 0 for the width, so both are zeroed
                ' in one statement.
                m_width = InlineAssignHelper(Of Integer)(m_height, 0)
            End Try
        Else
            m_width = image.Width
            m_height = image.Height
        End If
    End Sub

    ''' <summary>
    ''' Follows the ShouldSerialize naming pattern that designer serialization looks for, and always
    ''' reports False.
    ''' </summary>
    Public Function ShouldSerializeItems() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' draw image
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Public Sub Draw(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            ' Draws at the cached size; the native call takes the height before the width.
            NativeMethodsCE.DrawAlphaImage(iimage, g, x, y, m_height, m_width)
        Else
            ' This overload sizes the picture from its resolution, so the drawn size can differ
            ' from the pixel size.
            g.DrawImage(image, x, y)
        End If
    End Sub

    ''' <summary>
    ''' draw image
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="rect"></param>
    ''' <remarks></remarks>
    Public Sub Draw(ByVal g As Graphics, ByVal rect As Rectangle)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            NativeMethodsCE.DrawAlphaImage(iimage, g, rect.X, rect.Y, rect.Height, rect.Width)
        Else
            ' The whole image, given in pixels, is stretched into rect. For example, a 32x32 image
            ' drawn into a 64x16 rectangle is doubled across and halved down.
            g.DrawImage(image, rect, New Rectangle(0, 0, m_width, m_height), GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>
    ''' Draws image
    ''' </summary>
    ''' <param name="hdc"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Public Sub Draw(ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            NativeMethodsCE.DrawAlphaImage(iimage, hdc, x, y, m_height, m_width)
        Else
            Dim g As Graphics
            ' A temporary Graphics is made over the caller's device context and disposed right
            ' after drawing; the device context itself stays with the caller.
            g = Graphics.FromHdc(hdc)
            g.DrawImage(image, x, y)
            g.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' draw image.
    ''' </summary>
    ''' <param name="hdc"></param>
    ''' <param name="rect"></param>
    ''' <remarks></remarks>
    Public Sub Draw(ByVal hdc As IntPtr, ByVal rect As Rectangle)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            NativeMethodsCE.DrawAlphaImage(iimage, hdc, rect.X, rect.Y, rect.Height, rect.Width)
        Else
            Dim g As Graphics
            g = Graphics.FromHdc(hdc)
            g.DrawImage(image, rect, New Rectangle(0, 0, m_width, m_height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' load an image
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <returns>the image instance.</returns>
    ''' <remarks></remarks>
    Public Shared Function FromFile(ByVal Path As String) As AlphaImage
        ' Each factory method only forwards to the matching constructor.
        Return New AlphaImage(Path)
    End Function

    ''' <summary>
    ''' loads an image from resources
    ''' </summary>
    ''' <param name="ResPath"></param>
    ''' <param name="ResName"></param>
    ''' <param name="ResAssembly"></param>
    ''' <param name="Culture"></param>
    ''' <returns>the image instance.</returns>
    ''' <remarks></remarks>
    Public Shared Function FromResource(ByVal ResPath As String, ByVal ResName As String, ByVal ResAssembly As Assembly, ByVal Culture As CultureInfo) As AlphaImage
        Return New AlphaImage(ResPath, ResName, ResAssembly, Culture)
    End Function

    Public Shared Function FromEmbeddedResource(ByVal FullResName As String, ByVal ResAssembly As Assembly) As AlphaImage
        Return New AlphaImage(FullResName, ResAssembly)
    End Function

    Public Shared Function FromByteArray(ByVal ByteArray() As Byte) As AlphaImage
        Return New AlphaImage(ByteArray)
    End Function


    ''' <summary>
    ''' clean up objects
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The native image is released and the bitmap disposed; then both fields are cleared so
        ' that a repeat call does nothing.
        If iimage IsNot Nothing Then iimage.Release()
        If image IsNot Nothing Then image.Dispose()
        iimage = Nothing
        image = Nothing
    End Sub

    ''' <summary>
    ''' Assigns through the reference and returns the same value, so one expression can set two
    ''' variables.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
End Namespace
