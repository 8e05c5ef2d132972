' Represents one cell of a report line: its text, an optional image and a reference to the
' ReportViewCol that describes its column. Text never hands back Nothing, while LongValue and
' DoubleValue read the stored text and turn it into a number, giving 0 when it is missing or
' cannot be read.
Namespace CustomControl
Public Class ReportViewColData
    Private m_CollInfo As CustomControl.ReportViewCol
    Private m_szText As String
    Private m_objImage As Image

    Public Property CollInfo() As CustomControl.ReportViewCol
        Get
            Return m_CollInfo
        End Get
        Set(ByVal value As ReportViewCol)
            m_CollInfo = value
        End Set
    End Property

    ''' <summary>
    ''' An unset value reads as String.Empty, but LongValue and DoubleValue check the field itself
    ''' for Nothing.
    ''' </summary>
    Public Property Text() As String
        Get
            If m_szText Is Nothing Then
                Return String.Empty
            End If
            Return m_szText
        End Get
        Set(ByVal Value As String)
            m_szText = Value
        End Set
    End Property

    Public ReadOnly Property LongValue() As Long
        Get
            Dim lVal As Long = 0

            ' CLng throws on text it cannot convert, and the catch turns that into 0, so "42"
            ' gives 42 and "abc" gives 0.
            If Not m_szText Is Nothing AndAlso m_szText.Length > 0 Then
                Try
                    lVal = CLng(m_szText)
                Catch Ex As Exception
                    lVal = 0
                End Try
                If m_szText.Length > 1 Then
                End If
            End If
            Return lVal
        End Get
    End Property

    Public ReadOnly Property DoubleValue() As Double
        Get
            Dim dTemp As Double
            dTemp = 0
            If Not m_szText Is Nothing AndAlso m_szText.Length > 0 Then
                Dim szVal As String
                ' Removing thousands separators and the pound sign first lets "£1,234.50" become
                ' "1234.50", which gives 1234.5. Other currency symbols are left in, and Val reads
                ' only the leading numeric part, so "$5" gives 0 and "12abc" gives 12.
                szVal = m_szText.Replace(",", "")
                szVal = szVal.Replace("£", "") ' needed for PB item total
                Try
                    dTemp = Val(szVal)
                Catch Ex As Exception
                    dTemp = 0
                End Try
                If szVal.Length > 1 AndAlso dTemp = 0 Then
                    If szVal = "0.00" Then
                    End If
                End If
            End If
            Return dTemp
        End Get
    End Property

    Public Property Image As Image
        Get
            Return m_objImage
        End Get
        Set(value As Image)
            m_objImage = value
        End Set
    End Property
End Class
End Namespace
