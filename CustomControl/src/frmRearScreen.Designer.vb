Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRearScreen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LcdPanel2 = New CustomControl.LcdPanel()
        Me.LcdPanel1 = New CustomControl.LcdPanel()
        Me.UpSellView1 = New CustomControl.UpSellView()
        Me.CustomJournal1 = New CustomControl.CustomJournal()
        Me.SuspendLayout()
        '
        'LcdPanel2
        '
        Me.LcdPanel2.BackColor = System.Drawing.Color.Black
        Me.LcdPanel2.Cols = 20
        Me.LcdPanel2.ForeColor = System.Drawing.Color.Lime
        Me.LcdPanel2.Location = New System.Drawing.Point(2, 31)
        Me.LcdPanel2.Name = "LcdPanel2"
        Me.LcdPanel2.Size = New System.Drawing.Size(586, 27)
        Me.LcdPanel2.TabIndex = 2
        Me.LcdPanel2.Text = "Cash: $12.40"
        '
        'LcdPanel1
        '
        Me.LcdPanel1.BackColor = System.Drawing.Color.Black
        Me.LcdPanel1.Cols = 20
        Me.LcdPanel1.ForeColor = System.Drawing.Color.Lime
        Me.LcdPanel1.Location = New System.Drawing.Point(2, 1)
        Me.LcdPanel1.Name = "LcdPanel1"
        Me.LcdPanel1.Size = New System.Drawing.Size(586, 23)
        Me.LcdPanel1.TabIndex = 1
        Me.LcdPanel1.Text = "123"
        '
        'UpSellView1
        '
        Me.UpSellView1.BackColor = System.Drawing.Color.Black
        Me.UpSellView1.ItemFontSize = 12
        Me.UpSellView1.Location = New System.Drawing.Point(2, 79)
        Me.UpSellView1.MaxItems = 4
        Me.UpSellView1.Name = "UpSellView1"
        Me.UpSellView1.PictureDelay = 10
        Me.UpSellView1.Size = New System.Drawing.Size(596, 249)
        Me.UpSellView1.TabIndex = 3
        Me.UpSellView1.Text = "UpSellView1"
        Me.UpSellView1.Title = Nothing
        Me.UpSellView1.TitleFontSize = 12
        '
        'CustomJournal1
        '
        Me.CustomJournal1.AltSubTotalCurrencyString = ""
        Me.CustomJournal1.AltSubTotalExchRate = 0.0R
        Me.CustomJournal1.BillText = "Bill"
        Me.CustomJournal1.CHANGEText = "CHANGE"
        Me.CustomJournal1.CoversText = "Covers"
        Me.CustomJournal1.EnableRaisingEvents = True
        Me.CustomJournal1.EngineerModeText = "Engineer Mode"
        Me.CustomJournal1.JournalTextColour = System.Drawing.Color.Black
        Me.CustomJournal1.HeaderBackColour = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(168, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.CustomJournal1.HeaderFontName = "Microsoft Sans Serif"
        Me.CustomJournal1.HeaderFontSize = 8.25!
        Me.CustomJournal1.HeaderFontStyle = System.Drawing.FontStyle.Regular
        Me.CustomJournal1.HeaderSize = 40
        Me.CustomJournal1.HeaderTextColour = System.Drawing.Color.Black
        Me.CustomJournal1.HideRunningTotals = False
        Me.CustomJournal1.IsHandHeld = False
        Me.CustomJournal1.ItemSpace = 2
        Me.CustomJournal1.JournalFormat = CustomControl.CustomJournal.enumFormat.eStdJounal
        Me.CustomJournal1.KioskMode = False
        Me.CustomJournal1.LocalModeText = "Local Mode"
        Me.CustomJournal1.Location = New System.Drawing.Point(285, 50)
        Me.CustomJournal1.Mode = CustomControl.CustomJournal.eJournalMode.eNormal
        Me.CustomJournal1.ModeText = ""
        Me.CustomJournal1.MultiSelectMode = False
        Me.CustomJournal1.Name = "CustomJournal1"
        Me.CustomJournal1.NoTransactionText = "No Transaction"
        Me.CustomJournal1.SeatingArea = ""
        Me.CustomJournal1.SelectionSelectsCondiments = False
        Me.CustomJournal1.SHORTText = "SHORT"
        Me.CustomJournal1.ShowAdjustedTimes = False
        Me.CustomJournal1.ShowAltSubTotal = False
        Me.CustomJournal1.ShowScrollKeys = True
        Me.CustomJournal1.ShowSubTotal = True
        Me.CustomJournal1.ShowTransactionSelector = False
        Me.CustomJournal1.SideInfoWidth = 0
        Me.CustomJournal1.Size = New System.Drawing.Size(264, 241)
        Me.CustomJournal1.SubTotal = 0.0R
        Me.CustomJournal1.SubTotalAsChange = False
        Me.CustomJournal1.SubTotalCurrencyString = ""
        Me.CustomJournal1.SubTotalFontSize = 12.0!
        Me.CustomJournal1.SubTotalIsShortMedia = False
        Me.CustomJournal1.SuspendUpdate = False
        Me.CustomJournal1.TabIndex = 4
        Me.CustomJournal1.TableText = "Table"
        Me.CustomJournal1.TabText = "Tab"
        Me.CustomJournal1.Text = "CustomJournal1"
        Me.CustomJournal1.Training = False
        Me.CustomJournal1.TrainingTransactionText = "Training Transaction"
        Me.CustomJournal1.TransactionName = ""
        Me.CustomJournal1.TransactionOffsetNo = 0
        Me.CustomJournal1.TransactionType = CustomControl.CustomJournal.eTransType.eNone
        '
        'frmRearScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(600, 362)
        Me.ControlBox = False
        Me.Controls.Add(Me.CustomJournal1)
        Me.Controls.Add(Me.UpSellView1)
        Me.Controls.Add(Me.LcdPanel2)
        Me.Controls.Add(Me.LcdPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRearScreen"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LcdPanel1 As LcdPanel
    Friend WithEvents LcdPanel2 As LcdPanel
    Friend WithEvents UpSellView1 As UpSellView
    Friend WithEvents CustomJournal1 As CustomJournal
End Class
End Namespace
