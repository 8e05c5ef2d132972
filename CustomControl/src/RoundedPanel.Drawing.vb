Namespace CustomControl
Partial Public Class RoundedPanel

    ''' <summary>Corner radius of the panel, in pixels.</summary>
    Private Const CORNER_RADIUS As Integer = 5

    ''' <summary>The size the region and brushes were made for.</summary>
    Private m_objDrawnSize As Size = Size.Empty

    ''' <summary>
    ''' Clips the panel to a rounded rectangle (through cBaseDraw.SetRoundedRegion) and paints it:
    ''' the parent's colour in the corners (m_objBrush3), so the panel still looks round where the
    ''' region cannot be made, then the rounded face in BackColor (m_objBrush4). A new size or
    ''' colour makes the region and brushes again.
    ''' </summary>
    Private Sub DrawBase(ByVal g As Graphics, ByVal r As Rectangle)
        If r.Width < 1 OrElse r.Height < 1 Then Exit Sub
        Dim objParentColour As Color = If(Me.Parent Is Nothing, SystemColors.Control, Me.Parent.BackColor)
        If m_objDrawnSize <> r.Size OrElse m_objBrush4 Is Nothing OrElse m_objBrush3 Is Nothing _
           OrElse m_objBrush4.Color <> Me.BackColor OrElse m_objBrush3.Color <> objParentColour Then
            Reset()
            m_objDrawnSize = r.Size
            m_objBrush3 = New SolidBrush(objParentColour)
            m_objBrush4 = New SolidBrush(Me.BackColor)
        End If
        cBaseDraw.SetRoundedRegion(Me, r, CORNER_RADIUS, m_objPrt, m_objRegon)

        g.FillRectangle(m_objBrush3, r)
        FillRoundedRectangle(m_objBrush4, CORNER_RADIUS, r, g)
    End Sub

End Class
End Namespace
