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

End Class
End Namespace
