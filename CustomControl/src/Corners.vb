' Holds four corner radii plus an All value that the property grid edits as one expandable
' property, with a text form of four comma-separated numbers. Setting any corner calls
' CheckForAll, which keeps All equal to the shared radius when all four corners match and -1 when
' they differ. Setting All to zero or more pushes that value into every corner. CornerConverter
' writes the corners in the order LowerLeft, LowerRight, UpperLeft, UpperRight and parses text in
' that same order through the four-argument constructor, so the text round-trips.
Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Windows.Forms.Design
Imports System.Globalization
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Collection
Imports System.ComponentModel.Design
Imports CustomControl

Namespace CustomControl

    ''' <summary>
    ''' The TypeConverter attribute makes designers and the property grid use CornerConverter for
    ''' this type, which gives it child rows for each radius and a single-line text form.
    ''' </summary>
    <TypeConverter(GetType(CornerConverter)), _
    Serializable()> _
    Public Class CornersProperty

        ''' <summary>
        ''' Arguments come in the order CornerConverter writes them. Each assignment runs a setter,
        ''' so All is rechecked after every corner: (5,5,5,5) ends with All = 5 after the last
        ''' assignment, while (5,5,10,10) leaves All at -1.
        ''' </summary>
        Public Sub New(ByVal LowerLeft As Int16, ByVal LowerRight As Int16, ByVal UpperLeft As Int16, ByVal UpperRight As Int16)
            Me.LowerLeft = LowerLeft
            Me.LowerRight = LowerRight
            Me.UpperLeft = UpperLeft
            Me.UpperRight = UpperRight
        End Sub

        ''' <summary>
        ''' The corner fields already start at 0, so the first assignment finds all four equal and
        ''' sets All to 0. A default instance therefore reports All = 0, not -1.
        ''' </summary>
        Public Sub New()
            Me.LowerLeft = 0
            Me.LowerRight = 0
            Me.UpperLeft = 0
            Me.UpperRight = 0
        End Sub

        ''' <summary>
        ''' -1 means the corners differ; any value of zero or more means all four corners share that
        ''' radius.
        ''' </summary>
        Private _All As Int16 = -1

        Private _UpperLeft As Int16 = 0
        Private _UpperRight As Int16 = 0
        Private _LowerLeft As Int16 = 0
        Private _LowerRight As Int16 = 0

        ''' <summary>
        ''' Called with the new value of the corner that just changed, so comparing it with all four
        ''' corners asks whether every corner is now equal. The guards skip the All setter when All
        ''' already holds the right value, which stops the All and corner setters from calling each
        ''' other without end.
        ''' </summary>
        Private Sub CheckForAll(ByVal val As Int16)
            If val = Me.LowerLeft AndAlso _
                val = Me.LowerRight AndAlso _
                val = Me.UpperLeft AndAlso _
                val = Me.UpperRight Then
                If Me.All <> val Then Me.All = val
            Else
                If Me.All <> -1 Then Me.All = -1
            End If
        End Sub

        <Description("Set the Radius of the All four Corners the same"), _
        NotifyParentProperty(True), _
        RefreshProperties(RefreshProperties.All)> _
        Public Property All() As Int16
            Get
                Return _All
            End Get
            Set(ByVal value As Int16)

                ' The value is stored first, but each corner assignment runs CheckForAll and can
                ' overwrite it. For example, setting All to 8 over corners of 0 drops it to -1
                ' while the first corners change; the last corner then makes all four equal and
                ' CheckForAll sets it back to 8.
                _All = value
                ' Negative values are only stored: -1 or anything lower leaves the corners
                ' untouched.
                If value > -1 Then
                    Me.LowerLeft = value
                    Me.LowerRight = value
                    Me.UpperLeft = value
                    Me.UpperRight = value
                End If
            End Set
        End Property


        <Description("Set the Radius of the Upper Left Corner"), RefreshProperties(RefreshProperties.All)> _
        Public Property UpperLeft() As Int16
            Get
                Return _UpperLeft
            End Get
            Set(ByVal value As Int16)
                ' Store first, then recheck, so CheckForAll sees the new value among the four
                ' corners; the other three setters follow the same order.
                _UpperLeft = value
                Me.CheckForAll(value)
            End Set
        End Property

        <Description("Set the Radius of the Upper Right Corner"), RefreshProperties(RefreshProperties.All)> _
        Public Property UpperRight() As Int16
            Get
                Return _UpperRight
            End Get
            Set(ByVal value As Int16)
                _UpperRight = value
                Me.CheckForAll(value)
            End Set
        End Property

        <Description("Set the Radius of the Lower Left Corner"), RefreshProperties(RefreshProperties.All)> _
        Public Property LowerLeft() As Int16
            Get
                Return _LowerLeft
            End Get
            Set(ByVal value As Int16)
                _LowerLeft = value
                Me.CheckForAll(value)
            End Set
        End Property

        <Description("Set the Radius of the Lower Right Corner"), RefreshProperties(RefreshProperties.All)> _
        Public Property LowerRight() As Int16
            Get
                Return _LowerRight
            End Get
            Set(ByVal value As Int16)
                _LowerRight = value
                Me.CheckForAll(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Derives from ExpandableObjectConverter so the grid lists All and the four corners as child
    ''' rows, while the overrides add parsing from text and formatting to text.
    ''' </summary>
    Friend Class CornerConverter
        Inherits ExpandableObjectConverter

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            ' Text such as "5,5,10,10" gives LowerLeft 5, LowerRight 5, UpperLeft 10, UpperRight
            ' 10. With fewer than four parts, the indexing or CShort throws, the exception is
            ' swallowed, and control falls through to the base converter call at the end. A value
            ' that is not a string instead yields a default instance with all corners 0.
            If TypeOf value Is String Then
                Try
                    Dim s As String = CType(value, String)

                    Dim values(4) As String
                    values = Split(s, ",")

                    If Not IsNothing(values) Then ' replace nothing values by 0
                        If IsNothing(values(0)) Then values(0) = 0
                        If IsNothing(values(1)) Then values(1) = 0
                        If IsNothing(values(2)) Then values(2) = 0
                        If IsNothing(values(3)) Then values(3) = 0
                        Return New CornersProperty( _
                            CShort(values(0)), _
                            CShort(values(1)), _
                            CShort(values(2)), _
                            CShort(values(3)))
                    End If
                Catch e As Exception
                End Try
            Else
                Return New CornersProperty()
            End If

            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            ' Only a CornersProperty converted to String is handled here; all other requests go to
            ' the base converter.
            If destinationType Is GetType(System.String) AndAlso TypeOf value Is CornersProperty Then
                Dim rc As CornersProperty = CType(value, CornersProperty)
                Return String.Format("{0},{1},{2},{3}", rc.LowerLeft, rc.LowerRight, rc.UpperLeft, rc.UpperRight)
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class
End Namespace
