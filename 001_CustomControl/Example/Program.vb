Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace Example
    ''' <summary>
    ''' The library's start: hosts the control or dialog of CustomControl named on the command line.
    ''' A Form is shown as it is; a control is docked in a plain Form. With no name it lists what it can host.
    ''' A dialog is made with its fullest constructor and plain arguments: its own parameter names as text, zero, a 12 pt size,
    ''' the control colours, now, a new TextBox, Nothing.
    ''' </summary>
    Public Module Program
        <STAThread>
        Public Function Main(args As String()) As Integer
            Dim hostable = GetType(CustomControl.Sounds).Assembly.GetExportedTypes().
                Where(Function(t) GetType(Control).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso t.GetConstructors().Length > 0).
                OrderBy(Function(t) t.Name).ToList()
            If args.Length = 0 Then
                Console.WriteLine("usage: Example.exe NAME   where NAME is one of:")
                hostable.ForEach(Sub(t) Console.WriteLine("  " & t.Name))
                Return 0
            End If
            Dim found = hostable.FirstOrDefault(Function(t) String.Equals(t.Name, args(0), StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then
                Console.Error.WriteLine("unknown name: " & args(0))
                Return 1
            End If
            Application.EnableVisualStyles()
            Dim ctor = found.GetConstructors().OrderByDescending(Function(c) c.GetParameters().Length).First()
            Dim shown = CType(ctor.Invoke(ctor.GetParameters().Select(AddressOf PlainValue).ToArray()), Control)
            Dim host = TryCast(shown, Form)
            If host Is Nothing Then
                host = New Form() With {.ClientSize = New Size(800, 600)}
                shown.Dock = DockStyle.Fill
                host.Controls.Add(shown)
            End If
            host.Text = found.Name
            host.StartPosition = FormStartPosition.Manual
            host.Location = New Point(0, 0)
            Application.Run(host)
            Return 0
        End Function

        Private Function PlainValue(p As Reflection.ParameterInfo) As Object
            If p.ParameterType Is GetType(String) Then Return System.Text.RegularExpressions.Regex.Replace(p.Name, "^[a-z]+", "")
            If p.ParameterType Is GetType(Single) Then Return 12.0F
            If p.ParameterType Is GetType(Color) AndAlso (p.Name.ToLower().Contains("text") OrElse p.Name.ToLower().Contains("prompt")) Then Return SystemColors.ControlText
            If p.ParameterType Is GetType(Color) Then Return SystemColors.Control
            If p.ParameterType Is GetType(Date) Then Return Date.Now
            If p.ParameterType.IsValueType Then Return Activator.CreateInstance(p.ParameterType)
            If p.ParameterType Is GetType(TextBox) Then Return New TextBox()
            Return Nothing
        End Function
    End Module
End Namespace
