' Replaces brace tokens such as {CLERKID} in a string with values. Each overload scans the text
' once and records every {...} pair with its inner text. It picks a replacement by prefix-matching
' that inner text against built-in names or a caller's list, and stores old/new pairs. Afterwards
' each pair is applied with String.Replace over the whole string, in the order the tokens were
' found. Text without both brace characters is returned unchanged, and Nothing yields an empty
' string.
Namespace CustomControl
Public Class cStringVarReplacer
    Public Enum eStringReplaceType
        eUnknown = 0
        eReceiptFooter = 1
        eKeyboardText = 2
    End Enum

    ''' <summary>
    ''' One found token's full text, braces included, and the value that replaces it.
    ''' </summary>
    Private Class cStringVarReplacerResult
        Public m_szOldString As String = String.Empty
        Public m_szNewString As String = String.Empty

        Public Sub New(ByVal szOldString As String, ByVal szNewString As String)
            m_szOldString = szOldString
            m_szNewString = szNewString
        End Sub
    End Class

    ''' <summary>
    ''' A caller-supplied variable name and value for the list-based overload; the name is matched
    ''' case-insensitively as a prefix of the token text.
    ''' </summary>
    Public Class cReplaceItem
        Public m_szVariableName As String
        Public m_szReplaceVal As String
        Public Sub New(ByVal szVariableName As String, ByVal szReplaceVal As String)
            m_szVariableName = szVariableName
            m_szReplaceVal = szReplaceVal
        End Sub
    End Class

    Public Shared Function ReplaceString(ByVal eType As eStringReplaceType, ByVal szString As String) As String
        ' Passes zero amounts and empty strings. In a receipt footer, {P10} therefore becomes 0.00
        ' and {CLERKID} and name tokens are removed, while DOB tokens work as usual.
        Return ReplaceString(eType, szString, 0, 0, String.Empty, String.Empty, String.Empty, String.Empty)
    End Function

    Public Shared Function ReplaceString(ByVal eType As eStringReplaceType, ByVal szString As String, ByVal dVal As Double, ByVal lClerkNo As Long, ByVal szClerkDesc As String, ByVal szRoomNo As String, ByVal szRoomName As String, ByVal szFeedBackCode As String) As String
        Dim iCounter1 As Integer
        Dim iStartPos As Integer
        Dim iLength As Integer
        Dim szOldString As String
        Dim szInsideString As String
        Dim arrReplacementVars As ArrayList
        Dim szCurrentChar As String
        Dim cCurrentChar As Char
        Dim c As Char
        Dim cInside As Char
        Dim objReplacerResult As cStringVarReplacerResult
        Dim szNewString As String
        Dim iLength2 As Integer
        Dim oType As eStringReplaceType
        Dim lAge As Integer
        Dim e As Exception
        Dim dteStartDate As Date
        Dim iAge As Integer
        Dim dReplaceIt As Double
        Dim ex2 As Exception
        Dim dAmount As Double

        If szString Is Nothing = False Then
            iStartPos = -1
            szOldString = String.Empty
            szInsideString = String.Empty
            arrReplacementVars = New ArrayList
            szCurrentChar = String.Empty
            c = "{"
            cInside = "}"

            'if it does not contain them...exit
            If szString.IndexOf(c) = -1 Then
                ReplaceString = szString
            Else
                ' Both brace characters must occur somewhere, though not necessarily in order; a
                ' lone '}' before any '{' is ignored by the scan below.
                If szString.IndexOf(cInside) = -1 Then
                    ReplaceString = szString
                Else
                    If szString.Length > 0 Then
                        iLength2 = szString.Length
                        ' Mid is 1-based, so iCounter1 and iStartPos are 1-based positions here.
                        ' Each '{' moves iStartPos, so only the last '{' before a '}' starts the
                        ' token: in "{a{b}" the token is {b}.
                        For iCounter1 = 1 To iLength2
                            cCurrentChar = CChar(Mid(szString, iCounter1, 1))
                            If cCurrentChar = c Then
                                iStartPos = iCounter1
                            End If
                            If cCurrentChar = cInside Then
                                If iStartPos > -1 Then
                                    'got one
                                    iLength = iCounter1 - iStartPos
                                    ' Converts to a 0-based Substring start and includes both
                                    ' braces: for "x{P10}", '{' at 2 and '}' at 6 give start 1 and
                                    ' length 5, i.e. {P10}.
                                    iStartPos = iStartPos - 1
                                    iLength = iLength + 1
                                    If iStartPos > -1 Then
                                        szOldString = szString.Substring(iStartPos, iLength)
                                        szInsideString = szOldString.Replace(c, "")
                                        szInsideString = szInsideString.Replace(cInside, "")

                                        'what type of string is this
                                        oType = eType
                                        ' eUnknown and any other type fall through the Select, so
                                        ' their tokens get no pairs and the string comes back
                                        ' unchanged.
                                        Select Case oType
                                            Case eStringReplaceType.eReceiptFooter
                                                ' Applies only to inner text of 2 to 12 characters.
                                                ' The tests below are separate Ifs rather than an
                                                ' Else chain, so a token matching several would add
                                                ' several pairs; the first pair added wins because
                                                ' its Replace consumes the token.
                                                If szInsideString.Length >= 2 And szInsideString.Length <= 12 Then
                                                    'percentages
                                                    If Mid(szInsideString, 1, 1).ToUpper = "P" Then
                                                        dReplaceIt = 0
                                                        Try
                                                            ' Val reads the leading number after P and returns 0
                                                            ' for non-numeric text, e.g. {PROMO}; a zero
                                                            ' percentage adds no pair, so that token stays in
                                                            ' the output.
                                                            dReplaceIt = Val(Mid(szInsideString, 2))
                                                        Catch ex2
                                                            dReplaceIt = 0
                                                        End Try
                                                        If dReplaceIt <> 0 Then
                                                            dAmount = 0
                                                            ' Percentage of dVal formatted with two decimals:
                                                            ' {P15} with dVal 40 gives 6.00.
                                                            dAmount = (dReplaceIt / 100) * dVal
                                                            arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, Format(dAmount, "#0.00")))
                                                        End If
                                                    End If

                                                    'clerk no
                                                    If Mid(szInsideString, 1, 7).ToUpper = "CLERKID" Then
                                                        ' A zero or negative clerk number replaces the token
                                                        ' with an empty string rather than leaving it.
                                                        If lClerkNo > 0 Then
                                                            arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, lClerkNo.ToString))
                                                        Else
                                                            arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, String.Empty))
                                                        End If
                                                    End If

                                                    'clerk desc
                                                    If Mid(szInsideString, 1, 9).ToUpper = "CLERKDESC" Then
                                                        ' A Nothing szClerkDesc still works with
                                                        ' String.Replace, which treats a null new value as
                                                        ' empty and so removes the token.
                                                        arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, szClerkDesc))
                                                    End If

                                                    'room no
                                                    If Mid(szInsideString, 1, 9).ToUpper = "ROOMNO" Then
                                                        arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, szRoomNo))
                                                    End If

                                                    'guest name
                                                    If Mid(szInsideString, 1, 9).ToUpper = "GUESTNAME" Then
                                                        arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, szRoomName))
                                                    End If

                                                    'feedback code
                                                    If Mid(szInsideString, 1, 12).ToUpper = "FEEDBACKCODE" Then
                                                        arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, szFeedBackCode))
                                                    End If
                                                End If
                                            Case eStringReplaceType.eKeyboardText
                                                ' Needs DOB plus at least one more character; e.g.
                                                ' {DOB18} yields today's date 18 years back, in the
                                                ' current culture's short date format.
                                                If szInsideString.Length >= 4 Then
                                                    'DOB
                                                    If Mid(szInsideString, 1, 3).ToUpper = "DOB" Then
                                                        'get age
                                                        Try
                                                            ' CInt of a value outside Integer range throws; that
                                                            ' is caught and treated as age 0, so the token is
                                                            ' left alone.
                                                            lAge = CInt(Val(Mid(szInsideString, 4)))
                                                        Catch e
                                                            lAge = 0
                                                        End Try
                                                        If lAge <> 0 Then
                                                            'convert to date
                                                            dteStartDate = Date.Now
                                                            ' A negative age in the token, e.g. {DOB-5}, turns
                                                            ' into a date five years ahead.
                                                            iAge = lAge * -1
                                                            dteStartDate = dteStartDate.AddYears(iAge)

                                                            arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, dteStartDate.ToShortDateString))
                                                        End If
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                                ' Reset after every '}', matched or not, so a further '}' without
                                ' a new '{' is ignored.
                                iStartPos = -1
                            End If
                        Next
                    End If

                    'replace
                    szNewString = szString
                    ' Replace hits every occurrence, so a repeated token is handled by its first
                    ' pair and later duplicate pairs find nothing. A replacement value that itself
                    ' contains a later token's text would be rewritten by that later pair.
                    For Each objReplacerResult In arrReplacementVars
                        szNewString = szNewString.Replace(objReplacerResult.m_szOldString, objReplacerResult.m_szNewString)
                    Next
                    ReplaceString = szNewString
                End If
            End If
        Else
            ' Nothing input returns String.Empty, never Nothing.
            ReplaceString = String.Empty
        End If
    End Function

    ''' <summary>
    ''' Uses the same scan as the overload above, but matches each token against the caller's
    ''' cReplaceItem list instead of fixed names.
    ''' </summary>
    Public Shared Function ReplaceString(ByVal szString As String, ByVal arrReplaceItems As ArrayList) As String
        Dim iCounter1 As Integer
        Dim iStartPos As Integer
        Dim iLength As Integer
        Dim szOldString As String
        Dim szInsideString As String
        Dim arrReplacementVars As ArrayList
        Dim szCurrentChar As String
        Dim cCurrentChar As Char
        Dim c As Char
        Dim cInside As Char
        Dim objReplacerResult As cStringVarReplacerResult
        Dim szNewString As String
        Dim iLength2 As Integer
        Dim oReplaceItem As cReplaceItem

        If szString Is Nothing = False Then
            iStartPos = -1
            szOldString = String.Empty
            szInsideString = String.Empty
            arrReplacementVars = New ArrayList
            szCurrentChar = String.Empty
            c = "{"
            cInside = "}"

            'if it does not contain them...exit
            If szString.IndexOf(c) = -1 Then
                ReplaceString = szString
            Else
                If szString.IndexOf(cInside) = -1 Then
                    ReplaceString = szString
                Else
                    If szString.Length > 0 Then
                        iLength2 = szString.Length
                        ' Positions here are 1-based as in the overload above; each '}' closes the
                        ' token opened by the most recent '{'.
                        For iCounter1 = 1 To iLength2
                            cCurrentChar = CChar(Mid(szString, iCounter1, 1))
                            If cCurrentChar = c Then
                                iStartPos = iCounter1
                            End If
                            If cCurrentChar = cInside Then
                                If iStartPos > -1 Then
                                    'got one
                                    iLength = iCounter1 - iStartPos
                                    iStartPos = iStartPos - 1
                                    iLength = iLength + 1
                                    If iStartPos > -1 Then
                                        szOldString = szString.Substring(iStartPos, iLength)
                                        szInsideString = szOldString.Replace(c, "")
                                        szInsideString = szInsideString.Replace(cInside, "")

                                        ' Tokens with fewer than two inner characters are never
                                        ' replaced.
                                        If szInsideString.Length >= 2 Then
                                            'check each item
                                            For Each oReplaceItem In arrReplaceItems
                                                If Mid(szInsideString, 1, oReplaceItem.m_szVariableName.Length).ToUpper = oReplaceItem.m_szVariableName.ToUpper Then
                                                    arrReplacementVars.Add(New cStringVarReplacerResult(szOldString, oReplaceItem.m_szReplaceVal))
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                                iStartPos = -1
                            End If
                        Next
                    End If

                    'replace
                    szNewString = szString
                    For Each objReplacerResult In arrReplacementVars
                        szNewString = szNewString.Replace(objReplacerResult.m_szOldString, objReplacerResult.m_szNewString)
                    Next
                    ReplaceString = szNewString
                End If
            End If
        Else
            ReplaceString = String.Empty
        End If
    End Function
End Class
End Namespace
