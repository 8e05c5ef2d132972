Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace Example
    ''' <summary>
    ''' The library's start: hosts the control or dialog of CustomControl named on the command line.
    ''' A dialog is shown as it is over a plain main Form; a control is docked in that Form. With no name it lists what it can host.
    ''' A dialog is made with its fullest constructor and plain arguments: its own parameter names as text, zero, a 12 pt size,
    ''' the control colours, now, a new TextBox, InputBox or Container, Nothing.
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
            Dim host As New Form() With {.ClientSize = New Size(800, 600), .Text = found.Name,
                                         .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
            If GetType(Form).IsAssignableFrom(found) Then
                ' A dialog opens over the program's main window, as in a till program.
                AddHandler host.Shown, Sub()
                                           CType(Make(found), Form).ShowDialog(host)
                                           host.Close()
                                       End Sub
            Else
                Dim shown = Make(found)
                shown.Dock = DockStyle.Fill
                host.Controls.Add(shown)
            End If
            Application.Run(host)
            Return 0
        End Function

        Private Function Make(found As Type) As Control
            Dim ctor = found.GetConstructors().OrderByDescending(Function(c) c.GetParameters().Length).First()
            Return CType(ctor.Invoke(ctor.GetParameters().Select(AddressOf PlainValue).ToArray()), Control)
        End Function

        Private Function PlainValue(p As Reflection.ParameterInfo) As Object
            If p.ParameterType Is GetType(String) Then Return System.Text.RegularExpressions.Regex.Replace(p.Name, "^[a-z]+", "")
            If p.ParameterType Is GetType(Single) Then Return 12.0F
            If p.ParameterType Is GetType(Color) AndAlso (p.Name.ToLower().Contains("text") OrElse p.Name.ToLower().Contains("prompt")) Then Return SystemColors.ControlText
            If p.ParameterType Is GetType(Color) Then Return SystemColors.Control
            If p.ParameterType Is GetType(Date) Then Return Date.Now
            If p.ParameterType.IsValueType Then Return Activator.CreateInstance(p.ParameterType)
            If p.ParameterType Is GetType(TextBox) OrElse p.ParameterType Is GetType(CustomControl.InputBox) Then Return Activator.CreateInstance(p.ParameterType)
            If p.ParameterType Is GetType(System.ComponentModel.IContainer) Then Return New System.ComponentModel.Container()
            Return Nothing
        End Function
    End Module
End Namespace
