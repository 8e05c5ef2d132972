' Paints the panel by passing its display rectangle to DrawBase, and keeps a region, a native
' handle and two brushes that Reset releases when the panel is disposed.
Namespace CustomControl
Partial Public Class RoundedPanel
    Inherits Panel

    Private m_objRegon As Region = Nothing
    Private m_objPrt As IntPtr = IntPtr.Zero
    Private m_objBrush4 As SolidBrush = Nothing
    Private m_objBrush3 As SolidBrush = Nothing

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Reset runs for either value of disposing, and it runs before the base class tears the
        ' control down.
        Reset()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        DrawBase(e.Graphics, Me.DisplayRectangle)
    End Sub

    Private Sub Reset()
        If m_objPrt <> IntPtr.Zero Then NativeMethods.DeleteObject(m_objPrt)
        If m_objBrush4 IsNot Nothing Then m_objBrush4.Dispose() : m_objBrush4 = Nothing
        If m_objBrush3 IsNot Nothing Then m_objBrush3.Dispose() : m_objBrush3 = Nothing
        If m_objRegon IsNot Nothing Then m_objRegon.Dispose() : m_objRegon = Nothing
    End Sub

End Class
End Namespace
