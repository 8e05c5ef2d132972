' Defines the nested types of KeyboardControl: invalidation and key-event delegates, mode and
' key-type enums, part of cButton, the event arguments for key events, stock and media holders,
' and KeyboardPage. A cButton takes its default colour and grid position in its constructor, then
' ResetKey turns that default into its working colour and clears every other appearance setting.
' Its setters raise the Changed flag only when a value really differs, and
' KeyboardPage.MarkAllChanged raises it on every key of a page at once.
#Region "Imports"

Imports System.ComponentModel

#End Region 'Imports

Namespace CustomControl
Partial Public Class KeyboardControl
    Inherits Control

#Region "Delegates"

    Private Delegate Sub DelegateInvalidate()

    Private Delegate Sub DelegateInvalidateRect(r As Rectangle, bDispactchDirect As Boolean)

    ''' <summary>
    ''' All four public key events share this signature, so one cKeyboardEventArgs type carries the
    ''' key and its row and column span for button down, up, drop and repeat.
    ''' </summary>
    Public Delegate Sub OnButtonDownEventHandler(sender As Object, e As KeyboardControl.cKeyboardEventArgs)

    Public Delegate Sub OnButtonUpEventHandler(sender As Object, e As KeyboardControl.cKeyboardEventArgs)

    Public Delegate Sub OnDropEventHandler(sender As Object, e As KeyboardControl.cKeyboardEventArgs)

    Public Delegate Sub OnRepeatKeyEventHandler(sender As Object, e As KeyboardControl.cKeyboardEventArgs)

#End Region 'Delegates

#Region "Enums"

    Public Enum eItemChange

        eNoChange
        ePluEnabled
        ePluDisabled

    End Enum

    Public Enum eNumCountDownType

        ePLU
        eGroup
        eAdjustMent

    End Enum

    Public Enum ePageScrollPos

        eNone
        eBottom
        eSides

    End Enum

    Public Enum eScreenMode

        eNormal
        eFullScreen
        ePartialScreen

    End Enum

    Public Enum ePageDir

        Home
        PageDown
        PageUp

    End Enum

    Public Enum eImageScaleMode

        eNone
        eStrech
        eScale

    End Enum

#End Region 'Enums

    Partial Public Class cButton

#Region "Enums"

        Public Enum eKeyBoardType

            eNone
            eMainKeyboard
            eFunctionBar
            ePayment
            eCondiment
            eQuickService
            eProgram
            eReports
            eAdjustmentRewards
            eMainMenu
            eTableReservations
            eEmployeeRewards
            eShowAdjustments

        End Enum

        ''' <summary>
        ''' Members without an explicit value take the previous value plus one, so UnAssigned to
        ''' KeyboardChange are 0 to 3, MessagePLUS is 34, and 4, 8, 12 and 14 are never used;
        ''' inserting a member shifts every implicit value after it.
        ''' </summary>
        Public Enum enumKeyTypes

            UnAssigned
            Plu
            FunctionKey
            KeyboardChange
            Media = 5
            Adjustment
            BatchReport
            Modifier = 9
            Macro
            Clerks
            FunctionKeyFixed = 13
            PageKeys = 15
            ProgramOptionsEngineer
            ProgramOptions
            ProgramSendDataOptions
            ProgramGetDataOptions
            KeyboardGroup
            KeyboardChangeQuickService
            CondimentList
            EmulateButtonKey
            KVProgramOptions
            KVFunctionKey
            KVFunctionKeyFixed
            UseLoyaltyReward
            TableBooking
            ExitTableBookings
            TableWalkInTime
            MainMenuOptions
            ReservationKeyboardChange
            UseEmployeeReward
            MessagePLUS

            SpecialMacroFunction = 98
            IMAGE = 99

        End Enum

#End Region 'Enums

#Region "Structures"

#End Region 'Structures

#Region "Data Members"

        ''' <summary>
        ''' Cleared back to an empty string by ResetKey.
        ''' </summary>
        Private m_KeyText As String = String.Empty

        Private m_eTextPosition As Theme.TextAlignment = Theme.TextAlignment.Centre

        ' Store the default button color at init time. This custom controls uses this to set buttons to standard if they are managed in designer (just like normal .NetButtons).

        Private m_ButtonLockedInDesign As Boolean = False

        ''' <summary>
        ''' The constructor calls ResetKey, which sets FullButton, so a new key never keeps this
        ''' CentreNoSizing value.
        ''' </summary>
        Private m_ImagePosition As Theme.ImagePosition = Theme.ImagePosition.CentreNoSizing

        Private m_bInitFromClass As Boolean = False

        Private m_bButtonDisabled As Boolean = False

        Private m_bStockEnabled As Boolean = False

        Private m_szImageFileName As String = String.Empty

        Private m_bUseItemDescription As Boolean = False

        Private m_bKeyHidden As Boolean = False

        Private m_bHasDrawn As Boolean = False

        Private m_bDontDisableKeyboard As Boolean = False

        ''' <summary>
        ''' ReadOnly, so only the constructor can set the page number; ResetKey leaves it unchanged.
        ''' </summary>
        Private ReadOnly m_iPageNo As Integer = 0

#End Region 'Data Members

#Region "C'tor"

        ''' <summary>
        ''' m_DefaultColor must be stored before ResetKey runs, because ResetKey copies it into
        ''' m_ThemeColour; in the other order the key would take whatever colour the field held
        ''' before.
        ''' </summary>
        Sub New(objButtonColor As Color, iCol As Integer, iRow As Integer, iPageNo As Integer, lKeyboardNo As Long, eKeyBoard As eKeyBoardType)

            m_DefaultColor = objButtonColor

            m_iRow = iRow
            m_iCol = iCol
            m_iPageNo = iPageNo
            m_lKeyboardNo = lKeyboardNo

            m_eKeyboardType = eKeyBoard
            ' -1 is the ID of a newly built key until another value is assigned.
            m_ID = -1
            ' Passing True also sets the span to one cell right and one cell down.
            ResetKey(True)

            ' Dummy tests.
            If m_iPageNo = 0 Then
            End If

        End Sub

#End Region 'C'tor

#Region "Public Props"

        ''' <summary>
        ''' The type of key eg. PLU / Kbd change / Function key etc ( see ePreLinkType enum ).
        ''' </summary>
        Public Property KeyType() As enumKeyTypes
            Set
                ' The flag is only ever raised here, never cleared, so setting the same type again
                ' keeps any earlier pending change.
                If Value <> m_eNumType Then
                    m_bChanged = True
                End If

                m_eNumType = value

            End Set

            Get
                Return m_eNumType
            End Get

        End Property

        ''' <summary>
        ''' The only member shown that can clear the change flag; KeyboardPage.MarkAllChanged sets
        ''' it to True on every key of a page.
        ''' </summary>
        Public Property Changed() As Boolean
            Set
                m_bChanged = value
            End Set

            Get
                Return m_bChanged
            End Get

        End Property

        Public Property ButtonColour() As Color
            Set
                ' Color equality compares the name and state as well as the ARGB value, so
                ' Color.Red and Color.FromArgb(255, 0, 0) count as different and mark the key
                ' changed.
                If Value <> m_ThemeColour Then
                    m_bChanged = True
                End If

                m_ThemeColour = value

            End Set

            Get
                Return m_ThemeColour
            End Get

        End Property

        Public Property TextColour() As Color

            Set
                If Value <> m_TextColour Then
                    m_bChanged = True
                End If

                m_TextColour = value

            End Set

            Get
                Return m_TextColour
            End Get

        End Property

        ''' <summary>
        ''' Text alignment on button.
        ''' </summary>
        Public Property TextAlignment() As Theme.TextAlignment
            Set
                If Value <> m_eTextPosition Then
                    m_bChanged = True
                End If

                m_eTextPosition = value

            End Set

            Get
                Return m_eTextPosition
            End Get

        End Property

        ''' <summary>
        ''' Functionkey number, PLU number etc.
        ''' </summary>
        Public Property FuncData() As Long
            Set
                ' Unlike the other setters here, this one stores the value without raising
                ' Changed.
                m_lFuncData = Value
            End Set

            Get
                Return m_lFuncData
            End Get

        End Property

#End Region 'Public Props

#Region "Public Fnts"

        ''' <summary>
        ''' Returns the key to an unassigned state: working colour from m_DefaultColor, black text,
        ''' centred text, full-button image, and no modifier, image file, push, sticky or highlight
        ''' settings. It does not touch m_lFuncData, m_bChanged, m_bStockEnabled,
        ''' m_bDontDisableKeyboard or the grid position.
        ''' </summary>
        Public Sub ResetKey(bResetSize As Boolean)

            m_ThemeColour = m_DefaultColor
            m_TextColour = Color.Black
            m_eNumType = enumKeyTypes.UnAssigned
            m_szSecurityGroupsFlag = String.Empty
            m_szSecurityEnabled = False
            m_ImagePosition = Theme.ImagePosition.FullButton
            m_eTextPosition = Theme.TextAlignment.Centre
            m_KeyOffset = 0
            m_iModifier = 0
            m_iPromptGroup = 0
            m_szImageFileName = String.Empty
            m_bButtonDisabled = False

            ' With bResetSize False a key spanning two cells right and one down keeps that 2 by 1
            ' size and only its content is cleared.
            If bResetSize Then
                m_KeysRight = 1
                m_KeysDown = 1
            End If

            m_bUseItemDescription = False
            m_bKeyHidden = False
            m_KeyText = String.Empty
            m_iMultiQty = 0
            m_bPushKey = False
            m_lPushKeyGroup = 0
            m_bStickyKey = False
            m_bHiglightIfDown = False
            ' Cleared so the key is treated as not yet drawn after a reset.
            m_bHasDrawn = False

        End Sub

#End Region 'Public Fnts

    End Class

#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Every field is set in the constructor and stays writable through the properties, so handlers
    ''' can change the key or its span on the shared args object.
    ''' </summary>
    Public Class cKeyboardEventArgs
        Inherits EventArgs

        Public Sub New(objKey As KeyboardControl.cButton, iStartRow As Integer, iEndRow As Integer, iStartCol As Integer, iEndCol As Integer)

            m_ObjKey = objKey
            m_iStartRow = iStartRow
            m_iEndRow = iEndRow
            m_iStartCol = iStartCol
            m_iEndCol = iEndCol

        End Sub

        Private m_ObjKey As KeyboardControl.cButton

        Private m_iStartRow As Integer

        Private m_iEndRow As Integer

        Private m_iStartCol As Integer

        Private m_iEndCol As Integer

        Public Property EndCol() As Integer
            Set
                m_iEndCol = value
            End Set

            Get
                Return m_iEndCol
            End Get

        End Property

        Public Property StartCol() As Integer
            Set
                m_iStartCol = value
            End Set

            Get
                Return m_iStartCol
            End Get

        End Property

        Public Property EndRow() As Integer
            Set
                m_iEndRow = value
            End Set

            Get
                Return m_iEndRow
            End Get

        End Property

        Public Property StartRow() As Integer
            Set
                m_iStartRow = value
            End Set

            Get
                Return m_iStartRow
            End Get

        End Property

        Public Property Key() As KeyboardControl.cButton
            Set
                m_ObjKey = value
            End Set

            Get
                Return m_ObjKey
            End Get

        End Property

    End Class

#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ' V555.0BC Crystal boxes (image keys) 20-Feb-2007.

    Private Class cMediaItem

        ''' <summary>
        ''' Pairs a media player with the file it plays.
        ''' </summary>
        Public m_objMedia As cMediaPlayer

        ' Crystal box properties.
        Public m_szFileName As String

    End Class

    ''' <summary>
    ''' A plain holder with public fields and no behaviour of its own.
    ''' </summary>
    Public Class cStockQty

        Public m_bEnabled As Boolean

        Public m_dQty As Double

        Public m_szKeyType As String

        Public m_bNeedInitFromIRC As Boolean

        Public m_bNoSaleBelowZero As Boolean

        ''' <summary>
        ''' Chooses whether the count belongs to a PLU, a group or an adjustment.
        ''' </summary>
        Public m_eType As KeyboardControl.eNumCountDownType

        Public m_lFuncType As Long

    End Class

    Public Class KeyboardPage
        Implements ICloneable

        ''' <summary>
        ''' Every value is converted to cButton in MarkAllChanged, so a value of any other type
        ''' makes that loop throw.
        ''' </summary>
        Public m_CollKeys As New Hashtable

        Public m_iPageNo As Integer

        Public Sub MarkAllChanged()

            ' Hashtable order is unspecified, which does not matter here because each key is only
            ' flagged.
            For Each locDict As DictionaryEntry In m_CollKeys

                Dim locKey As KeyboardControl.cButton = locDict.Value
                locKey.Changed = True

            Next locDict

        End Sub

        Public Sub ClearKeys()

            ' Clear on an empty table does nothing, so the count test only skips the call, and the
            ' Nothing test covers the field being set to Nothing from outside, since it is public.
            If m_CollKeys IsNot Nothing AndAlso m_CollKeys.Count > 0 Then m_CollKeys.Clear()

        End Sub

        Public Sub New(iPageNo As Integer)

            m_iPageNo = iPageNo

        End Sub

#Region "IClonable Interface Implementation"

        ''' <summary>
        ''' MemberwiseClone is shallow, so the clone shares the same Hashtable and cButton objects;
        ''' ClearKeys or MarkAllChanged on the clone also acts on the original page.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone

            ' Assigning to the function name sets the return value.
            Clone = CType(MemberwiseClone(), KeyboardPage)

        End Function

#End Region

    End Class

End Class
End Namespace
