' Draws a row of equal-width cells, one per digit position. Each cell has a 20-pixel caption strip
' numbered from 1 and, below it, one character of Text in a bold form of the control's font.
' Setting Text or Digits repaints the control only when the new value differs. Characters beyond
' Digits are not shown, and positions past the end of Text stay blank.
Imports System.Drawing.Text


Namespace CustomControl
Public Class DigiView
    Inherits Control

    Private m_iDigits As Integer
    Private m_szStringData As String = String.Empty

    Public Overrides Property Text() As String
        Get
            Text = m_szStringData
        End Get
        Set(ByVal NewValue As String)
            If m_szStringData <> NewValue Then
                m_szStringData = NewValue
                Invalidate()
            End If
        End Set
    End Property

    Public Property Digits() As Integer
        Get
            Digits = m_iDigits
        End Get
        Set(ByVal NewValue As Integer)
            If m_iDigits <> NewValue Then
                m_iDigits = NewValue
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' When Digits is zero or negative, no cells are drawn, but the pen, brush, format and font are
    ''' still created and disposed.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim iWidth As Integer
        Dim iDigit As Integer
        Dim rc As Rectangle = New Rectangle()
        Dim rcF As RectangleF = New RectangleF()
        Dim iXPos As Integer = 0
        Dim cbBorder As Pen = New Pen(Color.Black)
        Dim cbText As SolidBrush = New SolidBrush(Color.Black)
        Dim iCapHeight As Integer = 20
        Dim sf As StringFormat = New StringFormat()
        Dim sChar As String
        Dim fd As Font = cFonts.GetFont(Font.Name, Font.Size, FontStyle.Bold)
        cbBorder.Width = 2.0!
        If m_iDigits > 0 Then
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            ' CInt rounds the cell width, so the cells may not fill the control exactly. Width 100
            ' with 3 digits gives 33 (ending at 99); with 6 digits it gives 17 (ending at 102).
            iWidth = CInt(Me.Width / m_iDigits)
            For iDigit = 1 To m_iDigits
                If m_szStringData Is Nothing Then
                    sChar = String.Empty
                Else
                    If iDigit <= m_szStringData.Length Then
                        ' Mid is 1-based, matching iDigit, so cell 1 shows the first character.
                        sChar = Mid(m_szStringData, iDigit, 1)
                    Else
                        sChar = String.Empty
                    End If
                End If
                ' Draw Caption.
                rc.Y = 0
                rc.X = iXPos
                rc.Height = iCapHeight
                rc.Width = iWidth
                rcF.Y = 0
                rcF.X = iXPos
                rcF.Height = iCapHeight
                rcF.Width = iWidth
                e.Graphics.DrawRectangle(cbBorder, rc) ' Border.
                e.Graphics.DrawString(iDigit.ToString(), Me.Font, cbText, rcF, sf)
                ' Draw Data.
                rc.X = iXPos
                rc.Y = iCapHeight
                rc.Width = iWidth
                rc.Height = Me.Height - iCapHeight
                rcF.X = iXPos
                rcF.Y = iCapHeight
                rcF.Height = Me.Height - iCapHeight
                rcF.Width = iWidth
                e.Graphics.DrawRectangle(cbBorder, rc) ' Border.
                e.Graphics.DrawString(sChar, fd, cbText, rcF, sf)
                iXPos += iWidth
            Next iDigit
        End If
        ' Cleanup.
        cbBorder.Dispose()
        cbBorder = Nothing
        cbText.Dispose()
        cbText = Nothing
        sf.Dispose()
        sf = Nothing
        fd.Dispose()
        fd = Nothing
    End Sub

End Class
End Namespace
