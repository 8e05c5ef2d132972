Namespace CustomControl

''' <summary>
''' Holds one file for showing either an image or move file.
''' </summary>
''' <remarks></remarks>
Public Class cFileItem
    ''' <summary>Holds a restriction in time</summary>
    ''' <remarks></remarks>
    Private Class cTimeRec
        ''' <summary>If view at Monday.</summary>
        Public m_Mon As Boolean
        ''' <summary>If view at Tueday.</summary>
        Public m_Tue As Boolean
        ''' <summary>If view at Wednesday.</summary>
        Public m_Wed As Boolean
        ''' <summary>If view at Thursday.</summary>
        Public m_Thr As Boolean
        ''' <summary>If view at Friday.</summary>
        Public m_Fri As Boolean
        ''' <summary>If view at Saturday.</summary>
        Public m_Sat As Boolean
        ''' <summary>If view at Sunday.</summary>
        Public m_Sun As Boolean
        ''' <summary>If the record is active.</summary>
        Public m_Enabled As Boolean
        ''' <summary>Start time on the current days as string, HHMM.</summary>
        Public m_StartTime As String
        ''' <summary>End time on the current days as string, HHMM.</summary>
        Public m_EndTime As String

        ''' <summary>Constructor for the time restriction.</summary>
        ''' <param name="bMon">If Monday</param>
        ''' <param name="bTue">If Tuesday</param>
        ''' <param name="bWed">If Wednesday</param>
        ''' <param name="bThr">If Thursday</param>
        ''' <param name="bFri">If Friday</param>
        ''' <param name="bSat">If Saturday</param>
        ''' <param name="bSun">If Sunday</param>
        ''' <param name="bEnabled">Enabled this restriction</param>
        ''' <param name="szStart">Start time on the current days, HHMM as string</param>
        ''' <param name="szEnd">End time on the current days, HHMM as string.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal bMon As Boolean, ByVal bTue As Boolean, ByVal bWed As Boolean, ByVal bThr As Boolean, ByVal bFri As Boolean, ByVal bSat As Boolean, ByVal bSun As Boolean, ByVal bEnabled As Boolean, ByVal szStart As String, ByVal szEnd As String)
            m_Mon = bMon
            m_Tue = bTue
            m_Wed = bWed
            m_Thr = bThr
            m_Fri = bFri
            m_Sat = bSat
            m_Sun = bSun
            m_Enabled = bEnabled
            m_StartTime = szStart
            m_EndTime = szEnd
        End Sub

        ''' <summary>
        ''' Property that returns true if the time and day is valid to show the image or movie.
        ''' </summary>
        ''' <value>If the current time is between the days and times.</value>
        ''' <returns>True or false.</returns>
        ''' <remarks>Determine the valid time and date.</remarks>
        Default Public ReadOnly Property TimeAndDateValid(ByVal dtTestDate As DateTime) As Boolean
            Get
                ' A disabled time record accepts every date and time.
                If Not m_Enabled Then Return True
                Dim iHH_From As Integer
                Dim iMM_From As Integer
                Dim iHH_To As Integer
                Dim iMM_To As Integer
                ' If either time string fails to parse, the record does not restrict anything and
                ' accepts any date and time.
                If GetHourMin(m_StartTime, iHH_From, iMM_From) Then
                    If GetHourMin(m_EndTime, iHH_To, iMM_To) Then
                        ' A 0000 to 0000 window means disabled. Any other equal start and end is
                        ' also rejected, so a zero-length window never matches.
                        If iHH_From = 0 And iHH_From = iHH_To And iMM_From = iMM_To Then
                            ' Disabled
                            Return False
                        ElseIf iHH_From = iHH_To And iMM_From = iMM_To Then
                            ' From To same time, not allowed
                            Return False
                        ElseIf IsValidTime(iHH_From, iMM_From, iHH_To, iMM_To, dtTestDate) Then
                            Return True
                        Else
                            ' Not valid
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Determine if the weekdays and timespan is valid.
        ''' </summary>
        ''' <param name="HH_From">Hour from</param>
        ''' <param name="MM_From">Min from</param>
        ''' <param name="HH_To">Hour to</param>
        ''' <param name="MM_To">Min to</param>
        ''' <param name="dtNowDate">Now date and time.</param>
        ''' <returns>If either today or yesterday and now it between the times.</returns>
        ''' <remarks></remarks>
        Private Function IsValidTime(ByVal HH_From As Integer, ByVal MM_From As Integer, ByVal HH_To As Integer, ByVal MM_To As Integer, ByVal dtNowDate As DateTime) As Boolean
            ' Each weekday is tried twice, and every call to GetDateFromDay starts from the test
            ' date itself. A flagged day is tested against the window it opens. Windows that began
            ' yesterday and run past midnight are found this way, e.g. Fri 2200 to 0200 matches
            ' Sat 01:00.
            Dim dtValidDayCurrent As DateTime
            Dim dtValidDayEnd As DateTime
            Dim dtFrom As DateTime
            Dim dtEnd As DateTime
            Dim bError As Boolean

            Dim bBackwards As Boolean = False
            For iDayLoop As Integer = 0 To 6
                For iNumberLoop As Integer = 1 To 2
                    ' bBackwards is False only on the very first pass, so only that pass looks
                    ' forward from the test date. Every later pass finds the most recent
                    ' occurrence on or before it.
                    dtValidDayCurrent = GetDateFromDay(dtNowDate, CType(iDayLoop, DayOfWeek), bBackwards)
                    Dim bValidDayCurrent As Boolean = False
                    bError = False

                    Select Case dtValidDayCurrent.DayOfWeek
                        Case DayOfWeek.Monday
                            If m_Mon Then
                                bValidDayCurrent = True
                            End If
                        Case DayOfWeek.Tuesday
                            If m_Tue Then
                                bValidDayCurrent = True
                            End If
                        Case DayOfWeek.Wednesday
                            If m_Wed Then
                                bValidDayCurrent = True
                            End If
                        Case DayOfWeek.Thursday
                            If m_Thr Then
                                bValidDayCurrent = True
                            End If
                        Case DayOfWeek.Friday
                            If m_Fri Then
                                bValidDayCurrent = True
                            End If
                        Case DayOfWeek.Saturday
                            If m_Sat Then
                                bValidDayCurrent = True
                            End If
                        Case DayOfWeek.Sunday
                            If m_Sun Then
                                bValidDayCurrent = True
                            End If
                    End Select
                    If bValidDayCurrent Then
                        ' Todays day is valid, test if the timespan
                        If HH_To < HH_From Then
                            dtValidDayEnd = dtValidDayCurrent.AddDays(1)
                        Else
                            dtValidDayEnd = dtValidDayCurrent
                        End If
                        ' The parser does not range-check, so an hour above 23 or a minute above
                        ' 59 throws here. bError then skips this day instead of failing the whole
                        ' check.
                        Try
                            dtFrom = New DateTime(dtValidDayCurrent.Year, dtValidDayCurrent.Month, dtValidDayCurrent.Day, HH_From, MM_From, 0)
                        Catch ex As Exception
                            bError = True
                        End Try
                        Try
                            dtEnd = New DateTime(dtValidDayEnd.Year, dtValidDayEnd.Month, dtValidDayEnd.Day, HH_To, MM_To, 0)
                        Catch ex As Exception
                            bError = True
                        End Try
                        If Not bError Then
                            ' Both ends are inclusive and seconds are fixed at 0. An end of 1700
                            ' accepts 17:00:00 but not 17:00:30.
                            If dtNowDate >= dtFrom And dtNowDate <= dtEnd Then
                                Return True
                            End If
                        End If
                    End If
                    bBackwards = True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the date of the day eDOW today by looking for the last or next day.
        ''' </summary>
        ''' <param name="dtDate">Todays date.</param>
        ''' <param name="eDOW">Day of the week to look for (Monday, Tuesday and so on).</param>
        ''' <param name="bBackwards">Backwards or next day.</param>
        ''' <returns>The date of the day looked for.</returns>
        ''' <remarks></remarks>
        Private Function GetDateFromDay(ByVal dtDate As DateTime, ByVal eDOW As DayOfWeek, ByVal bBackwards As Boolean) As DateTime
            ' The time of day is dropped so the loop steps whole days. If the test date already
            ' has the wanted weekday it is returned as is, otherwise at most 6 steps are taken.
            Dim dtUsed As DateTime = New DateTime(dtDate.Year, dtDate.Month, dtDate.Day)
            If bBackwards Then
                Do While dtUsed.DayOfWeek <> eDOW
                    dtUsed = dtUsed.AddDays(-1)
                Loop
            Else
                Do While dtUsed.DayOfWeek <> eDOW
                    dtUsed = dtUsed.AddDays(1)
                Loop
            End If
            Return dtUsed
        End Function


        ''' <summary>
        ''' Extracts the hour and minutes from a string.
        ''' </summary>
        ''' <param name="szTime">Hour and minute string, should be in format HHMM.</param>
        ''' <param name="iHour">Holds the hour on success.</param>
        ''' <param name="iMin">Holds the minutes on success.</param>
        ''' <returns>True if success.</returns>
        ''' <remarks></remarks>
        Private Function GetHourMin(ByVal szTime As String, ByRef iHour As Integer, ByRef iMin As Integer) As Boolean

            ' Nothing is treated as empty, which pads to 0000 and so reads as 00:00.
            If szTime Is Nothing Then szTime = String.Empty
            Dim i As Integer = szTime.IndexOf(":")
            If i = -1 Then
                ' missing :, is it HMM? or HHMM?
                If szTime.Length < 4 Then
                    szTime = szTime.PadLeft(4, "0"c)
                End If
                If szTime.Length > 4 Then
                    szTime = Mid(szTime, 1, 4)
                End If
                szTime = szTime.Insert(2, ":")
            End If

            ' i is the 1-based position of the colon, so s1 is the text before it and s2 the next
            ' two characters after it, e.g. 9:5 gives 09 and 05, i.e. 9:05.
            i = szTime.IndexOf(":") + 1
            If i > 0 Then
                Dim s1 As String = Mid(szTime, 1, i - 1)
                If s1.Length < 2 Then
                    s1 = s1.PadLeft(2, "0"c)
                End If
                Dim s2 As String = Mid(szTime, i + 1, 2)
                If s2.Length < 2 Then
                    s2 = s2.PadLeft(2, "0"c)
                End If
                ' Val reads leading digits and yields 0 for non-numeric text, so no exception
                ' comes from here.
                iHour = CInt(Val(s1))
                iMin = CInt(Val(s2))
                ' Once a colon is present this always succeeds. Out-of-range values are caught
                ' only when the DateTime is built in IsValidTime.
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>Holds a restriction on a date or date span.</summary>
    ''' <remarks></remarks>
    Private Class cDateRec
        ''' <summary>The start date or Jan 1, 1900 if none</summary>
        Public m_dtFromDate As DateTime
        ''' <summary>The end date or Jan 1, 1900 if none</summary>
        Public m_dtToDate As DateTime
        ''' <summary>If this record is enabled or not.</summary>
        Public m_Enabled As Boolean

        ''' <summary>
        ''' Constructor for the date restrict.
        ''' </summary>
        ''' <param name="dtStart">From date.</param>
        ''' <param name="dtEnd">End date.</param>
        ''' <param name="bEnabled">Enabled True orFalse.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal dtStart As DateTime, ByVal dtEnd As DateTime, ByVal bEnabled As Boolean)
            m_dtFromDate = dtStart
            m_dtToDate = dtEnd
            m_Enabled = bEnabled
        End Sub

        ''' <summary>
        ''' Returns if a date is valid, Within the span or is a single date.
        ''' </summary>
        ''' <param name="dtDate">Date to test for.</param>
        ''' <returns>True or false.</returns>
        ''' <remarks>Is a date within the span or not.</remarks>
        Public Function DateValid(ByVal dtDate As DateTime) As Boolean
            Dim dtNowDate As DateTime
            ' A disabled date record accepts every date.
            If m_Enabled Then
                Try
                    ' The time of day is removed from the test date but not from the bounds. A
                    ' bound that carries a time is compared with midnight of the tested day.
                    dtNowDate = New DateTime(dtDate.Year, dtDate.Month, dtDate.Day)
                Catch ex As Exception
                End Try
                ' A year of 1900 or earlier means that bound is unset. Both bounds are inclusive.
                If m_dtFromDate.Year > 1900 Then
                    If m_dtToDate.Year > 1900 Then
                        If dtNowDate >= m_dtFromDate And dtNowDate <= m_dtToDate Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        If dtNowDate >= m_dtFromDate Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                Else
                    ' With no start, only the end bound is checked. If the end is unset too, every
                    ' date after 1900 fails.
                    If dtNowDate <= m_dtToDate Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                ' Not enabled, so it's ok
                Return True
            End If
        End Function
    End Class

    ''' <summary>Holds CashRegister number that should show this file</summary>
    ''' <remarks></remarks>
    Private Class cTillsRec
        ''' <summary>The terminal no to show this file on</summary>
        Public m_iTerminalNo As Integer

        ''' <summary>
        ''' Crates a no for the terminal no that is allowed to show this file.
        ''' </summary>
        ''' <param name="iTerminalNo">Terminal no</param>
        ''' <remarks>Holds the terminal no.</remarks>
        Public Sub New(ByVal iTerminalNo As Integer)
            m_iTerminalNo = iTerminalNo
        End Sub
    End Class

    ''' <summary>Either video or image.</summary>
    ''' <remarks></remarks>
    Public Enum eFileType
        ''' <summary>Default value.</summary>
        eNONE = 0

        ''' <summary>Image</summary>
        eImage = 1

        ''' <summary>Movie</summary>
        eVideo = 2
    End Enum

    ''' <summary>Show always or depending on loged on state.</summary>
    ''' <remarks></remarks>
    Public Enum enumShowType
        ''' <summary>Show always.</summary>
        eAlways = 0

        ''' <summary>Show only when loged in or no operator has been selected.</summary>
        eLoggedOn = 1

        ''' <summary>Show only when loged out.</summary>
        eLoggedOff = 2

    End Enum

    Private m_szFileName As String = String.Empty
    Private m_iDelay As Integer
    Private m_eFileType As eFileType
    Private m_eShowType As enumShowType
    ''' <summary>
    ''' Time and date records are alternatives: one match is enough. Tills are keyed by terminal
    ''' number so each appears once.
    ''' </summary>
    Private m_arrAllowedTimes As ArrayList = New ArrayList
    Private m_arrAllowedDates As ArrayList = New ArrayList
    Private m_arrAllowedTills As Hashtable = New Hashtable


    ''' <summary>
    ''' Returns if the file is an image or a movie from the extension.
    ''' </summary>
    ''' <param name="szFileName">File name, with or without path.</param>
    ''' <returns>eImage or eVideo if the extension is the file name.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileType(ByVal szFileName As String) As eFileType
        ' The extension match ignores case. A name with no extension, or an unlisted one, gives
        ' eNONE.
        Dim ext As String = System.IO.Path.GetExtension(szFileName).ToLower()
        Dim eType As eFileType = eFileType.eNONE

        Select Case ext
            Case ".bmp", ".jpeg", ".jpg", ".png", ".gif"
                eType = eFileType.eImage
            Case ".mov", ".avi", ".mp4", ".mpg", ".wmv"
                eType = eFileType.eVideo
        End Select

        Return eType
    End Function

    ''' <summary>
    ''' Returns if this file or image is allowed to be viewed on this terminal.
    ''' </summary>
    ''' <param name="iThisTerminal">This terminal id</param>
    ''' <returns>True or false.</returns>
    ''' <remarks>Checks if this file is allowed or not.</remarks>
    Public Function TerminalOK(ByVal iThisTerminal As Integer) As Boolean
        Dim bRet As Boolean = True

        ' An empty till table means the file may show on every terminal.
        If m_arrAllowedTills.Count > 0 Then
            bRet = m_arrAllowedTills.ContainsKey(iThisTerminal)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Determine if this file should be shown depending on the login status.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ShowType() As enumShowType
        Get
            Return m_eShowType
        End Get
    End Property

    ''' <summary>
    ''' Returns if this file can be shown now.
    ''' </summary>
    ''' <param name="dtNow">Now date/time</param>
    ''' <returns>True or false, if this file can be shown at this day and time.</returns>
    ''' <remarks>Returns if this file is time valid</remarks>
    Public Function TimeOK(ByVal dtNow As DateTime) As Boolean
        Dim bRet As Boolean = False

        ' No time records means no time restriction. Otherwise the first record that accepts dtNow
        ' is enough.
        If m_arrAllowedTimes.Count > 0 Then
            For Each oFileTime As cTimeRec In m_arrAllowedTimes
                If oFileTime.TimeAndDateValid(dtNow) Then
                    bRet = True
                    Exit For
                End If
            Next
        Else
            bRet = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Checks if this file is valid on a date. With no date restriction it will show always.
    ''' </summary>
    ''' <param name="dtNow">This date</param>
    ''' <returns>True, if this file is valid on this date.</returns>
    ''' <remarks></remarks>
    Public Function DatesOK(ByVal dtNow As DateTime) As Boolean
        Dim bRet As Boolean = False

        ' Same rule as TimeOK: no date records accept every date, otherwise any one matching
        ' record is enough.
        If m_arrAllowedDates.Count > 0 Then
            For Each oFileDate As cDateRec In m_arrAllowedDates
                If oFileDate.DateValid(dtNow) Then
                    bRet = True
                    Exit For
                End If
            Next
        Else
            bRet = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Clears all the time, dates and terminals restrictions.
    ''' </summary>
    ''' <remarks>Clearing all restrictions</remarks>
    Public Sub Clear()
        ' Only the restrictions are cleared. File name, delay, file type and show type are kept.
        m_arrAllowedTimes.Clear()
        m_arrAllowedDates.Clear()
        m_arrAllowedTills.Clear()
    End Sub


    ''' <summary>
    ''' Adds a terminal restriction number if not already there.
    ''' </summary>
    ''' <param name="iTerminalNo">The cash register no.</param>
    ''' <remarks>Adding a terminal restriction on a file.</remarks>
    Public Sub AddTerminalRestrict(ByVal iTerminalNo As Integer)
        Dim oHold As cTillsRec
        oHold = New cTillsRec(iTerminalNo)
        ' A terminal number already present is ignored rather than raising the Hashtable
        ' duplicate-key error.
        If Not m_arrAllowedTills.ContainsKey(iTerminalNo) Then
            m_arrAllowedTills.Add(iTerminalNo, oHold)
        End If
    End Sub

    ''' <summary>
    ''' Adds a time restriction to this file.
    ''' </summary>
    ''' <param name="bMon">If Monday.</param>
    ''' <param name="bTue">If Tuesday.</param>
    ''' <param name="bWed">If Wednesday.</param>
    ''' <param name="bThr">If Thursday.</param>
    ''' <param name="bFri">If Friday.</param>
    ''' <param name="bSat">If Saturday.</param>
    ''' <param name="bSun">If Sunday.</param>
    ''' <param name="bEnabled">If this restriction is enabled or not.</param>
    ''' <param name="szStart">String, of start time (HHMM).</param>
    ''' <param name="szEnd">String, of end time (HHMM).</param>
    ''' <remarks></remarks>
    Public Sub AddTimeRestrict(ByVal bMon As Boolean, ByVal bTue As Boolean, ByVal bWed As Boolean, ByVal bThr As Boolean, ByVal bFri As Boolean, ByVal bSat As Boolean, ByVal bSun As Boolean, ByVal bEnabled As Boolean, ByVal szStart As String, ByVal szEnd As String)
        Dim oHold As cTimeRec
        oHold = New cTimeRec(bMon, bTue, bWed, bThr, bFri, bSat, bSun, bEnabled, szStart, szEnd)
        ' Records are not checked for duplicates. Each one is a separate alternative in TimeOK.
        m_arrAllowedTimes.Add(oHold)
    End Sub

    ''' <summary>
    ''' Adding a date restriction to this file. It has to be either a date span
    ''' or either the start or end date
    ''' </summary>
    ''' <param name="dtStart">Start date for the span.</param>
    ''' <param name="dtEnd">End date for the span.</param>
    ''' <param name="bEnabled">If this is enabled or not.</param>
    ''' <remarks></remarks>
    Public Sub AddDateRestrict(ByVal dtStart As DateTime, ByVal dtEnd As DateTime, ByVal bEnabled As Boolean)
        Dim oHold As cDateRec
        oHold = New cDateRec(dtStart, dtEnd, bEnabled)
        m_arrAllowedDates.Add(oHold)
    End Sub

    ''' <summary>
    ''' The dealy before showing the next file. Dealy in seconds.
    ''' </summary>
    ''' <value>The timeout in seconds.</value>
    ''' <returns>Timeout in seconds.</returns>
    ''' <remarks>Returns the timeout</remarks>
    Public ReadOnly Property Delay() As Integer
        Get
            Return m_iDelay
        End Get
    End Property

    ''' <summary>
    ''' Returns the file name, full path and filename or either just the name.
    ''' </summary>
    ''' <value>file name.</value>
    ''' <returns>file name</returns>
    ''' <remarks>The file name to show.</remarks>
    Public ReadOnly Property FileName() As String
        Get
            ' The constructor may store Nothing. It is replaced by an empty string on first read,
            ' so callers never get Nothing.
            If m_szFileName Is Nothing Then
                m_szFileName = String.Empty
            End If
            Return m_szFileName
        End Get
    End Property

    ''' <summary>
    ''' Returns the file type, either video or image.
    ''' </summary>
    ''' <value>Either eImage or eVideo</value>
    ''' <returns>eImage or eVideo</returns>
    ''' <remarks>Returns the file type, image or video.</remarks>
    Public ReadOnly Property FileType() As eFileType
        Get
            Return m_eFileType
        End Get
    End Property

    ''' <summary>
    ''' Creates a file for showing with it's values.
    ''' </summary>
    ''' <param name="szFileName">The image or movie file (path and name) to show.</param>
    ''' <param name="iDelay">Delay/timeout for showing the image.</param>
    ''' <param name="eNumFileType">Either eImage or eVideo</param>
    ''' <param name="eShowType">Showing always, when loged in or only when loged off.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal szFileName As String, ByVal iDelay As Integer, ByVal eNumFileType As eFileType, ByVal eShowType As enumShowType)
        ' The file type is stored as given and not derived from the name; GetFileType can supply
        ' it.
        m_szFileName = szFileName
        m_iDelay = iDelay
        m_eFileType = eNumFileType
        m_eShowType = eShowType
    End Sub
End Class
End Namespace
