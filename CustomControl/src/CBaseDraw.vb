Imports System.Drawing.Drawing2D

Namespace CustomControl

''' <summary>
''' Handles basic drawing of different themes.
''' </summary>
''' <remarks></remarks>
Public Class cBaseDraw
        Implements IDisposable

#Region "Variables"

    Private m_objBrush1 As SolidBrush = Nothing
    Private m_objBrush2 As SolidBrush = Nothing
    Private m_objRegon As Region = Nothing
    Private m_objPrt As IntPtr = IntPtr.Zero
    Private m_objBrush4 As LinearGradientBrush = Nothing
    Private m_objBlend As ColorBlend = Nothing
    Private m_objc1 As Color
    Private m_objc2 As Color
    Private m_objc3 As Color
    Private m_eTheme As eTheme
    Private m_objTitleRect As Rectangle
#End Region

#Region "Declare enum"

    ''' <summary>Theme that can be used for drawing the control.</summary>
    ''' <remarks></remarks>
    Public Enum eTheme
        ''' <summary>Draw the control as a normal one.</summary>
        eNormal = 0
        ''' <summary>Draw the control as a Iphone one.</summary>
        eIphone = 1
        ''' <summary>Draw the control as a Windows10.</summary>
        eWindows10 = 2
    End Enum

#End Region

    ''' <summary>
    ''' Public IDisposable entry. It routes through the overridable Dispose so subclasses can
    ''' release their own resources, then tells the GC no finalizer call is needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposing flag is not read. Both paths release everything through Reset, which can also
    ''' be called on its own between draws.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        Reset()
    End Sub

    ''' <summary>
    ''' Property for setting or getting theme to be drawn.
    ''' </summary>
    ''' <value>eTheme</value>
    ''' <returns>eTheme</returns>
    ''' <remarks>
    ''' <example>
    '''     <code>
    ''' m_objDraw.Theme = cBaseDraw.eTheme.eWindows10
    ''' 'or
    ''' m_objDraw.Theme = cBaseDraw.eTheme.eIphone
    ''' </code>
    ''' </example>
    ''' </remarks>
    Public Property Theme() As eTheme
        Set(ByVal Value As eTheme)
            m_eTheme = Value
        End Set
        Get
            Return m_eTheme
        End Get
    End Property

    ''' <summary>
    ''' Sets the rectangle of the title.
    ''' </summary>
    ''' <param name="r">Title rectangle</param>
    ''' <remarks></remarks>
    Public Sub SetTitleHeight(ByVal r As Rectangle)
        ' The whole rectangle is stored, not just its height.
        m_objTitleRect = r
    End Sub

    ''' <summary>
    ''' Releases the brushes, region and handle used for drawing.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Reset()
        ' Each disposed member is set to Nothing so a later Reset or Dispose skips it.
        If Not m_objBrush1 Is Nothing Then
            m_objBrush1.Dispose()
            m_objBrush1 = Nothing
        End If
        ' m_objPrt is a GDI handle, so it goes to DeleteObject rather than a managed Dispose.
        If Not m_objPrt = IntPtr.Zero Then
            NativeMethods.DeleteObject(m_objPrt)
        End If
        If Not m_objRegon Is Nothing Then
            m_objRegon.Dispose()
            m_objRegon = Nothing
        End If
        If Not m_objBrush2 Is Nothing Then
            m_objBrush2.Dispose()
            m_objBrush2 = Nothing
        End If
        If Not m_objBrush4 Is Nothing Then
            m_objBrush4.Dispose()
            m_objBrush4 = Nothing
        End If
        ' ColorBlend holds no unmanaged resource and has no Dispose, so dropping the reference is
        ' enough.
        If Not m_objBlend Is Nothing Then
            m_objBlend = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Has to be called before draw to set the height and width of the control.
    ''' </summary>
    ''' <param name="iHeight">new height</param>
    ''' <param name="iWidth">new width</param>
    ''' <remarks>Has to be called before draw to set the height and width of the control.</remarks>
    Public Sub Init(ByVal iHeight As Integer, iWidth As Integer)
    End Sub

    ''' <summary>
    ''' Paints the whole of r in objColour by Theme: eNormal a light-to-dark gradient, eIphone a
    ''' glossy face (light upper half, a hard step to the darker lower half), eWindows10 flat with
    ''' the title strip set by SetTitleHeight in objButtonColour. When bRounded the control is also
    ''' clipped to a rounded rectangle. Brushes and region are kept until Reset (the forms call it
    ''' on Resize); a new colour makes new brushes.
    ''' </summary>
    Public Sub DrawBase(ByVal objControl As Control, ByVal g As Graphics, ByVal r As Rectangle, ByVal iRadius As Integer,
                        ByVal objColour As Color, ByVal bRounded As Boolean, ByVal objButtonColour As Color)
        If r.Width < 1 OrElse r.Height < 1 Then Exit Sub
        If bRounded Then
            SetRoundedRegion(objControl, r, iRadius, m_objPrt, m_objRegon)
        End If

        If m_objc2 <> objColour Then
            ' Built for another colour: drop the face brushes so they are made again below.
            If m_objBrush1 IsNot Nothing Then m_objBrush1.Dispose() : m_objBrush1 = Nothing
            If m_objBrush4 IsNot Nothing Then m_objBrush4.Dispose() : m_objBrush4 = Nothing
            m_objBlend = Nothing
        End If
        m_objc2 = objColour

        Select Case m_eTheme
            Case eTheme.eWindows10
                If m_objBrush1 Is Nothing Then m_objBrush1 = New SolidBrush(objColour)
                g.FillRectangle(m_objBrush1, r)
                If m_objTitleRect.Width > 0 AndAlso m_objTitleRect.Height > 0 Then
                    If m_objBrush2 IsNot Nothing AndAlso m_objBrush2.Color <> objButtonColour Then
                        m_objBrush2.Dispose() : m_objBrush2 = Nothing
                    End If
                    If m_objBrush2 Is Nothing Then m_objBrush2 = New SolidBrush(objButtonColour)
                    g.FillRectangle(m_objBrush2, m_objTitleRect)
                End If
            Case Else
                If m_objBrush4 Is Nothing Then
                    m_objBlend = New ColorBlend()
                    If m_eTheme = eTheme.eIphone Then
                        m_objc1 = BrightenColour(objColour, 40)
                        m_objc3 = DarkenColour(objColour, 10)
                        m_objBlend.Colors = New Color() {m_objc1, BrightenColour(objColour, 15), objColour, m_objc3}
                        m_objBlend.Positions = New Single() {0.0F, 0.5F, 0.51F, 1.0F}
                    Else
                        m_objc1 = BrightenColour(objColour, 20)
                        m_objc3 = DarkenColour(objColour, 20)
                        m_objBlend.Colors = New Color() {m_objc1, objColour, m_objc3}
                        m_objBlend.Positions = New Single() {0.0F, 0.5F, 1.0F}
                    End If
                    ' One pixel taller than r, so the last row is not the wrap-around first colour.
                    m_objBrush4 = New LinearGradientBrush(New Rectangle(r.X, r.Y - 1, r.Width, r.Height + 2), m_objc1, m_objc3, LinearGradientMode.Vertical)
                    m_objBrush4.InterpolationColors = m_objBlend
                End If
                g.FillRectangle(m_objBrush4, r)
        End Select
    End Sub

    ''' <summary>
    ''' Clips objControl to a rounded rectangle the size of r, with corners of radius iRadius,
    ''' unless objRegon already holds one (Reset frees it). The GDI handle goes to objPrt. When
    ''' CreateRoundRectRgn fails (no gdi32) the control stays rectangular. Shared with
    ''' RoundedPanel.
    ''' </summary>
    Friend Shared Sub SetRoundedRegion(ByVal objControl As Control, ByVal r As Rectangle, ByVal iRadius As Integer,
                                       ByRef objPrt As IntPtr, ByRef objRegon As Region)
        If objRegon IsNot Nothing Then Exit Sub
        ' The right and bottom edges of a GDI region are exclusive, hence the + 1.
        objPrt = NativeMethods.CreateRoundRectRgn(r.Left, r.Top, r.Right + 1, r.Bottom + 1, iRadius * 2, iRadius * 2)
        If objPrt = IntPtr.Zero Then Exit Sub
        objRegon = Region.FromHrgn(objPrt)
        objControl.Region = objRegon
    End Sub

End Class
End Namespace
