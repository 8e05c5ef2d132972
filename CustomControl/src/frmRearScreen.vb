' Drives a customer-facing rear display in one of two layouts: two text panels above an upsell
' picture area, or a journal listing beside that picture area. ScreenSystem picks the layout. Each
' change to it, to the clerk status, to the journal fonts or to the panel height runs
' ShowHideControls and then SizeControls. Most journal and panel calls quietly do nothing when the
' other layout is active. Journal lines arrive either as a full copy of a till's journal
' (FillJournal) or one at a time, with marker lines filtered out by ShowLineType. Upsell, image
' and shutdown calls pass straight through to the upsell view.
Namespace CustomControl


Public Class frmRearScreen

    ''' <summary>
    ''' e2Line shows the two text panels and the upsell view; eJournal shows the journal and the
    ''' upsell view.
    ''' </summary>
    Public Enum eScreenSystem
        e2Line
        eJournal
    End Enum

    Public Enum eLineType
        eNone
        eDisplay
        eItem
        eTotal
    End Enum

    ' Data membeers
    Private m_szImagePath As String = String.Empty
    ''' <summary>
    ''' Pixel height of each text panel. In the two-line layout SizeControls overwrites it with 45
    ''' on screens of at least 1024x768, even if a different value was set through LCDPanelHeight.
    ''' </summary>
    Private m_iLCDPanelHeight As Integer = 30
    ''' <summary>
    ''' Only the three-argument constructor sets this. While it is Nothing, the panel height is
    ''' never raised automatically.
    ''' </summary>
    Private m_objScreen As System.Windows.Forms.Screen
    ''' <summary>
    ''' Kept equal to UpSellView1.ClerkOn. In the journal layout it decides whether the journal sits
    ''' beside the upsell view or is hidden.
    ''' </summary>
    Private m_bClerkOn As Boolean = False
    ''' <summary>
    ''' Starts as e2Line, which matches the ShowHideControls call that both constructors make.
    ''' </summary>
    Private m_eScreenSystem As eScreenSystem = eScreenSystem.e2Line

    Public Event OnDblRightClick(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' The setter re-lays out only on a real change, so assigning the current value costs nothing.
    ''' </summary>
    Public Property ScreenSystem() As eScreenSystem

        Get
            ' Get the screen system used to display by this form
            Return m_eScreenSystem
        End Get

        Set(ByVal Value As eScreenSystem)
            ' Set the screen system used to display by this form
            If Not (m_eScreenSystem = Value) Then
                m_eScreenSystem = Value
                ShowHideControls()
                SizeControls()
            End If
        End Set

    End Property

    ''' <summary>
    ''' Replaces the journal subtotal rather than adding to it (AddSubTotal adds). It only applies
    ''' in the journal layout.
    ''' </summary>
    Public Sub SetSubTotal(ByVal dVal As Double)
        ' Set the total, used to determine whether or not to display the upsellview

        If ScreenSystem = eScreenSystem.eJournal Then
            CustomJournal1.SubTotal = dVal
        End If

    End Sub

    ''' <summary>
    ''' The upsell view is told first, then the flag is stored. The layout is redone because in the
    ''' journal layout the clerk status decides whether the journal is shown at all.
    ''' </summary>
    Public Sub SetClerkOnOff(ByVal bClerkOn As Boolean)
        ' Set whether the clerk is on or not

        ' If the clerk status has changed
        If Not (bClerkOn = m_bClerkOn) Then
            UpSellView1.ClerkOn = bClerkOn
            m_bClerkOn = bClerkOn
            ShowHideControls()
            SizeControls()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the on-screen journal from a till's journal. Nothing happens for a Nothing argument
    ''' or in the two-line layout. Existing lines are cleared before layout is suspended, and layout
    ''' resumes only after the subtotal is copied.
    ''' </summary>
    Public Sub FillJournal(ByVal objTillJournal As CustomJournal)
        ' Clear rear view screen display, then write the tills journal display
        ' into the journal on screen.

        If objTillJournal IsNot Nothing Then

            Select Case ScreenSystem
                Case eScreenSystem.e2Line
                    ' Do nothing

                Case eScreenSystem.eJournal
                    ' Clear the items
                    CustomJournal1.ClearItems()
                    CustomJournal1.SuspendLayout()

                    ' Items is walked as an ArrayList of CJournalItem. A Nothing or empty list
                    ' still ends with the subtotal copied and layout resumed.
                    Dim objJournalItemList As ArrayList = objTillJournal.Items

                    ' Copy the objects
                    If objJournalItemList IsNot Nothing Then

                        If objJournalItemList.Count > 0 Then

                            For Each objJournalItem As CustomJournal.CJournalItem In objJournalItemList

                                ' Check to see if we want to show this type of line
                                If objJournalItem IsNot Nothing Then

                                    If ShowLineType(objJournalItem) Then

                                        ' Each shown source line becomes a fresh journal line. It
                                        ' keeps the description, condiment flag, currency symbol,
                                        ' value formatting, hidden-column flags and linked GUID.
                                        ' Its line type is set to eUnknown and its time to the
                                        ' moment of copying.
                                        Dim objNewItem As New CustomJournal.CJournalItem(CustomJournal.CJournalItem.eJournalLineType.eJournalLine, String.Empty, 10, -1, -1, objJournalItem.Description, _
                                             CustomJournal.eLineTypes.eUnknown, 0, objJournalItem.CondimentItem, objJournalItem.CurrencySymbol, False, 0, objJournalItem.FormatValueAsLong, _
                                            objJournalItem.ValueColoumHidden, objJournalItem.QuantityColoumHidden, _
                                            String.Empty, False, 0, False, Now, False, objJournalItem.LinkedPluModGUID)
                                        ' The source's first key becomes the copy's key, so later
                                        ' SetErrorCorrect and InsertJournalItemAfter calls by that
                                        ' key find it.
                                        Dim szKey As String = objJournalItem.FirstKey
                                        ' Quantity and value come from the source's totals. The
                                        ' flags mean: not selected, scroll to the last line, no
                                        ' consolidation.
                                        CustomJournal1.AddItem(objNewItem, szKey, objJournalItem.TotalQty, objJournalItem.TotalVal, objJournalItem.ErrorCorrected, False, True, False)

                                    End If

                                End If

                            Next

                        End If

                    End If

                    ' Copied even when no items were, so an empty sale still shows the till's
                    ' subtotal.
                    CustomJournal1.SubTotal = objTillJournal.SubTotal
                    CustomJournal1.ResumeLayout()
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Copies the alternate-currency rate, flag and strings and the main currency string. It only
    ''' does so in the journal layout and with a non-Nothing source.
    ''' </summary>
    Public Sub InitJournalCurrency(ByVal objJournal As CustomJournal)
        ' Sets the journal currency data.

        If objJournal IsNot Nothing Then

            If ScreenSystem = eScreenSystem.eJournal Then

                CustomJournal1.AltSubTotalExchRate = objJournal.AltSubTotalExchRate
                CustomJournal1.ShowAltSubTotal = objJournal.ShowAltSubTotal
                CustomJournal1.AltSubTotalCurrencyString = objJournal.AltSubTotalCurrencyString
                CustomJournal1.SubTotalCurrencyString = objJournal.SubTotalCurrencyString
                CustomJournal1.ShowAltSubTotal = objJournal.ShowAltSubTotal
                CustomJournal1.SubTotalCurrencyString = objJournal.SubTotalCurrencyString

            End If

        End If

    End Sub

    ''' <summary>
    ''' Unlike most journal calls, this applies whatever the layout. The font is built through
    ''' cFonts.GetFont from the source font's name, size and style.
    ''' </summary>
    Public Sub InitJournalFonts(ByVal objJournal As CustomJournal)
        ' Set the journals fonts

        If objJournal IsNot Nothing Then

            CustomJournal1.KioskMode = objJournal.KioskMode
            CustomJournal1.HeaderSize = objJournal.HeaderSize
            CustomJournal1.Font = cFonts.GetFont(objJournal.Font.Name, objJournal.Font.Size, objJournal.Font.Style)
            CustomJournal1.HeaderFontSize = objJournal.HeaderFontSize
            CustomJournal1.SubTotalFontSize = objJournal.SubTotalFontSize
            CustomJournal1.ShowAdjustedTimes = False

            CustomJournal1.TableText = objJournal.TableText
            CustomJournal1.TabText = objJournal.TabText
            CustomJournal1.CoversText = objJournal.CoversText
            CustomJournal1.BillText = objJournal.BillText
            CustomJournal1.SHORTText = objJournal.SHORTText
            CustomJournal1.CHANGEText = objJournal.CHANGEText
            ' The mode and transaction banners are blanked so they never appear on the customer
            ' screen.
            CustomJournal1.LocalModeText = String.Empty
            CustomJournal1.EngineerModeText = String.Empty
            CustomJournal1.NoTransactionText = String.Empty
            CustomJournal1.TrainingTransactionText = String.Empty

            CustomJournal1.HeaderBackColour = objJournal.HeaderBackColour
            CustomJournal1.HeaderTextColour = objJournal.HeaderTextColour
            CustomJournal1.HeaderFontName = objJournal.HeaderFontName
            CustomJournal1.HeaderFontStyle = objJournal.HeaderFontStyle
            CustomJournal1.ItemSpace = objJournal.ItemSpace
            ' HeaderSize was copied above but ends as 0 here, whatever the till's value.
            CustomJournal1.HeaderSize = 0
            CustomJournal1.SubTotalCurrencyString = objJournal.SubTotalCurrencyString

            ' SizeControls measures its sample line with the journal font, so the layout is redone
            ' after the font changes.
            ShowHideControls()
            SizeControls()

        End If

    End Sub

    Public Sub ClearJournal()

        Select Case ScreenSystem
            Case eScreenSystem.e2Line
                ' Do nothing

            Case eScreenSystem.eJournal
                CustomJournal1.ClearItems()
        End Select

    End Sub

    ''' <summary>
    ''' Returns False only for the track-store and track-pickup marker types; every other type,
    ''' eUnknown included, is shown. FillJournal, AddJournalItem and InsertJournalItemAfter all
    ''' filter through this.
    ''' </summary>
    Private Function ShowLineType(ByVal objJournalItem As CustomJournal.CJournalItem) As Boolean
        ' Determine if this type of line should be displayed

        Dim bRetVal As Boolean = True
        Select Case objJournalItem.LineType
            Case CustomJournal.eLineTypes.eTrackStoreMarker
                bRetVal = False
            Case CustomJournal.eLineTypes.eTrackPickupMarker
                bRetVal = False
        End Select

        Return bRetVal

    End Function

    ''' <summary>
    ''' In the journal layout, a line that passes ShowLineType is handed on with all its arguments
    ''' unchanged.
    ''' </summary>
    Public Sub AddJournalItem(ByVal objJournalItem As CustomJournal.CJournalItem, ByVal szItemKey As String, ByVal dQty As Double, ByVal dValue As Double, ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean, ByVal bConsolidate As Boolean)
        ' Add a line of data to the journal

        If ScreenSystem = eScreenSystem.eJournal Then

            ' Check to see if we want to show this type of line
            If ShowLineType(objJournalItem) Then
                CustomJournal1.AddItem(objJournalItem, szItemKey, dQty, dValue, bErrorCorrected, bSelect, bScrollToLast, bConsolidate)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Marks or unmarks the journal line with the given key. It only applies in the journal layout.
    ''' </summary>
    Public Sub SetErrorCorrect(ByVal szKey As String, ByVal bCorrected As Boolean)

        If ScreenSystem = eScreenSystem.eJournal Then
            CustomJournal1.SetErrorCorrect(szKey, bCorrected)
        End If

    End Sub

    ''' <summary>
    ''' Adds to the running journal subtotal despite the parameter's name. For example, a subtotal
    ''' of 5.00 followed by AddSubTotal(2.5) shows 7.50.
    ''' </summary>
    Public Sub AddSubTotal(ByVal bTotal As Double)

        If ScreenSystem = eScreenSystem.eJournal Then
            CustomJournal1.SubTotal += bTotal
        End If

    End Sub

    ''' <summary>
    ''' Filtered like AddJournalItem, but the line is placed after the line keyed szAfterKey. The
    ''' quantity here is an Integer.
    ''' </summary>
    Public Sub InsertJournalItemAfter(ByVal objJournalItem As CustomJournal.CJournalItem, ByVal szAfterKey As String, ByVal szItemKey As String, ByVal iQty As Integer, ByVal dValue As Double, ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean)
        ' Add a line of data to the journal

        If ScreenSystem = eScreenSystem.eJournal Then

            ' Check to see if we want to show this type of line
            If ShowLineType(objJournalItem) Then
                CustomJournal1.InsertItemAfter(objJournalItem, szAfterKey, szItemKey, iQty, dValue, bErrorCorrected, bSelect, bScrollToLast)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Two-line layout only. It writes strCol1 on the first panel with the formatted value
    ''' right-justified, or with an empty right side when bOutPutValue is False.
    ''' </summary>
    Public Sub AddLine1WithValue(ByVal strCol1 As String, ByVal szCurrSymbol As String, ByVal iQty As Integer, ByVal dValue As Double, ByVal bOutPutValue As Boolean, ByVal eEnumLineType As eLineType)

        Select Case ScreenSystem
            Case eScreenSystem.e2Line

                If bOutPutValue Then
                    ' Any exception from the panel is swallowed, so a display failure never
                    ' reaches the till code.
                    Try
                        LcdPanel1.AddLineWithRightJustify(strCol1, FormatVal(dValue, szCurrSymbol))
                    Catch exc As Exception
                        ' No Code
                    End Try

                Else
                    Try
                        LcdPanel1.AddLineWithRightJustify(strCol1, String.Empty)
                    Catch exc As Exception
                        ' No Code
                    End Try

                End If

            Case eScreenSystem.eJournal
                ' Do nothing

        End Select

    End Sub

    ''' <summary>
    ''' Same as AddLine1WithValue, but it writes to the second panel.
    ''' </summary>
    Public Sub AddLine2WithValue(ByVal strCol1 As String, ByVal szCurrSymbol As String, ByVal iQty As Integer, ByVal dValue As Double, ByVal bOutPutValue As Boolean, ByVal eEnumLineType As eLineType)

        Select Case ScreenSystem
            Case eScreenSystem.e2Line

                If bOutPutValue Then
                    Try
                        LcdPanel2.AddLineWithRightJustify(strCol1, FormatVal(dValue, szCurrSymbol))
                    Catch exc As Exception
                        ' No Code
                    End Try

                Else
                    Try
                        LcdPanel2.AddLineWithRightJustify(strCol1, String.Empty)
                    Catch exc As Exception
                        ' No Code
                    End Try

                End If

            Case eScreenSystem.eJournal
                ' Do nothing

        End Select

    End Sub

    Public Sub ClearImages()
        UpSellView1.ClearFiles()
    End Sub

    Public Sub AddFile(ByVal objFileItem As cFileItem)
        UpSellView1.AddFile(objFileItem)
    End Sub

    ''' <summary>
    ''' Delegates to the journal's shared formatter so both layouts show values alike. Note that the
    ''' formatter takes the symbol first and the value second.
    ''' </summary>
    Private Function FormatVal(ByVal dValue As Double, ByVal szCurrencySymbol As String) As String
        ' The journal formats values the same way.
        Return CustomJournal.FormatVal(szCurrencySymbol, dValue)
    End Function

    Public Property PictureDelay() As Integer
        Get
            Return UpSellView1.PictureDelay
        End Get

        Set(ByVal value As Integer)
            UpSellView1.PictureDelay = value
        End Set
    End Property

    ''' <summary>
    ''' The setter re-lays out only on change. In the two-line layout on a large screen,
    ''' SizeControls then resets the height to 45.
    ''' </summary>
    Public Property LCDPanelHeight() As Integer
        Get
            Return m_iLCDPanelHeight
        End Get

        Set(ByVal value As Integer)

            If m_iLCDPanelHeight <> value Then
                m_iLCDPanelHeight = value
                SizeControls()
            End If

        End Set

    End Property

    ''' <summary>
    ''' The upsell view is visible in both layouts, while the journal and the text panels exclude
    ''' each other. In the journal layout SizeControls may hide the journal again when the clerk is
    ''' off.
    ''' </summary>
    Private Sub ShowHideControls()
        ' Show / hide controls svepending on the screen system used.

        Select Case ScreenSystem
            Case eScreenSystem.e2Line
                CustomJournal1.Visible = False
                LcdPanel1.Visible = True
                LcdPanel2.Visible = True
                UpSellView1.Visible = True

            Case eScreenSystem.eJournal
                CustomJournal1.Visible = True
                LcdPanel1.Visible = False
                LcdPanel2.Visible = False
                UpSellView1.Visible = True

        End Select

    End Sub

    Public ReadOnly Property PictureSize() As System.Drawing.Size
        ' Returns the size of the picture control we are using to display.

        Get
            Return UpSellView1.Size
        End Get

    End Property

    ''' <summary>
    ''' Positions every child control from the form's current size for the active layout. Load,
    ''' SizeChanged and each setting change that affects layout call it.
    ''' </summary>
    Private Sub SizeControls()

        Select Case ScreenSystem
            Case eScreenSystem.e2Line

                If m_objScreen IsNot Nothing Then

                    ' Example: on a 1280x1024 screen each panel becomes 45 pixels tall; on 800x600
                    ' the current height is kept.
                    If m_objScreen.Bounds.Width >= 1024 Then

                        If m_objScreen.Bounds.Height >= 768 Then
                            ' Increase the size of the lcd panel.
                            m_iLCDPanelHeight = 45
                        End If

                    End If

                End If

                ' Size controls
                Dim iPadding As Integer = 4
                ' The panels stack at the top at full width, the second directly under the first.
                LcdPanel1.Left = 0
                LcdPanel2.Left = 0
                LcdPanel1.Height = m_iLCDPanelHeight
                LcdPanel2.Height = m_iLCDPanelHeight
                LcdPanel1.Top = 0
                LcdPanel2.Top = LcdPanel1.Top + LcdPanel1.Height
                LcdPanel1.Width = Me.Width
                LcdPanel2.Width = Me.Width

                ' The upsell view fills the rest with a 4-pixel gap above and below. Example: form
                ' height 600 with 45-pixel panels gives Top 94 and Height 600-8-90=502.
                UpSellView1.Top = LcdPanel2.Top + LcdPanel2.Height + iPadding
                UpSellView1.Left = 0
                UpSellView1.Width = Me.Width
                UpSellView1.Height = Me.Height - (iPadding * 2) - (LcdPanel1.Height + LcdPanel2.Height)

                ' Called after the widths are set, so the panels work out their column count from
                ' the new width.
                LcdPanel1.AutoCalcCols()
                LcdPanel2.AutoCalcCols()

            Case eScreenSystem.eJournal
                ' Size screen
                Dim szMaxItemDesc As String = "999 123456789012345678901234567890 £999.999"

                Dim objSize As System.Drawing.SizeF = CustomJournal1.getCharSize(szMaxItemDesc)

                ' With the clerk on, the journal fills the left edge at full height and the upsell
                ' view is scaled into the space to its right.
                If m_bClerkOn Then

                    CustomJournal1.Visible = True
                    CustomJournal1.Width = CInt(objSize.Width)
                    CustomJournal1.Left = 0
                    CustomJournal1.Top = 0
                    CustomJournal1.Height = Me.ClientRectangle.Height
                    CustomJournal1.ShowScrollKeys = False
                    ' Alpha 200 makes the journal background partly transparent white.
                    CustomJournal1.BackColor = Color.FromArgb(200, 255, 255, 255)

                    ' The free area starts 4 pixels right of the journal and 2 pixels down,
                    ' leaving a 4-pixel margin in total on each axis.
                    Dim objMaxWritableArea As Rectangle = New Rectangle(CustomJournal1.Width + 4, 2, Me.Width - CustomJournal1.Width - 8, Me.Height - 4)
                    Dim objControlsArea As New Rectangle(0, 0, Me.Width, Me.Height)

                    ' Work out percentage change between maxwritable area and the control area
                    Dim iWidthToUse As Integer
                    Dim iHeightToUse As Integer
                    ' The smaller ratio scales the whole form so that it fits inside the free area
                    ' while keeping the form's aspect ratio. Example: form 1024x768 with a
                    ' 300-wide journal gives a 720x764 free area. The ratios are 0.703 and 0.995,
                    ' so the view is 720x540.
                    Dim dWidthPercent As Double = objMaxWritableArea.Width / objControlsArea.Width
                    Dim dHeightPercent As Double = objMaxWritableArea.Height / objControlsArea.Height

                    If dWidthPercent < dHeightPercent Then
                        iWidthToUse = CInt(objControlsArea.Width * dWidthPercent)
                        iHeightToUse = CInt(objControlsArea.Height * dWidthPercent)

                    Else
                        iWidthToUse = CInt(objControlsArea.Width * dHeightPercent)
                        iHeightToUse = CInt(objControlsArea.Height * dHeightPercent)

                    End If

                    ' Calculate the space left over
                    Dim iLeftOverWidth As Integer = objMaxWritableArea.Width - iWidthToUse
                    ' Leftover space is halved to centre the view, then 2 is added. In the
                    ' example, height 224 becomes 112+2=114 for Top, and width 0 gives Left
                    ' 300+2=302. A leftover of 1 is not halved.
                    Dim iLeftOverHeight As Integer = objMaxWritableArea.Height - iHeightToUse

                    If iLeftOverWidth >= 2 Then
                        iLeftOverWidth = CInt(iLeftOverWidth / 2)
                    End If

                    If iLeftOverHeight >= 2 Then
                        iLeftOverHeight = CInt(iLeftOverHeight / 2)
                    End If

                    iLeftOverWidth += 2
                    iLeftOverHeight += 2

                    ' Set the positions
                    UpSellView1.Top = iLeftOverHeight
                    UpSellView1.Left = CustomJournal1.Width + iLeftOverWidth
                    UpSellView1.Width = iWidthToUse
                    UpSellView1.Height = iHeightToUse
                    ' setSize is called after the bounds are final so the upsell view can arrange
                    ' its contents to fit them.
                    UpSellView1.setSize()

                Else
                    ' With the clerk off, the journal is hidden even in the journal layout, and
                    ' the upsell view fills the form.
                    CustomJournal1.Visible = False
                    UpSellView1.Top = 0
                    UpSellView1.Left = 0
                    UpSellView1.Width = Me.Width
                    UpSellView1.Height = Me.Height
                    UpSellView1.setSize()

                End If

        End Select

    End Sub

    Public Sub AddUpSellPlu(ByVal lPluNo As Long, ByVal szImageFile As String, ByVal szPluDesc As String, ByVal dPluPrice As Double, ByVal szPluNotes As String)
        ' Passes along the image path given to the constructor, which stays empty when the default
        ' constructor was used.
        UpSellView1.AddUpSellPlu(m_szImagePath, lPluNo, szImageFile, szPluDesc, dPluPrice, szPluNotes)
    End Sub

    Public Sub DisplayUpSelling(ByVal lRulesTriggerd As Long, ByVal szDesc As String, ByVal bSubTotal As Boolean, ByVal iTitleSize As Integer, ByVal iItemsSize As Integer, ByVal iMaxToShow As Integer, ByVal iSecondsToShow As Integer)
        UpSellView1.DisplayItems(lRulesTriggerd, szDesc, bSubTotal, iTitleSize, iItemsSize, iMaxToShow, iSecondsToShow)
    End Sub

    Public Sub DisplayImage(ByVal objImage As System.Drawing.Image)
        UpSellView1.DisplayImage(objImage)
    End Sub

    Public Sub ResetDisplayImage()
        UpSellView1.ResetDisplayImage()
    End Sub

    Public Sub NewTransaction()
        ' Resets the upsell counters and records at the start of each sale; ClearUpSellRecs alone
        ' keeps the counters.
        UpSellView1.ClearCounters()
        UpSellView1.ClearUpSellRecs()
    End Sub

    Public Sub ClearUpSellRecs()
        UpSellView1.ClearUpSellRecs()
    End Sub

    Public Sub MaxRearItems(ByVal lMax As Long)
        UpSellView1.MaxItems = lMax
    End Sub

    Private Sub frmRearScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Lays out once on load; SizeChanged handles later resizes.
        SizeControls()
    End Sub

    Private Sub frmRearScreen_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    ''' <summary>
    ''' With this constructor no screen or image path is stored, so the panel height is never raised
    ''' automatically.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' As in the other constructor: the designer leaves the journal visible, which the default
        ' two-line screen does not show.
        ShowHideControls()
    End Sub

    Public Property TerminalNo() As Integer
        Get
            Return UpSellView1.TerminalNo
        End Get

        Set(ByVal value As Integer)
            UpSellView1.TerminalNo = value
        End Set

    End Property

    ''' <summary>
    ''' ShowHideControls runs before the fields are stored; it reads only ScreenSystem, so this
    ''' order is harmless.
    ''' </summary>
    Public Sub New(ByVal szImagePath As String, ByVal objScreen As System.Windows.Forms.Screen, ByVal iTerminalNo As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ShowHideControls()

        Me.m_szImagePath = szImagePath
        Me.m_objScreen = objScreen
        UpSellView1.TerminalNo = iTerminalNo
        ' The upsell view always gets 8-point regular Arial, built through cFonts.GetFont.
        UpSellView1.Font = cFonts.GetFont("Arial", 8, FontStyle.Regular)

    End Sub

    Private Sub UpSellView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpSellView1.DoubleClick

        ' The event arguments are cast to MouseEventArgs, and only a right-button double-click
        ' reacts.
        If CType(e, MouseEventArgs).Button = Windows.Forms.MouseButtons.Right Then
            ' The form is closed before OnDblRightClick is raised, so handlers run after the form
            ' has closed.
            CloseForm()
            RaiseEvent OnDblRightClick(sender, e)
        End If

    End Sub

    Public Sub CloseForm()
        ' The upsell view is shut down with False before the form closes.
        UpSellView1.ShutDown(False)
        Me.Close()
    End Sub

    Public Sub ShutDown(ByVal bAppExit As Boolean)
        ' Shuts down only the upsell view and passes the flag on; the form stays open.
        UpSellView1.ShutDown(bAppExit)
    End Sub

    ''' <summary>
    ''' Every size change re-runs the full layout for the current screen system.
    ''' </summary>
    Private Sub frmRearScreen_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' Resize controls
        SizeControls()
    End Sub

End Class
End Namespace
