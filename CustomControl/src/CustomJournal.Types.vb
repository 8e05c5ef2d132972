' Defines the data types behind the journal control: the delegates for its events, the
' event-argument classes, several enums, and the journal line class that stores one displayed
' line. Each journal line keeps a list of keyed entries, each with a quantity, a value and an
' error-corrected flag. The line's total, key and corrected properties walk that list on every
' read, so adding or removing entries changes them at once. The line also carries layout values
' (position, height, measured size) and display settings, which are only stored here. The key
' class holds one on-screen button's text, rectangle and theme, can be created or reused in a
' shared Hashtable, draws itself and tests clicks against its rectangle.
Imports System.Drawing.Text


Namespace CustomControl
Partial Public Class CustomJournal
    Inherits Control

    Public Delegate Sub DelegateScrollup()
    Public Delegate Sub DelegateScrollDown()

    Private Delegate Sub DelegateUpdate()
    Private Delegate Sub DelegateInvalidateRect(ByVal r As Rectangle, ByVal bDispactchDirect As Boolean)
    Private Delegate Sub DelegateInvalidate(ByVal bDispactchDirect As Boolean)

    ''' <summary>
    ''' Handler signatures for the control's events. The item events carry the journal line in
    ''' CustomJournalEventArgs, and the transaction-change and key-press events use the argument
    ''' classes defined further down.
    ''' </summary>
    Public Delegate Sub OnJournalAreaPressedEventHandler(ByVal sender As Object, ByVal e As CustomJournalEventArgs)
    Public Delegate Sub OnJournalItemClickedEventHandler(ByVal sender As Object, ByVal e As CustomJournalEventArgs)
    Public Delegate Sub OnJournalItemDoubleClickedEventHandler(ByVal sender As Object, ByVal e As CustomJournalEventArgs)
    Public Delegate Sub OnJournalScrollEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub OnTransactionChangeEventHandler(ByVal sender As Object, ByVal e As cTransactionChangeEventArgs)
    Public Delegate Sub OnUserKeyPressEventHandler(ByVal sender As Object, ByVal e As cKeyPressEventArgs)

    Public Enum eTransType
        eNone
        eClerk
        eTable
        eTab
    End Enum

    Partial Public Class CJournalItem
        ''' <summary>
        ''' State of one journal line. m_arrItems holds the cItem entries booked on the line, and
        ''' the totals and key properties are all derived from it; the remaining fields are plain
        ''' stored settings.
        ''' </summary>
        Private m_szFontName As String = String.Empty

        Private m_iFontSize As Integer
        ''' <summary>
        ''' Defaults to black as an ARGB number, but the constructor always overwrites it with its
        ''' lFontColor argument.
        ''' </summary>
        Private m_lJournalTextColour As Long = Color.Black.ToArgb
        Private m_lBackColor As Long
        Private m_eLineType As eLineTypes
        Private m_bSizeDescriptionOnJournal As Boolean
        Private m_iCompCode As Integer
        Private m_bCondItem As Boolean
        Private m_bHiLighted As Boolean
        Private m_eJournalLineType As eJournalLineType
        Private m_szCurrencySymbol As String = String.Empty
        ''' <summary>
        ''' Measured size, position and height are only kept here; nothing in this class computes
        ''' them.
        ''' </summary>
        Private m_LineSize As SizeF
        Private m_bStored As Boolean
        Private m_x As Integer
        Private m_y As Integer
        Private m_Height As Integer
        Private m_iItemIndex As Integer
        Private m_iSlotIndex As Integer
        ''' <summary>
        ''' Entries in the order they were added. The list is created with the line, so it is never
        ''' Nothing and starts empty.
        ''' </summary>
        Private m_arrItems As New ArrayList
        Private m_lOffset As Long
        Private m_szDescription As String
        Private m_szAltDescription As String
        Private m_bFormatValueAsLong As Boolean
        Private m_bValueColoumHidden As Boolean
        Private m_bQuantityColoumHidden As Boolean
        Private m_iAdjustedTimes As Integer = 0
        Private m_bItemHeld As Boolean
        Private m_dtSoldDate As Date
        Private m_bSentToKPKV As Boolean
        Private m_szLinkedPluModGUID As String

        ''' <summary>
        ''' Copies each argument into its field and does nothing else; the entry list starts empty
        ''' and is filled through AddItem. szFontSize is an Integer and is stored as the font size.
        ''' </summary>
        Public Sub New(ByVal eJournalLineType As eJournalLineType, ByVal szFontName As String, ByVal szFontSize As Integer, ByVal lFontColor As Long,
                       ByVal lBackColor As Long, ByVal szDescription As String, ByVal eNumTransLineType As eLineTypes, ByVal iCompCode As Integer,
                       ByVal bCondimentItem As Boolean, ByVal szCurrencySym As String, ByVal bStored As Boolean, ByVal lOffset As Long, _
                       ByVal bFormatValueAsLong As Boolean, ByVal bValueColoumHidden As Boolean, bQuantityColoumHidden As Boolean, ByVal szAltDescription As String, _
                       ByVal bSizeDescriptionOnJournal As Boolean, ByVal iAdjustedTimes As Integer, ByVal bItemHeld As Boolean, _
                       ByVal dtSoldDate As Date, ByVal bSentToKPKV As Boolean, ByVal szLinkedPluModGUID As String)
            m_eJournalLineType = eJournalLineType
            m_szFontName = szFontName
            m_iFontSize = szFontSize
            m_lJournalTextColour = lFontColor
            m_lBackColor = lBackColor
            m_eLineType = eNumTransLineType
            m_iCompCode = iCompCode
            m_bCondItem = bCondimentItem
            m_szCurrencySymbol = szCurrencySym
            m_bStored = bStored
            m_lOffset = lOffset
            m_szDescription = szDescription
            m_szAltDescription = szAltDescription
            m_bFormatValueAsLong = bFormatValueAsLong
            m_bValueColoumHidden = bValueColoumHidden
            m_bQuantityColoumHidden = bQuantityColoumHidden
            m_bSizeDescriptionOnJournal = bSizeDescriptionOnJournal
            m_iAdjustedTimes = iAdjustedTimes
            m_bItemHeld = bItemHeld
            m_dtSoldDate = dtSoldDate
            m_bSentToKPKV = bSentToKPKV
            m_szLinkedPluModGUID = szLinkedPluModGUID
        End Sub

        ''' <summary>
        ''' Sums Qty over entries that are not error-corrected. When none qualify, it returns the
        ''' last entry's Qty instead, so a fully corrected line still shows a quantity. Example: (2,
        ''' corrected) and (3, not) give 3; (2, corrected) and (5, corrected) give 5; an empty list
        ''' gives 0.
        ''' </summary>
        Public ReadOnly Property TotalQty() As Integer
            Get
                Dim iQty As Integer
                Dim cItemData As cItem
                Dim szKey As String = String.Empty
                ' Stays True while only corrected entries have been seen; an empty list also
                ' leaves it True.
                Dim bAllBooked As Boolean = True
                Dim iLastQty As Integer
                For Each cItemData In m_arrItems
                    If cItemData.ErrorCorrected = False Then
                        bAllBooked = False
                        iQty += cItemData.Qty
                    End If
                    ' Recorded for every entry, corrected or not, so after the loop it holds the
                    ' final entry's quantity.
                    iLastQty = cItemData.Qty
                Next
                If bAllBooked = True Then
                    TotalQty = iLastQty
                Else
                    TotalQty = iQty
                End If
            End Get
        End Property

        ''' <summary>
        ''' True when no entry is still uncorrected, and an empty list counts as all corrected. The
        ''' loop stops at the first uncorrected entry.
        ''' </summary>
        Public ReadOnly Property AllCorrected() As Boolean
            Get
                Dim cItemData As cItem
                Dim bAllBooked As Boolean = True
                For Each cItemData In m_arrItems
                    If cItemData.ErrorCorrected = False Then
                        bAllBooked = False
                        Exit For
                    End If
                Next
                AllCorrected = bAllBooked
            End Get
        End Property

        ''' <summary>
        ''' Scans the whole list and keeps the key of the last entry that is not error-corrected.
        ''' Returns an empty string when every entry is corrected or the list is empty.
        ''' </summary>
        Public ReadOnly Property VisibleKey() As String
            Get
                Dim cItemData As cItem
                Dim szKey As String = String.Empty
                For Each cItemData In m_arrItems
                    If cItemData.ErrorCorrected = False Then
                        szKey = cItemData.Key
                    End If
                Next
                VisibleKey = szKey
            End Get
        End Property

        ''' <summary>
        ''' The loop overwrites szKey on each entry, so the result is the key of the entry last in
        ''' list order, or an empty string for an empty list.
        ''' </summary>
        Public ReadOnly Property FirstKey() As String
            Get
                Dim cItemData As cItem
                Dim szKey As String = String.Empty
                For Each cItemData In m_arrItems
                    szKey = cItemData.Key
                Next
                FirstKey = szKey
            End Get
        End Property

        ''' <summary>
        ''' Same rule as TotalQty, applied to Value. Example: 4.50 (corrected) and 2.00 (not) give
        ''' 2.00; 4.50 and 1.25 both corrected give 1.25; an empty list gives 0.
        ''' </summary>
        Public ReadOnly Property TotalVal() As Double
            Get
                Dim dValue As Double
                Dim cItemData As cItem
                Dim dLastValue As Double
                Dim bAllBooked As Boolean = True
                For Each cItemData In m_arrItems
                    If cItemData.ErrorCorrected = False Then
                        dValue += cItemData.Value
                        bAllBooked = False
                    End If
                    dLastValue = cItemData.Value
                Next
                If bAllBooked = True Then
                    TotalVal = dLastValue
                Else
                    TotalVal = dValue
                End If
            End Get
        End Property

        Public Property SentToKPKV() As Boolean
            Get
                Return (m_bSentToKPKV)
            End Get
            Set(ByVal value As Boolean)
                m_bSentToKPKV = value
            End Set
        End Property

        ''' <summary>
        ''' Flips the held flag only while the line has not been sent. Once SentToKPKV is True,
        ''' every call clears the hold instead of toggling it.
        ''' </summary>
        Public Sub ToggleKPHold()
            If Me.SentToKPKV = False Then
                Me.m_bItemHeld = Not m_bItemHeld
            Else
                Me.m_bItemHeld = False
            End If
        End Sub

        ''' <summary>
        ''' Same computation as AllCorrected: True for an empty list or when every entry is
        ''' corrected, and False at the first uncorrected entry.
        ''' </summary>
        Public ReadOnly Property ErrorCorrected() As Boolean
            Get
                Dim bAllCorrected As Boolean = True
                Dim cItemData As cItem
                For Each cItemData In m_arrItems
                    If cItemData.ErrorCorrected = False Then
                        bAllCorrected = False
                        Exit For
                    End If
                Next
                ErrorCorrected = bAllCorrected
            End Get
        End Property


        Public Property Description() As String
            Get
                Description = m_szDescription
            End Get
            Set(ByVal szDescription As String)
                m_szDescription = szDescription
            End Set
        End Property

        Public Property AltDescription() As String
            Get
                AltDescription = m_szAltDescription
            End Get
            Set(ByVal szDescription As String)
                m_szAltDescription = szDescription
            End Set
        End Property

        Public Property Offset() As Long
            Get
                Offset = m_lOffset
            End Get
            Set(ByVal lOffset As Long)
                m_lOffset = lOffset
            End Set
        End Property

        ''' <summary>
        ''' Linear search comparing each entry's key with szKey by VB string equality. Returns True
        ''' at the first match and False for an empty list.
        ''' </summary>
        Public Function HasKey(ByVal szKey As String) As Boolean
            Dim cItem As cItem
            For Each cItem In m_arrItems

                If cItem.Key = szKey Then
                    HasKey = True
                    Exit Function
                End If
            Next
            HasKey = False
        End Function

        ''' <summary>
        ''' Appends a new entry even when one with the same key already exists. With duplicate keys,
        ''' HasKey, GetItem and RemoveItem act only on the first of them.
        ''' </summary>
        Public Sub AddItem(ByVal szItemKey As String, _
                           ByVal iQty As Integer, _
                           ByVal dValue As Double, ByVal bErrorCorrected As Boolean)
            Dim objItem As New cItem

            objItem.Key = szItemKey
            objItem.Qty = iQty
            objItem.Value = dValue
            objItem.ErrorCorrected = bErrorCorrected

            m_arrItems.Add(objItem)
        End Sub


        ''' <summary>
        ''' Returns the list itself, so changes made through it alter the totals and keys computed
        ''' above.
        ''' </summary>
        Public ReadOnly Property Items() As ArrayList
            Get
                Items = m_arrItems
            End Get

        End Property

        ''' <summary>
        ''' Removes only the first entry whose key matches, and does nothing when none matches.
        ''' </summary>
        Public Sub RemoveItem(ByVal szItemKey As String)
            Dim lindex As Integer
            Dim lfoundindex As Integer = -1
            Dim cItem As cItem = Nothing

            For lindex = 0 To m_arrItems.Count - 1
                ' An element that cannot be read as a cItem is treated as Nothing and skipped, so
                ' it does not stop the search.
                Try
                    cItem = m_arrItems(lindex)
                Catch ex As Exception
                    cItem = Nothing
                End Try
                If cItem IsNot Nothing Then
                    If cItem.Key = szItemKey Then
                        lfoundindex = lindex
                        Exit For
                    End If
                End If
            Next
            ' Exit For leaves lindex at the matching position, so here it equals lfoundindex.
            If lfoundindex <> -1 Then
                m_arrItems.RemoveAt(lindex)
            End If
        End Sub


        ''' <summary>
        ''' Default property, so line("key") returns the first entry with that key, or Nothing when
        ''' none matches.
        ''' </summary>
        Default Public ReadOnly Property GetItem(ByVal szKey As String) As cItem
            Get
                Dim myitem As cItem
                For Each myitem In m_arrItems
                    If myitem.Key = szKey Then
                        GetItem = myitem
                        Exit Property
                    End If
                Next
                GetItem = Nothing
            End Get
        End Property

        Public Property SlotIndex() As Integer
            Set(ByVal NewValue As Integer)
                m_iSlotIndex = NewValue
            End Set
            Get
                SlotIndex = m_iSlotIndex
            End Get
        End Property

        Public Property ItemIndex() As Integer
            Set(ByVal NewValue As Integer)
                m_iItemIndex = NewValue
            End Set
            Get
                ItemIndex = m_iItemIndex
            End Get
        End Property

        Public Property Height() As Integer
            Set(ByVal NewValue As Integer)
                m_Height = NewValue
            End Set
            Get
                Height = m_Height
            End Get
        End Property

        Public Property XPos() As Integer
            Set(ByVal NewValue As Integer)
                m_x = NewValue
            End Set
            Get
                XPos = m_x
            End Get
        End Property
        Public Property YPos() As Integer
            Set(ByVal NewValue As Integer)
                m_y = NewValue
            End Set
            Get
                YPos = m_y
            End Get
        End Property

        Public Property Stored() As Boolean
            Set(ByVal NewValue As Boolean)
                m_bStored = NewValue
            End Set
            Get
                Stored = m_bStored
            End Get
        End Property

        Public Property LineSize() As SizeF
            Set(ByVal NewValue As SizeF)
                m_LineSize = NewValue
            End Set
            Get
                LineSize = m_LineSize
            End Get
        End Property

        Public Property HiLighted() As Boolean
            Set(ByVal NewValue As Boolean)
                m_bHiLighted = NewValue
            End Set
            Get
                HiLighted = m_bHiLighted
            End Get
        End Property

        Public ReadOnly Property JournalLineType() As eJournalLineType
            Get
                JournalLineType = m_eJournalLineType
            End Get
        End Property

        ''' <summary>
        ''' Replaces a Nothing symbol with an empty string and stores it, so the result can always
        ''' be concatenated.
        ''' </summary>
        Public ReadOnly Property CurrencySymbol() As String
            Get
                If m_szCurrencySymbol Is Nothing Then m_szCurrencySymbol = String.Empty
                CurrencySymbol = m_szCurrencySymbol
            End Get
        End Property

        Public Property ComplimentaryCode() As Integer
            Set(ByVal NewValue As Integer)
                m_iCompCode = NewValue
            End Set
            Get
                ComplimentaryCode = m_iCompCode
            End Get
        End Property

        Public Property CondimentItem() As Boolean
            Set(ByVal NewValue As Boolean)
                m_bCondItem = NewValue
            End Set
            Get
                CondimentItem = m_bCondItem
            End Get
        End Property

        ''' <summary>
        ''' True for a line flagged as a condiment, and also for any line whose LinkedPluModGUID is
        ''' non-empty.
        ''' </summary>
        Public ReadOnly Property IsCondimentType() As Boolean
            Get
                If Me.m_bCondItem = True Then
                    Return True
                Else
                    If Me.LinkedPluModGUID.Length > 0 Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only PLU and media lines allow a split move; every other line type returns False.
        ''' </summary>
        Public ReadOnly Property AllowSplitItemMove() As Boolean
            Get
                If LineType = eLineTypes.ePLU Then Return True
                If LineType = eLineTypes.eMedia Then Return True
                Return False
            End Get
        End Property

        Public Property LineType() As eLineTypes
            Get
                LineType = m_eLineType
            End Get
            Set(ByVal NewValue As eLineTypes)
                m_eLineType = NewValue
            End Set
        End Property

        Public Property SizeDescriptionOnJournal() As Boolean
            Set(ByVal NewValue As Boolean)
                m_bSizeDescriptionOnJournal = NewValue
            End Set
            Get
                SizeDescriptionOnJournal = m_bSizeDescriptionOnJournal
            End Get
        End Property

        ''' <summary>
        ''' Colours are held as Long numbers rather than Color values; the text colour default comes
        ''' from Color.Black.ToArgb.
        ''' </summary>
        Public Property BackColor() As Long
            Set(ByVal NewValue As Long)
                m_lBackColor = NewValue
            End Set
            Get
                BackColor = m_lBackColor
            End Get
        End Property


        Public Property JournalTextColour() As Long
            Set(ByVal NewValue As Long)
                m_lJournalTextColour = NewValue
            End Set
            Get
                JournalTextColour = m_lJournalTextColour
            End Get
        End Property

        Public Property FontName() As String
            Set(ByVal NewValue As String)
                If m_szFontName Is Nothing Then
                    m_szFontName = String.Empty
                End If
                m_szFontName = NewValue
            End Set
            Get
                ' A Nothing name is replaced by an empty string on read, and the field keeps the
                ' empty string afterwards.
                If m_szFontName Is Nothing Then
                    m_szFontName = String.Empty
                End If
                FontName = m_szFontName
            End Get
        End Property

        Public Property FontSize() As Integer
            Set(ByVal NewValue As Integer)
                m_iFontSize = NewValue
            End Set
            Get
                FontSize = m_iFontSize
            End Get
        End Property

        ''' <summary>
        ''' Kind of journal line, fixed by the constructor and exposed read-only through
        ''' JournalLineType.
        ''' </summary>
        Public Enum eJournalLineType
            eJournalLine
            eLine
            eBlankLine
        End Enum

        ''' <summary>
        ''' One booking on a journal line, identified by its key, with a quantity, a value and
        ''' whether it has been error-corrected.
        ''' </summary>
        Public Class cItem
            Private m_iQty As Integer
            Private m_dValue As Double
            Private m_szItemKey As String
            Private m_bErrorCorrected As Boolean

            ''' <summary>
            ''' Overwrites all four fields from objItem; passing Nothing leaves this entry
            ''' unchanged.
            ''' </summary>
            Public Sub Copy(ByVal objItem As cItem)
                If objItem Is Nothing = False Then
                    m_iQty = objItem.m_iQty
                    m_dValue = objItem.m_dValue
                    m_szItemKey = objItem.m_szItemKey
                    m_bErrorCorrected = objItem.m_bErrorCorrected
                End If
            End Sub

            Public Property ErrorCorrected() As Boolean
                Get
                    ErrorCorrected = m_bErrorCorrected
                End Get
                Set(ByVal NewValue As Boolean)
                    m_bErrorCorrected = NewValue
                End Set
            End Property

            Public Property Key() As String
                Get
                    Key = m_szItemKey
                End Get
                Set(ByVal NewValue As String)
                    m_szItemKey = NewValue
                End Set
            End Property

            Public Property Qty() As Integer
                Get
                    Qty = m_iQty
                End Get
                Set(ByVal NewValue As Integer)
                    m_iQty = NewValue
                End Set
            End Property

            Public Property Value() As Double
                Get
                    Value = m_dValue
                End Get
                Set(ByVal NewValue As Double)
                    m_dValue = NewValue
                End Set
            End Property
        End Class
    End Class

    Private Class CustomJournalCol
        Public m_lSize As Integer       'length of the string e.g. 0.90  uses 5
        Public m_bStartLine As Boolean    'This column starts the line (cuases line break
        Public m_ColFormat As StringAlignment 'The format in the bounding area
        Public m_iColNo As Integer

        ''' <summary>
        ''' The drawing width is the stored length plus 3; for example, a size of 5 gives 8.
        ''' </summary>
        Public ReadOnly Property DrawSize() As Integer
            Get
                DrawSize = m_lSize + 3
            End Get
        End Property
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Carries the journal line the event concerns. Redraw starts False and can be set by handlers.
    ''' </summary>
    Public Class CustomJournalEventArgs
        Inherits EventArgs

        Private m_objItem As CJournalItem

        Private m_bRedraw As Boolean

        Public Property Redraw() As Boolean
            Get
                Return m_bRedraw
            End Get
            Set(ByVal value As Boolean)
                m_bRedraw = value
            End Set
        End Property

        Public ReadOnly Property JournalItem() As CJournalItem
            Get
                JournalItem = m_objItem
            End Get
        End Property

        Public Sub New(ByVal objItem As CJournalItem)
            m_objItem = objItem
        End Sub

    End Class

    ''' <summary>
    ''' Carries one Boolean, NextItem, which the constructor sets and which can be changed
    ''' afterwards.
    ''' </summary>
    Public Class cTransactionChangeEventArgs
        Inherits EventArgs

        Private m_bNext As Boolean

        Public Property NextItem() As Boolean
            Get
                NextItem = m_bNext
            End Get
            Set(ByVal bNext As Boolean)
                m_bNext = bNext
            End Set
        End Property

        Public Sub New(ByVal bNext As Boolean)
            m_bNext = bNext
        End Sub
    End Class

    Public Class cKeyPressEventArgs
        Inherits EventArgs

        Private m_iUserKey As Integer
        Private m_szItemData As String

        ''' <summary>
        ''' Never returns Nothing: a missing value reads as an empty string while the field itself
        ''' keeps Nothing.
        ''' </summary>
        Public Property ItemData() As String
            Get
                If m_szItemData Is Nothing Then
                    ItemData = String.Empty
                Else
                    ItemData = m_szItemData
                End If
            End Get
            Set(ByVal value As String)
                m_szItemData = value
            End Set
        End Property

        Public Property UserKey() As Integer
            Get
                UserKey = m_iUserKey
            End Get
            Set(ByVal Newvalue As Integer)
                m_iUserKey = Newvalue
            End Set
        End Property

        Public Sub New(ByVal iUserKey As Integer, ByVal szItemData As String)
            m_iUserKey = iUserKey
            m_szItemData = szItemData
        End Sub
    End Class

    ''' <summary>
    ''' Plain holder for a measured-text result: the split lines, the overall size and a line
    ''' height.
    ''' </summary>
    Private Class cMeasureStringExtend_Result
        Public arrLines() As String
        Public szSize As SizeF
        Public sLineHeight As Single
    End Class

    Public Enum eJournalMode
        eNormal
        eLocalMode
        eEngineer
    End Enum

    Public Enum enumFormat
        eStdJounal
        eJournalWithDate
        eJournalWithDelete
    End Enum

    Private Enum DrawState
        DrawNone
        DrawNormal
        DrawHilight
    End Enum

    ''' <summary>
    ''' Each member has an explicit number. 17, 32 and 46 are not assigned, so an integer converted
    ''' to this type does not necessarily name a member.
    ''' </summary>
    Public Enum eLineTypes
        eUnknown = 0
        ePLU = 1
        eMedia = 2
        eAdjustment = 3
        eLoyaltyCustomer = 4
        eLoyaltyNewBalance = 5
        eTextInfo = 6
        eCondimentListMarker = 7
        eTrackStoreMarker = 8
        eNoSale = 9
        eChangeLine = 10
        eSubTotalLine = 11
        eAgeVerifyedLine = 12
        eAgeNotVerifyedLine = 13
        eTaxValueLine = 14
        eTempSubtotalLine = 15
        eFinalLine = 16
        eTip = 18
        eServiceChargeRemoved = 19
        eTaxSubLine = 20
        eTrackPickupMarker = 21
        eManualJournalEntry = 22
        ePlusDiscount = 23
        ePlusTax = 24
        eVoidTransaction = 25
        eNoChangeGiven = 26
        eIntervalLine = 27
        eEFTGratuity = 28
        eEFTCashBack = 29
        eOnAccount = 30
        ePaidOut = 31
        eTrackSpendLimit = 33
        eChangePrintGroup = 34
        eCovers = 35
        eExternalLoyalty = 36
        eTrackTransferMarker = 37
        eSuspendSaleMarker = 38
        eResumeSaleMarker = 39
        eLinkedTrackGUID = 40
        eItemSplitFromBill = 41
        eCustomerValidation = 42
        eSplitBillFinalLine = 43
        ePreSalesBooking = 44
        ePaidIn = 45
        eErrorCorrectItem = 47
        eTrackSplitBalanceMarker = 48
        eTrackSplitMarker = 49
        eRoomSettleMentBalance = 50
        eItemSplitIntoBill = 51
        eCreditCardDetails = 52
        ePlayLinkBooking = 53
        eLogicGroupLoyaltyCustomer = 54
        eLogicGroupVoucher = 55
        eSalesRoundingLine = 56
        eTaxShiftLine = 57
        eLoyaltyBonusItem = 58
        eDepositReceived = 59
        eLedgerSettleMent = 60
        eEFTCharityDonation = 61
        ePayPalCustomer_OLD = 62
        eLoyaltyStampsGained = 63
        eLoyaltyStampsUsed = 64
        eRoomCustomer = 65
        eGiftCardSale = 66
        ePlusDiscountToTaxCode = 67
        eRoomPostedItem = 68
        eLoyaltyStampsOpening = 69
        eTrackPickupCard = 70
        eGivexCustomer = 71
        eGivexNewBalance = 72
        eComoCustomer = 73
        eExtraCharge = 74
        e5LoyaltyCustomer = 75
        ePepperCustomer = 76
    End Enum

End Class


''' <summary>
''' An on-screen key holding its text, rectangle, grid cell, theme and state. Draw and HitTest both
''' use the ixPos, iyPos, iWidth and iHeight fields.
''' </summary>
Public Class CustomJournalKey
    Public szKeyText As String
    Public iWidth As Integer
    Public iHeight As Integer
    Public ixPos As Integer
    Public iyPos As Integer
    Public bHilight As Boolean
    Public iCol As Integer
    Public iRow As Integer
    ''' <summary>
    ''' Default theme for a new key; InitKey always overwrites it.
    ''' </summary>
    Public fsTheme As fsButton.Themes = fsButton.Themes.LiquidChromeXP
    Public fsState As CustomControl.Theme.States
    Public fsThemeColour As Color
    Public bVisible As Boolean
    Public eKeyType As enumButtonType
    Private m_objImage As Image = Nothing
    Public objTextColour As Color
    Public bAutoSizeFont As Boolean
    Private szItemData As String
    Private m_eImagePosition As Theme.ImagePosition
    Private m_szBottomLeftText As String
    Private m_szBottomRightText As String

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
        eUserKey4
    End Enum

    ''' <summary>
    ''' A Nothing value reads back as an empty string, so Draw can pass the corner texts straight
    ''' on.
    ''' </summary>
    Public Property BottomLeftText As String
        Get
            If m_szBottomLeftText Is Nothing Then
                BottomLeftText = String.Empty
            Else
                BottomLeftText = m_szBottomLeftText
            End If
        End Get
        Set(value As String)
            m_szBottomLeftText = value
        End Set
    End Property

    Public Property BottomRightText As String
        Get
            If m_szBottomRightText Is Nothing Then
                BottomRightText = String.Empty
            Else
                BottomRightText = m_szBottomRightText
            End If
        End Get
        Set(value As String)
            m_szBottomRightText = value
        End Set
    End Property

    Public Property ItemData() As String
        Get
            If szItemData Is Nothing Then
                ItemData = String.Empty
            Else
                ItemData = szItemData
            End If
        End Get
        Set(ByVal value As String)
            szItemData = value
        End Set
    End Property
    Public Property ImagePosition() As CustomControl.Theme.ImagePosition
        Get
            Return m_eImagePosition
        End Get
        Set(Value As Theme.ImagePosition)
            m_eImagePosition = Value
        End Set
    End Property

    Public Property ButtonImage() As Image
        Get
            Return (m_objImage)
        End Get
        Set(value As Image)
            m_objImage = value
        End Set
    End Property

    ''' <summary>
    ''' Keys are stored under their number as text. Calling this again for the same number
    ''' updates the existing key instead of adding one. Shared by the controls that keep their
    ''' keys in such a Hashtable (CustomJournal, TablePlanKey).
    ''' </summary>
    Public Shared Function InitKey(ByVal collKeys As Hashtable, ByVal iCol As Integer, ByVal cColour As Color, ByVal bVisible As Boolean, ByVal eType As enumButtonType, ByVal szText As String, ByVal eTheme As fsButton.Themes, ByVal objTextColor As Color, ByVal objImage As Image) As CustomJournalKey
        Dim objKey As CustomJournalKey = Nothing
        If collKeys.ContainsKey(CStr(iCol)) Then
            objKey = collKeys.Item(CStr(iCol))
        Else
            objKey = New CustomJournalKey
            collKeys.Add(CStr(iCol), objKey)
        End If
        ' A reused key keeps its position, size, grid cell, state and corner texts; only the
        ' fields assigned below are replaced.
        objKey.szKeyText = szText
        objKey.fsThemeColour = cColour
        objKey.bVisible = bVisible
        objKey.eKeyType = eType
        objKey.fsTheme = eTheme
        objKey.objTextColour = objTextColor
        objKey.ButtonImage = objImage
        Return objKey
    End Function

    ''' <summary>
    ''' Draws the key as a themed button in its own rectangle with the given font. The caller owns
    ''' the font.
    ''' </summary>
    Public Sub Draw(ByVal g As Graphics, ByVal objButtonFont As Font)
        ' The image position passed is always CentreNoSizing, so the ImagePosition property is not
        ' used here.
        Theme.cUtils.DrawButton(g, szKeyText, BottomLeftText, BottomRightText, fsTheme,
                        ixPos, iyPos, iWidth,
                                    iHeight, fsState, fsThemeColour, objTextColour, False, Theme.ImagePosition.CentreNoSizing, ButtonImage, False, objButtonFont, True, Theme.TextAlignment.Centre, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' True when the point lies inside the key's last drawn rectangle (edges excluded).
    ''' </summary>
    Public Function HitTest(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' The comparisons are strict. With ixPos 10 and iWidth 50, x values from 11 to 59 hit,
        ' while 10 and 60 miss; the y axis works the same way.
        Return x > ixPos And x < ixPos + iWidth And y > iyPos And y < iyPos + iHeight
    End Function

    ''' <summary>
    ''' Speeds up a held key's repeat timer: each call halves the interval down to a 20 ms floor.
    ''' The timer is stopped and restarted so the new interval takes effect from this tick.
    ''' </summary>
    Public Shared Sub RepeatFaster(ByVal objTimer As System.Windows.Forms.Timer)
        Dim i As Integer
        objTimer.Enabled = False
        ' Integer conversion rounds half to even, so the sequence runs 500, 250, 125, 62, 31, 16
        ' and then holds at 20.
        i = objTimer.Interval / 2
        ' The test uses the interval before halving, so one step can go below 20 (31 becomes 16);
        ' the next call then raises it to 20.
        If objTimer.Interval > 20 Then
            objTimer.Interval = i
        Else
            Try
                objTimer.Interval = 20
            Catch ex As Exception

            End Try
        End If
        objTimer.Enabled = True
    End Sub

End Class
End Namespace
