Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Namespace CustomControl
''' <summary>
''' Colour mixes, fills and image helpers that the controls and themes paint with.
''' Percentages run from 0 (c1 as it is) to 100 (the full effect).
''' </summary>
Public Module modColorFunctions

    Private Function Mix(ByVal c1 As Color, ByVal r As Double, ByVal g As Double, ByVal b As Double, ByVal pct As Integer) As Color
        Dim p As Double = Math.Max(0, Math.Min(100, pct)) / 100.0
        Return Color.FromArgb(CInt(c1.R * (1 - p) + r * p), CInt(c1.G * (1 - p) + g * p), CInt(c1.B * (1 - p) + b * p))
    End Function

    Public Function OpacityMix(ByVal c1 As Color, ByVal c2 As Color, ByVal pct As Integer) As Color
        Return Mix(c1, c2.R, c2.G, c2.B, pct)
    End Function

    Private Function Overlay(ByVal a As Integer, ByVal b As Integer) As Double
        If a < 128 Then Return 2 * a * b / 255.0
        Return 255 - 2 * (255 - a) * (255 - b) / 255.0
    End Function

    Public Function OverlayMix(ByVal c1 As Color, ByVal c2 As Color, ByVal pct As Integer) As Color
        Return Mix(c1, Overlay(c1.R, c2.R), Overlay(c1.G, c2.G), Overlay(c1.B, c2.B), pct)
    End Function

    Private Function SoftLight(ByVal a As Integer, ByVal b As Integer) As Double
        Dim x As Double = a / 255.0, y As Double = b / 255.0
        Return 255 * ((1 - 2 * y) * x * x + 2 * y * x)
    End Function

    Public Function SoftLightMix(ByVal c1 As Color, ByVal c2 As Color, ByVal pct As Integer) As Color
        Return Mix(c1, SoftLight(c1.R, c2.R), SoftLight(c1.G, c2.G), SoftLight(c1.B, c2.B), pct)
    End Function

    Public Function InvertColor(ByVal c As Color) As Color
        Return Color.FromArgb(c.A, 255 - c.R, 255 - c.G, 255 - c.B)
    End Function

    Public Function DarkenColour(ByVal c As Color, ByVal amount As Single) As Color
        Dim f As Single = Math.Max(0, Math.Min(100, 100 - amount)) / 100
        Return Color.FromArgb(c.A, CInt(c.R * f), CInt(c.G * f), CInt(c.B * f))
    End Function

    Public Function BrightenColour(ByVal c As Color, ByVal amount As Single) As Color
        Dim f As Single = Math.Max(0, Math.Min(100, amount)) / 100
        Return Color.FromArgb(c.A, CInt(c.R + (255 - c.R) * f), CInt(c.G + (255 - c.G) * f), CInt(c.B + (255 - c.B) * f))
    End Function

    Private Function RoundedPath(ByVal radius As Integer, ByVal r As Rectangle) As GraphicsPath
        Dim path As New GraphicsPath
        Dim d As Integer = Math.Min(radius * 2, Math.Min(r.Width, r.Height))
        If d <= 0 Then
            path.AddRectangle(r)
            Return path
        End If
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>Fills r with rounded corners, antialiased.</summary>
    Public Sub FillRoundedRectangle(ByVal b As Brush, ByVal radius As Integer, ByVal r As Rectangle, ByVal g As Graphics)
        Dim eMode As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        FillRoundedRectangle2(b, radius, r, g)
        g.SmoothingMode = eMode
    End Sub

    ''' <summary>Fills r with rounded corners in the smoothing mode g already has.</summary>
    Public Sub FillRoundedRectangle2(ByVal b As Brush, ByVal radius As Integer, ByVal r As Rectangle, ByVal g As Graphics)
        Using path As GraphicsPath = RoundedPath(radius, r)
            g.FillPath(b, path)
        End Using
    End Sub

    Public Sub FillRectangle(ByVal b As Brush, ByVal r As Rectangle, ByVal g As Graphics)
        g.FillRectangle(b, r)
    End Sub

    ''' <summary>Copies an off-screen buffer to g at 0,0, unscaled.</summary>
    Public Sub DrawImage(ByVal g As Graphics, ByVal bmp As Image)
        If g Is Nothing OrElse bmp Is Nothing Then Exit Sub
        g.DrawImageUnscaled(bmp, 0, 0)
    End Sub

    ''' <summary>Stretches img into r, or draws it at its own size at r's corner, clipped to r.</summary>
    Public Sub DrawImage(ByVal img As Image, ByVal r As Rectangle, ByVal g As Graphics, ByVal bStretch As Boolean)
        If img Is Nothing Then Exit Sub
        If bStretch Then
            g.DrawImage(img, r)
        Else
            Dim objClip As Region = g.Clip
            g.SetClip(r, CombineMode.Intersect)
            g.DrawImage(img, r.X, r.Y, img.Width, img.Height)
            g.Clip = objClip
        End If
    End Sub

    ''' <summary>Scales img to fit r, keeping its aspect ratio, centred.</summary>
    Public Sub DrawImageScale(ByVal img As Image, ByVal r As Rectangle, ByVal g As Graphics)
        If img Is Nothing OrElse img.Width = 0 OrElse img.Height = 0 Then Exit Sub
        Dim s As Double = Math.Min(r.Width / img.Width, r.Height / img.Height)
        Dim w As Integer = CInt(img.Width * s), h As Integer = CInt(img.Height * s)
        g.DrawImage(img, New Rectangle(r.X + (r.Width - w) \ 2, r.Y + (r.Height - h) \ 2, w, h))
    End Sub

    ''' <summary>Stretches img into r with keyColour left out.</summary>
    Public Sub DrawTransparentImage(ByVal img As Image, ByVal r As Rectangle, ByVal g As Graphics, ByVal keyColour As Color)
        If img Is Nothing Then Exit Sub
        Using objAttr As New ImageAttributes
            objAttr.SetColorKey(keyColour, keyColour)
            g.DrawImage(img, r, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, objAttr)
        End Using
    End Sub

    ''' <summary>
    ''' Clears a reused off-screen buffer. A transparent control gets what its parent shows under
    ''' bounds: the parent's back colour and background image.
    ''' </summary>
    Public Sub ClearControlBackground(ByVal g As Graphics, ByVal backColor As Color, ByVal parent As Control, ByVal bounds As Rectangle)
        If g Is Nothing Then Exit Sub
        If backColor <> Color.Transparent Then
            g.Clear(backColor)
            Exit Sub
        End If
        If parent Is Nothing Then
            g.Clear(SystemColors.Control)
            Exit Sub
        End If
        g.Clear(parent.BackColor)
        Dim img As Image = parent.BackgroundImage
        If TypeOf parent Is IControlBackground Then img = CType(parent, IControlBackground).BackgroundImage
        If Not img Is Nothing Then
            g.DrawImage(img, New Rectangle(0, 0, bounds.Width, bounds.Height), bounds, GraphicsUnit.Pixel)
        End If
    End Sub

    ''' <summary>Shrinks f until text fits w x h (wrapped when bWrap); f comes back as the font that fits.</summary>
    Public Sub GetSize(ByVal g As Graphics, ByRef f As Font, ByVal text As String, ByVal w As Integer, ByVal h As Integer, ByVal bWrap As Boolean)
        If g Is Nothing OrElse f Is Nothing Then Exit Sub
        Dim sz As SizeF
        Do
            If bWrap Then sz = g.MeasureString(text, f, w) Else sz = g.MeasureString(text, f)
            If (sz.Width <= w And sz.Height <= h) Or f.Size <= 1 Then Exit Do
            Dim objSmaller As Font = cFonts.GetFont(f.Name, f.Size - 1, f.Style)
            f.Dispose()
            f = objSmaller
        Loop
    End Sub

    ''' <summary>
    ''' Greedy word wrap on single spaces. Returns the lines, their overall size and the tallest
    ''' line height, all in the page units of g. With no font the result is empty: no lines and a
    ''' zero size. With bNoWrap the text stays one line.
    ''' </summary>
    Public Function MeasureStringExtend(ByVal g As Graphics, ByVal text As String, ByVal objFont As Font, ByVal desWidth As Int32, ByVal bNoWrap As Boolean) As MeasureStringExtend_Struct
        Dim myLines As String()
        Dim linecnt As Integer = 0
        Dim rtnStruct As New MeasureStringExtend_Struct
        'check for nothing
        If objFont Is Nothing Then Return rtnStruct

        ReDim myLines(linecnt)

        ' Split keeps empty entries, so runs of spaces yield empty words that are carried into the
        ' lines.
        Dim words As String() = Split(text, " ")
        Dim strWord As String = ""
        If words.Length > 1 And Not bNoWrap Then
            For i As Integer = 0 To words.Length - 1
                Dim eachSpace As String = ""
                If i <> words.Length - 1 Then eachSpace = " "
                ' A word starts a new line when the buffered line plus that word would be wider
                ' than desWidth.
                If g.MeasureString(eachSpace & strWord & words(i), objFont).Width > desWidth Then
                    'Turn the previous word buffer into a line container
                    If strWord <> "" Then
                        ReDim Preserve myLines(linecnt)
                        myLines(linecnt) = strWord.TrimEnd
                        strWord = words(i) & eachSpace
                        linecnt += 1
                    Else
                        'this is weird case in which a single 
                        'word is wider than the actual desired width
                        'theoretically a vistaGUI cannot support this case
                        strWord &= words(i) & eachSpace
                        ReDim Preserve myLines(linecnt)
                        myLines(linecnt) = strWord.TrimEnd
                        strWord = words(i)
                        linecnt += 1
                        strWord = ""
                    End If
                Else
                    strWord &= words(i) & eachSpace
                End If
            Next
        Else
            ' Text without a space (or with bNoWrap) becomes one line as it stands, even when it is wider than
            ' desWidth. Empty text also lands here and yields one empty line.
            myLines(0) = text
            strWord = ""
        End If

        ' The words still in the buffer form the final line.
        If strWord.Length > 0 Then
            ReDim Preserve myLines(linecnt)
            myLines(linecnt) = strWord
            strWord = ""
            linecnt += 1
        End If

        dim TotalHeight as Single = 0
        Dim TotalWidth as Single = 0
        dim tempLineHeight as single = 0
        
        ' Heights are summed and the widest line sets the width. Three lines, each 15 high and up
        ' to 80 wide, give a size of 80 x 45 and a line height of 15.
        for each strWord in myLines
            Dim SZ as SizeF = g.MeasureString(strWord, objFont)
            TotalHeight += sz.Height
            If sz.width > TotalWidth Then
                TotalWidth = sz.Width
            End If
            If tempLineHeight < sz.Height then tempLineHeight = sz.Height
        Next
        rtnStruct.sLineHeight = tempLineHeight
        rtnStruct.szSize = new SizeF(TotalWidth, TotalHeight)
        rtnStruct.arrLines = myLines
        
        Return rtnStruct
    End Function
    Public Structure MeasureStringExtend_Struct
        Dim arrLines As String()
        Dim szSize As SizeF
        Dim sLineHeight As Single
    End Structure

End Module
End Namespace
