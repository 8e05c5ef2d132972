Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace Example
    ''' <summary>
    ''' Dialogs of CustomControl that a host makes with constructor arguments (the colours, theme and
    ''' fonts it wants), made here as a host program would make them.
    ''' </summary>
    Public Module Dialogs
        Public ReadOnly Made As New Dictionary(Of String, Func(Of Control))(StringComparer.OrdinalIgnoreCase) From {
            {"frmPopupKeypad", Function() New CustomControl.frmPopupKeypad(New TextBox() With {.Text = "12.5"}, 2, Color.FromArgb(40, 60, 110), Color.FromArgb(70, 100, 170),
                                                                        Color.SteelBlue, Color.White, CustomControl.fsButton.Themes.LiquidChromeXP, True,
                                                                        "Arial", 14, FontStyle.Bold, Color.White, False) With {.Title = "Quantity"}},
            {"frmPopupMessage", Function()
                                    Dim frm As New CustomControl.frmPopupMessage("Table 12", "Print the bill now?", Color.White, Color.FromArgb(40, 60, 110),
                                                                                 Color.SteelBlue, CustomControl.fsButton.Themes.LiquidChromeXP, "Arial", 14,
                                                                                 FontStyle.Bold, Color.White, True)
                                    frm.initYesNo()
                                    frm.ButtonText(3, "Later")
                                    Return frm
                                End Function}
        }
    End Module
End Namespace
