Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Namespace Example
    ''' <summary>
    ''' The library's start: hosts the control or dialog of CustomControl named on the command line.
    ''' A Form is shown as it is; a control is docked in a plain Form. With no name it lists what it can host.
    ''' </summary>
    Public Module Program
        <STAThread>
        Public Function Main(args As String()) As Integer
            Dim hostable = GetType(CustomControl.Sounds).Assembly.GetExportedTypes().
                Where(Function(t) GetType(Control).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).
                OrderBy(Function(t) t.Name).ToList()
            If args.Length = 0 Then
                Console.WriteLine("usage: Example.exe NAME   where NAME is one of:")
                hostable.ForEach(Sub(t) Console.WriteLine("  " & t.Name))
                Dialogs.Made.Keys.ToList().ForEach(Sub(n) Console.WriteLine("  " & n))
                Return 0
            End If
            Dim found = hostable.FirstOrDefault(Function(t) String.Equals(t.Name, args(0), StringComparison.OrdinalIgnoreCase))
            If found Is Nothing AndAlso Not Dialogs.Made.ContainsKey(args(0)) Then
                Console.Error.WriteLine("unknown name: " & args(0))
                Return 1
            End If
            Application.EnableVisualStyles()
            Dim shown = If(Dialogs.Made.ContainsKey(args(0)), Dialogs.Made(args(0))(), CType(Activator.CreateInstance(found), Control))
            Dim host = TryCast(shown, Form)
            If host Is Nothing Then
                host = New Form() With {.ClientSize = New Size(800, 600)}
                shown.Dock = DockStyle.Fill
                host.Controls.Add(shown)
            End If
            host.Text = shown.GetType().Name
            host.StartPosition = FormStartPosition.Manual
            host.Location = New Point(0, 0)
            Application.Run(host)
            Return 0
        End Function
    End Module
End Namespace
