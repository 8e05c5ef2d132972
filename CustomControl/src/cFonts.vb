' Builds Font objects by name, size and style, falling back to the system default font when
' construction fails. GetFont tries the requested font, then the default font name at the same
' size and style, then GetDefaultFont, and stops at the first that succeeds. Each combination that
' threw is remembered in a shared table, so later GetFont calls skip it without trying again. The
' GetDefaultFont and DefaultFont members all read SystemFonts.DefaultFont and fall back to
' Microsoft Sans Serif, size 8, regular when it cannot be read.
Namespace CustomControl

Public Class cFonts
    ''' <summary>
    ''' Keys are name, size and style combinations whose construction threw; the values are unused.
    ''' The table is created on the first failure, so while it is Nothing every font is treated as
    ''' valid.
    ''' </summary>
    Private Shared m_CollErrorFonts As Hashtable = Nothing

    Private Shared Sub AddErrorFont( _
            ByVal szFontName As String, _
            ByVal iFontSize As Single, _
            ByVal eStyle As FontStyle)

        ' The name is lower-cased so lookups ignore case; for example "Arial", 12 and Bold give
        ' the key "arial:12:1". It must match the key built in ValidFont.
        Dim szKey As String = szFontName.ToLower & ":" & iFontSize & ":" & CInt(eStyle)
        If m_CollErrorFonts Is Nothing Then m_CollErrorFonts = New Hashtable
        If Not m_CollErrorFonts.ContainsKey(szKey) Then
            m_CollErrorFonts.Add(szKey, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sets the font of all controls to the default font.
    ''' </summary>
    ''' <param name="frm">Form holding all the controls.</param>
    ''' <remarks>Setting all fonts to the default.</remarks>
    Public Shared Sub SetAllDefaultFont(ByVal frm As Form)
        Dim f As Font
        Dim ctrl As Control
        f = GetDefaultFont()
        ' Only the form's direct child controls are assigned here, and all of them share the one
        ' Font instance.
        For Each ctrl In frm.Controls
            Try
                ctrl.Font = f
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns True unless AddErrorFont has recorded this combination.
    ''' </summary>
    Private Shared ReadOnly Property ValidFont( _
            ByVal szFontName As String, _
            ByVal iFontSize As Single, _
            ByVal eStyle As FontStyle) As Boolean

        Get
            Dim szKey As String
            If Not m_CollErrorFonts Is Nothing Then
                szKey = szFontName.ToLower & ":" & iFontSize & ":" & CInt(eStyle)
                If m_CollErrorFonts.ContainsKey(szKey) Then
                    Return False
                End If
            End If
            Return True
        End Get
    End Property


    Public Shared Function GetFont( _
            ByVal szFontName As String, _
            ByVal iFontSize As Single, _
            ByVal eStyle As FontStyle) As Font

        Dim objFont As Font = Nothing
        Dim i As Integer = 0
        Dim bDone As Boolean = False

        If szFontName Is Nothing Then szFontName = String.Empty
        ' Sizes below 1 are raised to 1 before any attempt, so GetFont("x", 0, Regular) asks for
        ' size 1.
        If iFontSize < 1 Then iFontSize = 1
        If iFontSize > Single.MaxValue Then iFontSize = Single.MaxValue
        ' i selects the stage: 0 is the requested font, 1 is the default name, 2 is
        ' GetDefaultFont, and 3 ends the loop. A success at any stage ends it early.
        Do While objFont Is Nothing And Not bDone
            Select Case i
            Case 0
                If ValidFont(szFontName, iFontSize, eStyle) Then
                    Try
                        objFont = New Font(szFontName, iFontSize, eStyle)
                    Catch ex As Exception
                        ' The combination is recorded so a later call with the same name, size and
                        ' style goes straight to stage 1.
                        AddErrorFont(szFontName, iFontSize, eStyle)
                        Dim szError As String = ex.Message
                    End Try
                End If
            Case 1
                If ValidFont(DefaultFontName(), iFontSize, eStyle) Then
                    Try
                        objFont = New Font(DefaultFontName(), iFontSize, eStyle)
                    Catch ex As Exception
                        AddErrorFont(DefaultFontName(), iFontSize, eStyle)
                        Dim szError As String = ex.Message
                    End Try
                End If
            Case 2
                Try
                    objFont = GetDefaultFont()
                Catch ex As Exception
                    Dim szError As String = ex.Message
                End Try
            ' This is reached only when all three stages left objFont as Nothing, and then Nothing
            ' is returned.
            Case Else
                bDone = True
            End Select
            i = i + 1
        Loop

        Return objFont

    End Function

    ''' <summary>
    ''' Copies the name, size and style of the system default font into a new Font that the caller
    ''' owns.
    ''' </summary>
    Public Shared Function GetDefaultFont() As Font
        Dim szFontname As String = "Microsoft Sans Serif"
        Dim eFontStyle As FontStyle = Nothing
        Dim iSize As Single = 8
        Dim objFont As Font = Nothing

        Try
            objFont = SystemFonts.DefaultFont
        Catch ex As Exception
            objFont = Nothing
        End Try

        If Not objFont Is Nothing Then
            szFontname = objFont.Name
            iSize = objFont.Size
            eFontStyle = objFont.Style

            objFont.Dispose()
            objFont = Nothing
        End If
        Return New Font(szFontname, iSize, eFontStyle)

    End Function

    Public Shared Function GetDefaultFont(ByVal iSize As Single) As Font
        Dim szFontname As String = "Microsoft Sans Serif"
        Dim eFontStyle As FontStyle = Nothing
        Dim iFontSize As Single = 8
        Dim objFont As Font = Nothing

        Try
            objFont = SystemFonts.DefaultFont
        Catch ex As Exception
            objFont = Nothing
        End Try

        If Not objFont Is Nothing Then
            ' A size below 1 means the system default size is used.
            If iSize < 1 Then
                iSize = objFont.Size
            End If
            szFontname = objFont.Name
            iFontSize = iSize
            eFontStyle = objFont.Style

            objFont.Dispose()
            objFont = Nothing
        End If
        Return New Font(szFontname, iFontSize, eFontStyle)

    End Function

    ''' <summary>
    ''' Returns only the name, with the same fallback as GetDefaultFont.
    ''' </summary>
    Public Shared Function DefaultFontName() As String
        Dim szFontname As String = "Microsoft Sans Serif"
        Dim objFont As Font

        Try
            objFont = SystemFonts.DefaultFont
        Catch ex As Exception
            objFont = Nothing
        End Try

        If Not objFont Is Nothing Then
            szFontname = objFont.Name
            objFont.Dispose()
            objFont = Nothing
        End If
        Return szFontname

    End Function

    Public Shared Function DefaultFontSize() As Single
        Dim iFontSize As Single = 8
        Dim objFont As Font = Nothing

        Try
            objFont = SystemFonts.DefaultFont
        Catch ex As Exception
        End Try

        If Not objFont Is Nothing Then
            iFontSize = objFont.Size
            objFont.Dispose()
            objFont = Nothing
        End If
        Return iFontSize

    End Function

    ''' <summary>
    ''' Returns FontStyle.Regular when the system font cannot be read.
    ''' </summary>
    Public Shared Function DefaultFontStyle() As FontStyle
        Dim iFontStyle As FontStyle = FontStyle.Regular
        Dim objFont As Font = Nothing

        Try
            objFont = SystemFonts.DefaultFont
        Catch ex As Exception
        End Try

        If Not objFont Is Nothing Then
            iFontStyle = objFont.Style
            objFont.Dispose()
            objFont = Nothing
        End If
        Return iFontStyle

    End Function


End Class
End Namespace
