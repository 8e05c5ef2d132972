' Draws one line of text as a dot-matrix display, each character a 5 by 7 grid of filled squares
' painted in ForeColor over the background. InitMap fills a table that maps one-character strings
' to 35-digit patterns. OnPaint walks the current line text, looks up each character and fills a
' square for each 1 digit. Text arrives through Text or AddLineWithRightJustify, and both request
' a repaint through SafeInvalidate, so they can be called from any thread. AutoCalcCols derives
' Cols from the control size using the same dot spacing that OnPaint uses.
Namespace CustomControl
Public Class LcdPanel
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Line width in characters; AddLineWithRightJustify pads to it and right-aligns its second
    ''' column against it, while OnPaint does not clip to it.
    ''' </summary>
    Private m_lCols As Integer = 20

    ''' <summary>
    ''' The text that OnPaint draws, one matrix cell per character.
    ''' </summary>
    Private m_szLineText As String = String.Empty
    ''' <summary>
    ''' Every pattern string must hold m_lMatrixCols times m_lMatrixRows digits, 35 here; the column
    ''' count is also the pixel gap OnPaint leaves between characters.
    ''' </summary>
    Private m_lMatrixCols As Integer = 5
    Private m_lMatrixRows As Integer = 7

    ''' <summary>
    ''' Keys are one-character strings and lookup is case-sensitive, which is why upper and lower
    ''' case letters have separate entries.
    ''' </summary>
    Private m_CharMap As New Hashtable


    ''' <summary>
    ''' Clears first because Hashtable.Add throws on a key already present. Each pattern is read
    ''' column by column, seven digits per column from top to bottom, and a 1 means a lit dot.
    ''' </summary>
    Private Sub InitMap()
        m_CharMap.Clear()

        m_CharMap.Add("A", "00111110100100100010001001000011111")
        m_CharMap.Add("B", "11111111001001100100110010010110110")
        m_CharMap.Add("C", "01111101000001100000110000010100010")
        m_CharMap.Add("D", "11111111000001100000101000100011100")
        m_CharMap.Add("E", "11111111001001100100110010011000001")
        m_CharMap.Add("F", "11111111001000100100010010001000000")
        m_CharMap.Add("G", "01111101000001100100110010010001111")
        m_CharMap.Add("H", "11111110001000000100000010001111111")
        m_CharMap.Add("I", "00000001000001111111110000010000000")
        m_CharMap.Add("J", "00000101000001100000111111101000000")
        m_CharMap.Add("K", "11111110001000001010001000101000001")
        m_CharMap.Add("L", "11111110000001000000100000010000001")
        m_CharMap.Add("M", "11111110100000001000001000001111111")
        m_CharMap.Add("N", "11111110010000000100000001001111111")
        m_CharMap.Add("O", "01111101000001100000110000010111110")
        m_CharMap.Add("P", "11111111001000100100010010000110000")
        m_CharMap.Add("Q", "01111101000001100010110000100111101")
        m_CharMap.Add("R", "11111111001000100110010010100110001")
        m_CharMap.Add("S", "01100101001001100100110010010100110")
        m_CharMap.Add("T", "10000001000000111111110000001000000")
        m_CharMap.Add("U", "11111100000001000000100000011111110")
        m_CharMap.Add("V", "11111000000010000000100000101111100")
        m_CharMap.Add("W", "11111100000001000111000000011111110")
        m_CharMap.Add("X", "11000110010100000100000101001100011")
        m_CharMap.Add("Y", "11000000010000000111100100001100000")
        m_CharMap.Add("Z", "10000111000101100100110100011100001")

        m_CharMap.Add("1", "00000000100001111111100000010000000")
        m_CharMap.Add("2", "01000011000011100010110010010110001")
        m_CharMap.Add("3", "10000101000001101000111010011000110")
        m_CharMap.Add("4", "00011000010100010010011111110000100")
        m_CharMap.Add("5", "11100101010001101000110100011001110")
        m_CharMap.Add("6", "00111100101001100100110010010000110")
        m_CharMap.Add("7", "10000001000111100100010100001100000")
        m_CharMap.Add("8", "01101101001001100100110010010110110")
        m_CharMap.Add("9", "01100001001001100100110010100111100")
        m_CharMap.Add("0", "01111101000101100100110100010111110")

        m_CharMap.Add(".", "00000000000011000001100000000000000")
        m_CharMap.Add("-", "00010000001000000100000010000001000")
        m_CharMap.Add(":", "00000000110110011011000000000000000")

        m_CharMap.Add("a", "00000100010101001010100101010001111")
        m_CharMap.Add("b", "11111110010001001000100100010001110")
        m_CharMap.Add("c", "00011100010001001000100100010010001")
        m_CharMap.Add("d", "00011100010001001000100100011111111")
        m_CharMap.Add("e", "00011100010101001010100101010001100")
        m_CharMap.Add("f", "00000000001000011111110010000100000")
        m_CharMap.Add("g", "00010010010101001010100101010011110")
        m_CharMap.Add("h", "11111110010000001000000100000001111")
        m_CharMap.Add("i", "00000000010001101111100000010000000")
        m_CharMap.Add("j", "00000100000001000000110111100000000")
        m_CharMap.Add("k", "11111110000100000101000100010000000")
        m_CharMap.Add("l", "00000001000001111111100000010000000")
        m_CharMap.Add("m", "00111110010000000111000100000011111")
        m_CharMap.Add("n", "00111110001000001000000100000001111")
        m_CharMap.Add("o", "00011100010001001000100100010001110")
        m_CharMap.Add("p", "00111110010100001010000101000001000")
        m_CharMap.Add("q", "00010000010100001010000101000011111")
        m_CharMap.Add("r", "00111110001000001000000100000001000")
        m_CharMap.Add("s", "00010010010101001010100101010010010")
        m_CharMap.Add("t", "00100000010000111111000100010010010")
        m_CharMap.Add("u", "00111100000001000000100000010011110")
        m_CharMap.Add("v", "00111000000010000000100000100011100")
        m_CharMap.Add("w", "00111100000001000011000000010011110")
        m_CharMap.Add("x", "00100010001010000010000010100010001")
        m_CharMap.Add("y", "00110010000101000010100001010011110")
        m_CharMap.Add("z", "00100010010011001010100110010010001")

        m_CharMap.Add(",", "00000000000101000011000000000000000")
        m_CharMap.Add("<", "00010000010100010001010000010000000")
        m_CharMap.Add(">", "00000001000001010001000101000001000")
        m_CharMap.Add("/", "00000100000100000100000100000100000")
        m_CharMap.Add("?", "01000001000000100010110010000110000")
        m_CharMap.Add("\", "01000000010000000100000001000000010")
        m_CharMap.Add("'", "00000000000000100000001000000000000")
        m_CharMap.Add("_", "00000010000001000000100000010000001")
        m_CharMap.Add("=", "00101000010100001010000101000010100")
        m_CharMap.Add("+", "00010000001000011111000010000001000")
        m_CharMap.Add("[", "00000001111111100000110000010000000")
        m_CharMap.Add("{", "00010000110110100000110000010000000")
        m_CharMap.Add("]", "00000001000001100000111111110000000")
        m_CharMap.Add("}", "00000001000001100000101101100001000")
        m_CharMap.Add(";", "00000000110101011011000000000000000")
        m_CharMap.Add("@", "01111101001001101110110111010111101")
        m_CharMap.Add("#", "00101001111111001010011111110010100")
        m_CharMap.Add("~", "00010000010000001100000010000010000")
        m_CharMap.Add("!", "00000000000000111100100000000000000")
        m_CharMap.Add("""", "00000001100000000000011000000000000")
        m_CharMap.Add("£", "00010010111111100100110000010110000")
        m_CharMap.Add("$", "00100100101010111111101010100100100")
        m_CharMap.Add("%", "11000101100100000100000100110100011")
        m_CharMap.Add("^", "00100000100000100000001000000010000")
        m_CharMap.Add("&", "01101101001001101010101000100000101")
        m_CharMap.Add("*", "00101000001000011111000010000010100")
        m_CharMap.Add("(", "00000000011100010001010000010000000")
        m_CharMap.Add(")", "00000001000001010001000111000000000")
        m_CharMap.Add("€", "00101000111110101010110000010100010")

    End Sub

    ''' <summary>
    ''' Setting Cols does not repaint; it only affects later calls to AddLineWithRightJustify.
    ''' </summary>
    Public Property Cols() As Integer
        Get
            Return m_lCols
        End Get
        Set(ByVal lCols As Integer)
            m_lCols = lCols
        End Set
    End Property


    ''' <summary>
    ''' Example with Cols 20, strCol1 "Total" and szCol2 "12.50": the padded line is 20 characters,
    ''' lStartCol2 is 15, so "12.50" lands at positions 16 to 20 with "Total" at the left.
    ''' </summary>
    Public Sub AddLineWithRightJustify(ByVal strCol1 As String, ByVal szCol2 As String)
        If (strCol1 Is Nothing = True) Then
            strCol1 = String.Empty
        End If
        If (szCol2 Is Nothing = True) Then
            szCol2 = String.Empty
        End If
        Dim szLine As String
        szLine = strCol1
        szLine = szLine.PadRight(m_lCols, " "c)
        Dim lStartCol2 As Integer
        lStartCol2 = szCol2.Length
        lStartCol2 = m_lCols - lStartCol2
        ' When szCol2 is Cols characters or longer, lStartCol2 is zero or less and szCol2 is
        ' dropped, leaving only strCol1, which is then not shortened.
        If (lStartCol2 > 0) Then
            ' strCol1 is cut to lStartCol2 characters so it cannot overlap the second column.
            If (strCol1.Length > lStartCol2) Then
                strCol1 = Mid(strCol1, 1, lStartCol2)
                szLine = strCol1.PadRight(m_lCols, " "c)
            End If
            ' Insert lengthens the padded string, pushing its trailing spaces past szCol2; TrimEnd
            ' below removes them so the line ends at Cols.
            szLine = szLine.Insert(lStartCol2, szCol2)
        End If

        ' Assigned directly rather than through Text, so a repaint is requested even when the text
        ' is unchanged.
        m_szLineText = szLine.TrimEnd()
        SafeInvalidate()
    End Sub


    Private Delegate Sub DelegateInvalidate()
    ''' <summary>
    ''' Called from a thread other than the one owning the control handle, it re-enters itself on
    ''' that thread through Invoke, because Invalidate must run there.
    ''' </summary>
    Public Sub SafeInvalidate()

        If (InvokeRequired = True) Then
            Dim DelegateObj As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                ' Any exception from Invoke is discarded, so the call returns without a repaint in
                ' that case.
                Invoke(DelegateObj)
            Catch ex As Exception

            End Try
        Else
            Invalidate()
        End If

    End Sub

    Public Overrides Property Text() As String
        Get
            ' Nothing is normalised to an empty string on read.
            If (m_szLineText Is Nothing = True) Then
                m_szLineText = String.Empty
            End If
            Return m_szLineText
        End Get
        Set(ByVal szText As String)
            ' Repaints only when the value actually changes; setting Nothing stores Nothing.
            If (m_szLineText <> szText) Then
                m_szLineText = szText
                SafeInvalidate()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Example with Width 200 and Height 40: lH is CInt(29/7) = 4, lW is CInt(191/5) = 38, lChar is
    ''' 4, lColWidth is 5*5+5 = 30 and Cols becomes CInt(191/30) = 6. Nothing in this class calls
    ''' it, so Cols follows the size only when a caller runs it.
    ''' </summary>
    Public Sub AutoCalcCols()
        ' CInt rounds to the nearest integer rather than truncating, so this can exceed the exact
        ' quotient.
        Dim lH As Integer = CInt((Height - (m_lMatrixRows + 4)) / m_lMatrixRows)
        Dim lW As Integer = CInt((Width - (m_lMatrixCols + 4)) / m_lMatrixCols)
        Dim lChar As Integer = lH
        If (lW < lChar) Then
            lChar = lW
        End If
        Dim lColWidth As Integer = (m_lMatrixCols * (lChar + 1)) + m_lMatrixCols '(+1) voor spation opvulling
        Dim lCols As Integer = 0
        If (lColWidth > 0) Then
            lCols = CInt((Width - (m_lMatrixCols + 4)) / lColWidth)
        End If
        ' A result of zero, from a control too small for one character, leaves Cols unchanged.
        If (lCols > 0) Then
            Cols = lCols
        End If
    End Sub


    ''' <summary>
    ''' Each dot is an lChar-pixel square on a pitch of lChar+1 pixels, drawn from the top-left
    ''' corner; with lChar 4 a character spans 25 pixels plus a 5-pixel gap, the same 30 pixels
    ''' AutoCalcCols assumes.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim bBrush As New SolidBrush(ForeColor)
        Dim lH As Integer = CInt((Height - (m_lMatrixRows + 4)) / m_lMatrixRows)
        Dim lW As Integer = CInt((Width - (m_lMatrixCols + 4)) / m_lMatrixCols)
        Dim rect As New Rectangle

        ' The smaller of the two sizes keeps the dots square and the whole matrix inside both
        ' dimensions.
        Dim lChar As Integer = lH
        If (lW < lChar) Then
            lChar = lW
        End If

        Dim lStartX As Integer = 0
        Dim szMatrixRow As String
        ' For Each over a String yields Chars, converted here to one-character strings to match
        ' the map keys.
        For Each sChr As String In m_szLineText
            If (m_CharMap.Contains(sChr) = True) Then
                szMatrixRow = m_CharMap(sChr)
            Else
                ' A character without a pattern becomes an all-zero string, drawing a blank cell
                ' that still takes up a character's width.
                szMatrixRow = "00000000000000000000000000000000000000000000000000000000000000"
            End If
            Dim lX, lY, lColNum As Integer
            lX = lStartX
            Dim lCounter As Integer = 1
            Dim szChr1 As Char
            lX = lStartX
            For lColNum = 1 To m_lMatrixCols

                lY = 0
                For lRowNum = 1 To m_lMatrixRows
                    ' lCounter runs from 1 to 35 across both loops, so digit (column-1)*7+row
                    ' holds the dot at that column and row.
                    szChr1 = Mid(szMatrixRow, lCounter, 1)
                    lCounter += 1
                    If (szChr1 = "1") Then
                        rect.X = lX
                        rect.Y = lY
                        rect.Width = lChar
                        rect.Height = lChar
                        e.Graphics.FillRectangle(bBrush, rect)
                    End If
                    lY = lY + lChar + 1
                Next
                lX = lX + lChar + 1
            Next
            ' lX already sits one pitch past the last column; adding m_lMatrixCols leaves the gap
            ' before the next character.
            lStartX = lX + m_lMatrixCols

        Next
        ' The brush is created per paint and released here.
        bBrush.Dispose()
    End Sub

    Public Sub New()
        ' Runs before InitializeComponent so the map is filled before any paint can occur.
        InitMap()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Sets the default background; ForeColor supplies the dot colour.
        BackColor = Color.DarkGreen
        ' Add any initialization after the InitializeComponent() call.
    End Sub

End Class
End Namespace
