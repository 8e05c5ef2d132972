Namespace CustomControl
Public Class cCustomKPMonitorKey
    'public so that can access from anything.
    'Just a standard class - nothing fancy here.
    Public szKeyText As String      '(was named szName)
    Public iWidth As Integer
    Public iHeight As Integer
    Public ixPos As Integer
    Public iyPos As Integer
    Public bHilight As Boolean
    Public iCol As Integer
    Public iRow As Integer
#Disable Warning BC42309 ' XML comment tag 'param' is not permitted on a 'property' language element.
    ''' <summary>
    ''' Is the theme for the key.
    ''' Set to the default theme. will change to Theme if using own theme
    ''' </summary>
    ''' <param name="Theme"></param>
    ''' <remarks></remarks>
    Public fsTheme As fsButton.Themes = fsButton.Themes.LiquidChromeXP
#Enable Warning BC42309 ' XML comment tag 'param' is not permitted on a 'property' language element.
    Public fsState As Theme.States
    Public fsThemeColour As Color
    'Only visible property needed.
    'We already have the IsPageButton/IsKey properties.
    Public bVisible As Boolean
    Public eKeyType As enumButtonType
    Public objImage As Image
    Public objTextColour As Color       'ADDED TO SET THE ITEMS TEXT COLOUR

    ''' <summary>
    ''' Members number from 0 in declared order, so inserting one shifts the values of all those
    ''' after it.
    ''' </summary>
    Public Enum enumButtonType
        eScrollUp
        eScrollDown
        ePageUP
        ePageDown
        eUserKey1
        eUserKey2
        eUserKey3
        ePrevTrans
        eNextTrans
        eOK
        eCANCEL
        eHeaderClick
        eScrollLeft
        eScrollRight
        eBottomButton
    End Enum

    Private iKeysAccross As Integer

    Private szitemdata As String

    Public Property ItemData As String
        'Got to be 3 chars long
        '1 char = type of key
        'blank2 char = item number (will be reset when a new item put in, to represent the index in
        'arrayslist, starting at 0.
        Get
            ' A Nothing value reads back as an empty string. The setter still stores Nothing as
            ' given.
            If szitemdata Is Nothing Then
                Return String.Empty
            Else
                Return szitemdata
            End If
        End Get
        Set(ByVal Value As String)
            ' The 3-character layout described above is not checked here.
            szitemdata = Value
        End Set
    End Property

    Public Property KeysAccross As Integer
        Get
            'Minimum value = 1
            If iKeysAccross < 1 Then
                ' Any value below 1, including the unset default of 0, is written back as 1 here
                ' on read. The setter accepts anything, so this getter is where the minimum is
                ' kept.
                iKeysAccross = 1
            End If
            Return iKeysAccross
        End Get
        Set(ByVal value As Integer)
            iKeysAccross = value
        End Set
    End Property
End Class
End Namespace
