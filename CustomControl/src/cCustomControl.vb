' Keeps the in-memory state of a table plan: a header per plan level with an optional background
' image, a detail record per table with its geometry, seats and overall status, and per-bill
' status records attached to each table. Bill records are created or refreshed through AddInfo,
' which keys them by file name in the table's StatusInfo collection and derives each bill's status
' from its counts and times. CheckTimes later walks those records and flags bills that have been
' idle past the given limits. ClearStatus returns a table to available. Both report changes
' through the table's m_bStatusUpdated flag.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace CustomControl
    ''' <summary>
    ''' Header for one plan level. It holds the description, the background image file name and the
    ''' Image loaded from that file, which this object owns and disposes.
    ''' </summary>
    Public Class cTablePlanHeadRec
        Public m_Level As Long

        ''' <summary>
        ''' Starts empty. A Nothing assigned through the setter is turned back into String.Empty the
        ''' next time the getter runs.
        ''' </summary>
        Private m_szBackImage As String = String.Empty
        Private m_szDescription As String = String.Empty
        Public m_ScreenWidth As Integer       'This should be used when the table num code is run on a different screen size 
        Public m_ScreenHeight As Integer
        Public m_bIgnoreTableReservations As Boolean
        ''' <summary>
        ''' Set only by InitImage and released by ClearImage. Nothing means no image is loaded.
        ''' </summary>
        Private m_objImage As Image = Nothing

        ''' <summary>
        ''' The getter writes String.Empty back into the field when it finds Nothing, so the field
        ''' is not null after the first read.
        ''' </summary>
        Public Property Description As String
            Get
                If m_szDescription Is Nothing Then
                    m_szDescription = String.Empty
                End If
                Return m_szDescription
            End Get
            Set(value As String)
                m_szDescription = value
            End Set
        End Property

        Public Property BackImage As String
            Get
                If m_szBackImage Is Nothing Then
                    m_szBackImage = String.Empty
                End If
                Return m_szBackImage
            End Get
            Set(value As String)
                m_szBackImage = value
            End Set
        End Property

        ''' <summary>
        ''' Disposes the loaded image and forgets it. Any error from Dispose is swallowed, so the
        ''' field is always Nothing afterwards and a second call does nothing.
        ''' </summary>
        Public Sub ClearImage()
            If Not m_objImage Is Nothing Then
                Try
                    m_objImage.Dispose()
                Catch ex As Exception
                End Try
                m_objImage = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns the owned instance itself. A caller that keeps it will hold a disposed image
        ''' after the next ClearImage or InitImage.
        ''' </summary>
        Public ReadOnly Property Image As Image
            Get
                Return m_objImage
            End Get
        End Property

        ''' <summary>
        ''' Always clears any previous image first, so a failed load leaves Image as Nothing rather
        ''' than the old picture.
        ''' </summary>
        Public Function InitImage(ByVal szImageFolder As String) As Boolean
            ClearImage()
            ' An empty BackImage means no background is configured. That counts as success (True)
            ' with Image left Nothing.
            If BackImage.Length > 0 Then
                ' The folder and file name are joined by plain concatenation, so szImageFolder
                ' must already end with a path separator; "C:\Plans" and "a.png" would give
                ' "C:\Plansa.png". The result is False only when the cache returns Nothing.
                m_objImage = cImageCache.ImageFromFile(szImageFolder & BackImage, False)
                If Not m_objImage Is Nothing Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End Function

    End Class

    ''' <summary>
    ''' Status of one bill (keyed by file name) sitting on a table. AddInfo fills it from the
    ''' caller's values and sets m_eBillStatus from them, and CheckTimes sets m_bInactive.
    ''' </summary>
    Public Class cTablePlanStatusInfo
        Private m_szFileName As String                 ' FileName
        Public m_dSubTotal As Double                  'Running sub total so Waiters can see bill values.
        Public m_dtTimeBillPrinted As Date
        Public m_dtTimeLastStored As Date              'Date info last updated
        Private m_szCurrencySymbol As String          'Currency symbol for the system
        Private m_szTrackOwner As String
        Public m_dtTimeOpened As Date
        Public m_iOnEcr As Integer
        Public m_lBillNo As Long                       'Bill No
        Public m_lCovers As Long
        Public m_lTableNo As Long                     ' Table No
        ''' <summary>
        ''' Derived by AddInfo from m_iOnEcr, m_lItemCount and m_dtTimeBillPrinted, not taken
        ''' directly from the caller.
        ''' </summary>
        Public m_eBillStatus As TablePlanDetRec.TableStatus
        Public m_bInactive As Boolean
        Public m_BillSquare_x As Integer
        Public m_BillSquare_y As Integer
        Public m_BillSquare_Width As Integer
        Public m_BillSquare_Height As Integer
        Public m_lClerkLastUsed As Long
        Public m_lItemCount As Long
        ''' <summary>
        ''' Read as consecutive two-character hexadecimal seat numbers by UsesSeat and
        ''' LinkedToSeats.
        ''' </summary>
        Public m_szSeatKeys As String
        Public m_szTrackDesc As String
        Public m_bIsLocal As Boolean
        Public m_bIsEngineer As Boolean
        Public m_bIsTraining As Boolean
        Public m_iCourseStatus As Integer
        Private m_szCourseStatusDescription As String = String.Empty
        Public m_lCourseBreakColour As Long
        Private m_szReservationTableRef As String
        Private m_szResBookingRef As String
        Private m_szResCheckID As String

        ''' <summary>
        ''' This and the string properties below return String.Empty for a Nothing field without
        ''' storing it, so callers can use .Length safely while the field itself may stay Nothing.
        ''' </summary>
        Public Property CourseStatusDescription As String
            Get
                If m_szCourseStatusDescription Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCourseStatusDescription
                End If
            End Get
            Set(value As String)
                m_szCourseStatusDescription = value
            End Set
        End Property

        Public Property TrackOwner As String
            Get
                If m_szTrackOwner Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szTrackOwner
                End If
            End Get
            Set(value As String)
                m_szTrackOwner = value
            End Set
        End Property

        Public Property CurrencySymbol As String
            Get
                If m_szCurrencySymbol Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCurrencySymbol
                End If
            End Get
            Set(value As String)
                m_szCurrencySymbol = value
            End Set
        End Property

        Public Property ResBookingRef As String
            Get
                If m_szResBookingRef Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szResBookingRef
                End If
            End Get
            Set(value As String)
                m_szResBookingRef = value
            End Set
        End Property

        Public Property ResCheckID As String
            Get
                If m_szResCheckID Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szResCheckID
                End If
            End Get
            Set(value As String)
                m_szResCheckID = value
            End Set
        End Property

        Public Property ReservationTableRef As String
            Get
                If m_szReservationTableRef Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szReservationTableRef
                End If
            End Get
            Set(value As String)
                m_szReservationTableRef = value
            End Set
        End Property

        Public Property FileName As String
            Get
                If m_szFileName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szFileName
                End If
            End Get
            Set(value As String)
                m_szFileName = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the print time as "HH:mm" with both parts zero-padded, e.g. 9:05 becomes "09:05".
        ''' </summary>
        Public ReadOnly Property FormattedBillPrintedTime As String
            Get
                ' An unset Date is year 1, so the year test treats any date up to 1900 as "not
                ' printed" and returns an empty string.
                If m_dtTimeBillPrinted.Year > 1900 Then
                    Return m_dtTimeBillPrinted.Hour.ToString.PadLeft(2, "0"c) & ":" & m_dtTimeBillPrinted.Minute.ToString.PadLeft(2, "0"c)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Whole minutes elapsed since the bill was printed, as text, or an empty string when it
        ''' was not printed.
        ''' </summary>
        Public ReadOnly Property FormattedBillPrintedTimeMinutes As String
            Get
                If m_dtTimeBillPrinted.Year > 1900 Then
                    Dim mins As Integer = 0

                    Dim tim As TimeSpan
                    ' Uses local Now, so m_dtTimeBillPrinted is expected to be in local time as
                    ' well.
                    tim = Now - m_dtTimeBillPrinted
                    ' Floors to whole minutes, but only once more than one minute has passed. 90
                    ' seconds gives 1.5, so "1"; 45 seconds leaves mins at 0.
                    If tim.TotalMinutes > 1 Then mins = CInt(Math.Floor(tim.TotalMinutes))
                    ' The integer 0 is converted implicitly to the string "0", so a bill printed
                    ' under a minute ago reads "0", not an empty string.
                    If mins = 0 Then Return 0
                    Return mins.ToString
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Maps the status to display text. Any value outside the six enum members gives an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property BillStatusDesc As String
            Get
                Select Case m_eBillStatus
                    Case TablePlanDetRec.TableStatus.eAvailable
                        Return "Available"
                    Case TablePlanDetRec.TableStatus.eBillPrinted
                        Return "Printed"
                    Case TablePlanDetRec.TableStatus.eInUseByAnotherClerk
                        Return "In Use"
                    Case TablePlanDetRec.TableStatus.eSeated
                        Return "Seated"
                    Case TablePlanDetRec.TableStatus.eSeatedWithItems
                        Return "Seated With Items"
                    Case TablePlanDetRec.TableStatus.eOnHold
                        Return "On Hold"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' True when m_szSeatKeys holds at least two characters, which is one full hex pair in
        ''' UsesSeat's format.
        ''' </summary>
        Public Function LinkedToSeats() As Boolean
            If m_szSeatKeys Is Nothing Then
                LinkedToSeats = False
            Else
                If m_szSeatKeys.Length > 1 Then
                    LinkedToSeats = True
                Else
                    LinkedToSeats = False
                End If
            End If
        End Function

        ''' <summary>
        ''' Walks m_szSeatKeys two characters at a time, reads each pair as hex and compares it with
        ''' iSeatNo. For "0A0C", the pair "0A" is 10 and "0C" is 12, so UsesSeat(12) is True and
        ''' UsesSeat(11) is False.
        ''' </summary>
        Public Function UsesSeat(ByVal iSeatNo As Integer) As Boolean
            Dim iCtr As Integer
            Dim szBuffer As String = String.Empty

            If m_szSeatKeys Is Nothing Then Return False
            ' Mid$ is 1-based, so the loop runs from 1 to Length. A trailing odd character never
            ' completes a pair and is ignored.
            For iCtr = 1 To m_szSeatKeys.Length
                szBuffer = szBuffer & Mid$(m_szSeatKeys, iCtr, 1)
                If szBuffer.Length = 2 Then
                    ' The "&H" prefix makes CInt parse the pair as hexadecimal. A pair that is not
                    ' valid hex makes CInt throw an exception rather than return False.
                    If CInt("&H" & szBuffer) = iSeatNo Then Return True
                    szBuffer = String.Empty
                End If
            Next iCtr
            Return False
        End Function

    End Class

    ''' <summary>
    ''' One table (or seat, when m_bIsSeat is set) on the plan. It holds its drawing rectangle and
    ''' shape, seat counts, joining, the overall status and the StatusInfo collection of bill
    ''' records.
    ''' </summary>
    Public Class TablePlanDetRec

        ''' <summary>
        ''' Members take the implicit values 0 to 5 in declaration order, so eAvailable is 0 and is
        ''' also the default of m_TableStatus. Reordering them changes any stored numeric value.
        ''' </summary>
        Public Enum TableStatus
            eAvailable
            eSeated
            eInUseByAnotherClerk
            eBillPrinted
            eOnHold
            eSeatedWithItems
        End Enum

        ''' <summary>
        ''' Explicit values 0, 1 and 2, so these numbers stay fixed even if the members are
        ''' reordered.
        ''' </summary>
        Public Enum TableType
            eRectangle = 0
            eCircle = 1
            eDiamond = 2
        End Enum

        ''' <summary>
        ''' Top-left corner used by getRect. getRect takes the size from m_lWidth and m_lHeight, not
        ''' from m_X2/m_Y2.
        ''' </summary>
        Public m_X1 As Integer
        Public m_Y1 As Integer
        Public m_X2 As Integer
        Public m_Y2 As Integer
        Public m_lHeight As Integer
        Public m_lWidth As Integer
        Public m_TblType As TableType
        Public m_bAutoSizeTable As Boolean
        Public m_bTableDisabled As Boolean
        Public m_lNewTableNo As Long
        Private m_szCaption As String = String.Empty
        Public m_lTableNo As Long
        Public m_TableStatus As TableStatus
        ''' <summary>
        ''' Exposed through Hilight. Starts False, so a new table is drawn without highlight.
        ''' </summary>
        Public m_bHiLight As Boolean = False
        Public m_bInactive As Boolean
        Public m_iSeatsAccross As Integer
        Public m_iSeatsDown As Integer
        Public m_lLevelNo As Integer
        Public m_lTemp As Integer
        Private m_szCustomer As String
        Public m_lCovers As Long
        ''' <summary>
        ''' A value above zero points this table at another table number. Zero or a negative value
        ''' means not joined (see JoinedTableNo).
        ''' </summary>
        Public m_lJoinedToTableNo As Long
        Public m_OriginalX1 As Integer
        Public m_OriginalY1 As Integer
        Public m_OriginalX2 As Integer
        Public m_OriginalY2 As Integer
        ''' <summary>
        ''' Bill status records keyed by file name. The StatusInfo setter can replace it with
        ''' Nothing, which CheckTimes and ClearStatus guard against.
        ''' </summary>
        Private m_CollStatusInfo As New Collection
        Public m_bIsSeat As Boolean
        Public m_iSeatNo As Integer
        Public m_bInTransferMode As Boolean
        Public m_bStatusUpdated As Boolean
        Private m_objRect As Rectangle
        Private m_szResTableRef As String
        Private m_szDeliveryCode As String
        Private m_szDeliveryLocation As String

        Public Property DeliveryCode As String
            Get
                If m_szDeliveryCode Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szDeliveryCode
                End If
            End Get
            Set(value As String)
                m_szDeliveryCode = value
            End Set
        End Property

        Public Property DeliveryLocation As String
            Get
                If m_szDeliveryLocation Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szDeliveryLocation
                End If
            End Get
            Set(value As String)
                m_szDeliveryLocation = value
            End Set
        End Property

        Public Property CustomerName() As String
            Get
                If m_szCustomer Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCustomer
                End If
            End Get
            Set(ByVal Value As String)
                m_szCustomer = Value
            End Set
        End Property

        ''' <summary>
        ''' The table whose bills this one shares: for table 5 with m_lJoinedToTableNo = 3 it
        ''' returns 3, and with 0 it returns 5.
        ''' </summary>
        Public ReadOnly Property JoinedTableNo As Long
            Get
                If m_lJoinedToTableNo > 0 Then
                    Return m_lJoinedToTableNo
                Else
                    Return m_lTableNo
                End If
            End Get
        End Property

        ''' <summary>
        ''' Falls back to the table number as text when no reference is set or it is empty, so table
        ''' 12 with no reference yields "12".
        ''' </summary>
        Public Property ResTableRef As String
            Get
                If m_szResTableRef Is Nothing Then
                    Return m_lTableNo.ToString
                Else
                    If m_szResTableRef.Length > 0 Then
                        Return m_szResTableRef
                    Else
                        Return m_lTableNo.ToString
                    End If
                End If
            End Get
            Set(value As String)
                m_szResTableRef = value
            End Set
        End Property

        Public Property Caption As String
            Get
                If Not m_szCaption Is Nothing Then
                    Return m_szCaption
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                m_szCaption = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the live collection itself, so adding or removing through it changes this
        ''' table's records directly.
        ''' </summary>
        Public Property StatusInfo As Collection
            Get
                Return m_CollStatusInfo
            End Get
            Set(value As Collection)
                m_CollStatusInfo = value
            End Set
        End Property

        ''' <summary>
        ''' Refreshes inactivity flags from elapsed times. Both limits are in minutes, and a limit
        ''' of zero or less disables the check for its statuses.
        ''' </summary>
        Public Sub CheckTimes(ByVal ibillInactivityMins As Integer, ByVal iInactivityMainTimeout As Integer)
            Dim InfoRec As cTablePlanStatusInfo
            Dim tSpan As TimeSpan
            Dim bAnyInactive As Boolean = False

            'Check that the table status is still valid (i.e. not already paid). Change status to available if not.

            If (Not (StatusInfo Is Nothing)) Then
                ' An empty status collection means no open bills remain. The table drops to
                ' available unless it is on hold, and m_bStatusUpdated is raised only if the
                ' status actually changed.
                If StatusInfo.Count = 0 Then
                    If Me.m_TableStatus <> TablePlanDetRec.TableStatus.eOnHold Then
                        If Me.m_TableStatus <> TablePlanDetRec.TableStatus.eAvailable Then
                            Me.m_TableStatus = TablePlanDetRec.TableStatus.eAvailable
                            m_bStatusUpdated = True
                        End If
                    End If
                End If
            End If

            ' A VB Collection holds Object, so For Each casts each item to cTablePlanStatusInfo.
            ' An item of another type would throw here.
            If Not (StatusInfo Is Nothing) Then
                For Each InfoRec In StatusInfo
                    If Not (InfoRec Is Nothing) Then
                        ' Each record starts the pass as active and is marked inactive again only
                        ' if its timer check below finds it idle.
                        InfoRec.m_bInactive = False
                        ' When both limits are zero or less the timer checks are skipped entirely,
                        ' so every record ends up not inactive while the table-level flag keeps
                        ' its current value.
                        If ibillInactivityMins + iInactivityMainTimeout > 0 Then
                            Select Case InfoRec.m_eBillStatus
                                ' Seated bills are timed from the last store time against the main
                                ' timeout. With a 30-minute limit, a bill last stored 45 minutes
                                ' ago is flagged and one stored 20 minutes ago is cleared.
                                Case TablePlanDetRec.TableStatus.eSeated

                                    If iInactivityMainTimeout > 0 Then
                                        tSpan = Now - InfoRec.m_dtTimeLastStored
                                        If tSpan.TotalMinutes > iInactivityMainTimeout Then
                                            ' The table-level flag is reassigned for each record,
                                            ' and is set again below while any record checked so
                                            ' far is inactive.
                                            If Inactive = False Then
                                                Inactive = True
                                                m_bStatusUpdated = True
                                            End If
                                            If InfoRec.m_bInactive = False Then
                                                InfoRec.m_bInactive = True
                                                m_bStatusUpdated = True
                                            End If
                                        Else
                                            If Inactive = True Then
                                                Inactive = False
                                                m_bStatusUpdated = True
                                            End If
                                            If InfoRec.m_bInactive = True Then
                                                InfoRec.m_bInactive = False
                                                m_bStatusUpdated = True
                                            End If
                                        End If
                                    End If

                                Case TablePlanDetRec.TableStatus.eSeatedWithItems

                                    If iInactivityMainTimeout > 0 Then
                                        tSpan = Now - InfoRec.m_dtTimeLastStored
                                        If tSpan.TotalMinutes > iInactivityMainTimeout Then
                                            If Inactive = False Then
                                                Inactive = True
                                                m_bStatusUpdated = True
                                            End If
                                            If InfoRec.m_bInactive = False Then
                                                InfoRec.m_bInactive = True
                                                m_bStatusUpdated = True
                                            End If
                                        Else
                                            If Inactive = True Then
                                                Inactive = False
                                                m_bStatusUpdated = True
                                            End If
                                            If InfoRec.m_bInactive = True Then
                                                InfoRec.m_bInactive = False
                                                m_bStatusUpdated = True
                                            End If
                                        End If
                                    End If

                                ' Printed bills are timed from the print time against the bill
                                ' limit instead of the main timeout. The main timeout plays no
                                ' part for this status.
                                Case TablePlanDetRec.TableStatus.eBillPrinted
                                    If ibillInactivityMins > 0 Then
                                        tSpan = Now - InfoRec.m_dtTimeBillPrinted
                                        If tSpan.TotalMinutes > ibillInactivityMins Then
                                            If Inactive = False Then
                                                Inactive = True
                                                m_bStatusUpdated = True
                                            End If
                                            If InfoRec.m_bInactive = False Then
                                                InfoRec.m_bInactive = True
                                                m_bStatusUpdated = True
                                            End If
                                        Else
                                            If Inactive = True Then
                                                Inactive = False
                                                m_bStatusUpdated = True
                                            End If
                                            If InfoRec.m_bInactive = True Then
                                                InfoRec.m_bInactive = False
                                                m_bStatusUpdated = True
                                            End If
                                        End If
                                    End If

                                ' Available, in-use and on-hold bills are never timed, and they
                                ' clear both the table flag and their own flag.
                                Case Else
                                    If Inactive = True Then
                                        Inactive = False
                                        m_bStatusUpdated = True
                                    End If

                                    If InfoRec.m_bInactive = True Then
                                        InfoRec.m_bInactive = False
                                        m_bStatusUpdated = True
                                    End If
                            End Select
                        End If

                        ' bAnyInactive only ever goes from False to True, so once one record is
                        ' idle the table is forced inactive for every later record, even if the
                        ' later ones are within their limits.
                        If InfoRec.m_bInactive Then bAnyInactive = True
                        If bAnyInactive Then Inactive = True
                        ' m_bStatusUpdated is raised whenever the table is inactive after a
                        ' record, not only when its state changed during this pass.
                        If Inactive = True Then m_bStatusUpdated = True

                    End If

                Next
            End If

        End Sub

        ''' <summary>
        ''' Rebuilds the cached Rectangle from the current X1/Y1 and size on every read. Rectangle
        ''' is a structure, so callers get a copy.
        ''' </summary>
        Public ReadOnly Property getRect() As Rectangle
            Get
                m_objRect.X = m_X1
                m_objRect.Y = m_Y1
                m_objRect.Width = m_lWidth
                m_objRect.Height = m_lHeight
                Return m_objRect
            End Get
        End Property

        Public Property InTransferMode() As Boolean
            Get
                Return m_bInTransferMode
            End Get
            Set(ByVal value As Boolean)
                m_bInTransferMode = value
            End Set
        End Property

        ''' <summary>
        ''' True when any bill record has a status other than available. An empty collection gives
        ''' False.
        ''' </summary>
        Public ReadOnly Property IsSeated() As Boolean
            Get
                Dim itm As cTablePlanStatusInfo
                For Each itm In StatusInfo
                    If itm.m_eBillStatus <> TablePlanDetRec.TableStatus.eAvailable Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Resets status, customer name, covers and bill records. Returns True only if at least one
        ''' of them was not already clear.
        ''' </summary>
        Public Function ClearStatus() As Boolean

            Dim bChanged As Boolean = False

            If m_TableStatus <> TablePlanDetRec.TableStatus.eAvailable Then
                m_TableStatus = TablePlanDetRec.TableStatus.eAvailable
                bChanged = True
            End If

            If CustomerName.Length > 0 Then
                CustomerName = String.Empty
                bChanged = True
            End If

            If Not (m_lCovers = 0) Then
                m_lCovers = 0
                bChanged = True
            End If

            If Not (StatusInfo Is Nothing) Then
                Try
                    If (StatusInfo.Count) > 0 Then
                        StatusInfo.Clear()
                        bChanged = True
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Overwrites rather than ORs the flag, so calling this on an already-clear table also
            ' clears any pending m_bStatusUpdated set earlier.
            m_bStatusUpdated = bChanged
            Return bChanged

        End Function

        ''' <summary>
        ''' True when any bill record is marked in use on another terminal (m_iOnEcr &gt; 0 in
        ''' AddInfo).
        ''' </summary>
        Public ReadOnly Property IsOpen() As Boolean
            Get
                Dim itm As cTablePlanStatusInfo
                For Each itm In StatusInfo
                    If itm.m_eBillStatus = TablePlanDetRec.TableStatus.eInUseByAnotherClerk Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Seats are counted as across plus down, matching TotalSeats. A table with 3 across and 2
        ''' down reports 5.
        ''' </summary>
        Public ReadOnly Property HasSeats() As Boolean
            Get
                If m_iSeatsAccross + m_iSeatsDown > 0 Then Return True
                Return False
            End Get
        End Property

        Public ReadOnly Property TotalSeats() As Integer
            Get
                Return m_iSeatsAccross + m_iSeatsDown
            End Get
        End Property

        ''' <summary>
        ''' Looks a record up by the same collection key AddInfo uses. It returns Nothing instead of
        ''' throwing when the key is absent.
        ''' </summary>
        Public Function GetInfo(ByVal szTransGUID As String) As cTablePlanStatusInfo
            If StatusInfo.Contains(szTransGUID) Then Return StatusInfo.Item(szTransGUID) Else Return Nothing
        End Function

        ''' <summary>
        ''' Adds a bill record under szFileName, or updates the existing one in place. All fields
        ''' are overwritten, and the status is recomputed from the new values.
        ''' </summary>
        Public Function AddInfo(ByVal bIsLocal As Boolean, ByVal szFileName As String, ByVal dSubTotal As Double, ByVal dtTimeBillPrinted As Date, ByVal dtTimeLastStored As Date, ByVal dtTimeOpened As Date, ByVal iOnEcr As Integer, ByVal lBillNo As Long, ByVal lCovers As Long, ByVal lTableNo As Long, ByVal lClerkLastUsed As Long, ByVal lItemCount As Long, ByVal szSeatKeys As String, ByVal szTrackDesc As String, ByVal bEngineer As Boolean, ByVal bTraining As Boolean, ByVal iCourseStatus As Integer, ByVal lCourseBreakColour As Long, ByVal szReservationTableRef As String, szTrackOwner As String, ByVal szCourseStatusDescription As String, ByVal szCurrencySymbol As String, ByVal szResBookingRef As String, ByVal szResCheckID As String) As cTablePlanStatusInfo

            ' A missing or empty file name cannot serve as a key, so nothing is added and Nothing
            ' is returned.
            If szFileName Is Nothing Then Return Nothing
            If szFileName.Length = 0 Then Return Nothing

            Dim Rec As cTablePlanStatusInfo = Nothing
            Dim bAdd As Boolean = False

            ' If the lookup itself throws, Rec stays Nothing, the update below is skipped and the
            ' function returns Nothing.
            Try
                If StatusInfo.Contains(szFileName) Then
                    Rec = StatusInfo.Item(szFileName)
                Else
                    Rec = New cTablePlanStatusInfo()
                    bAdd = True
                End If
            Catch ex As Exception
                Exit Try
            End Try

            ' Black and zero are treated as the same "no colour" value, so a black course-break
            ' colour is stored as 0.
            If Not lCourseBreakColour = 0 Then
                If lCourseBreakColour = System.Drawing.Color.Black.ToArgb Then
                    lCourseBreakColour = 0
                End If
            End If

            If Not (Rec Is Nothing) Then
                Rec.FileName = szFileName
                Rec.m_dSubTotal = dSubTotal
                Rec.m_dtTimeBillPrinted = dtTimeBillPrinted
                Rec.m_dtTimeLastStored = dtTimeLastStored
                Rec.m_dtTimeOpened = dtTimeOpened
                Rec.m_iOnEcr = iOnEcr
                Rec.m_lBillNo = lBillNo
                Rec.m_lCovers = lCovers
                Rec.m_lTableNo = lTableNo
                Rec.TrackOwner = szTrackOwner
                Rec.CurrencySymbol = szCurrencySymbol
                Rec.ReservationTableRef = szReservationTableRef
                Rec.m_lClerkLastUsed = lClerkLastUsed
                Rec.m_lItemCount = lItemCount
                Rec.m_szSeatKeys = szSeatKeys
                Rec.m_szTrackDesc = szTrackDesc
                ' The status is derived, not passed in. Example: iOnEcr 0 and lItemCount 3 with an
                ' unset print date gives eSeatedWithItems, and a print date in 2015 changes it to
                ' eBillPrinted.
                Rec.m_eBillStatus = TablePlanDetRec.TableStatus.eAvailable
                Rec.m_bIsLocal = bIsLocal
                Rec.m_bIsEngineer = bEngineer
                Rec.m_bIsTraining = bTraining
                Rec.m_iCourseStatus = iCourseStatus
                Rec.CourseStatusDescription = szCourseStatusDescription
                Rec.m_lCourseBreakColour = lCourseBreakColour
                Rec.ResBookingRef = szResBookingRef
                Rec.ResCheckID = szResCheckID

                ' An open terminal takes precedence over item count. Zero or fewer items means
                ' seated, and one or more means seated with items.
                If Rec.m_iOnEcr > 0 Then
                    Rec.m_eBillStatus = TablePlanDetRec.TableStatus.eInUseByAnotherClerk

                Else
                    If Rec.m_lItemCount < 1 Then
                        Rec.m_eBillStatus = TablePlanDetRec.TableStatus.eSeated
                    Else
                        Rec.m_eBillStatus = TablePlanDetRec.TableStatus.eSeatedWithItems
                    End If
                End If

                ' A print date overrides every earlier result, including in use. The test here is
                ' year above 2000, while the formatting properties test above 1900.
                If Rec.m_dtTimeBillPrinted.Year > 2000 Then Rec.m_eBillStatus = TablePlanDetRec.TableStatus.eBillPrinted

                ' Only new records are added. An update already changed the instance held by the
                ' collection, and an Add failure is swallowed while the record is still returned.
                If bAdd Then
                    Try
                        StatusInfo.Add(Rec, szFileName)
                    Catch ex As Exception

                    End Try
                End If

            End If

            Return Rec
        End Function

        ''' <summary>
        ''' Table-level idle flag, backed by m_bInactive and maintained by CheckTimes from its bill
        ''' records.
        ''' </summary>
        Public Property Inactive() As Boolean
            Get
                Return m_bInactive
            End Get
            Set(ByVal value As Boolean)
                m_bInactive = value
            End Set
        End Property


        Public Property Hilight() As Boolean
            Get
                Return m_bHiLight
            End Get
            Set(ByVal value As Boolean)
                m_bHiLight = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
