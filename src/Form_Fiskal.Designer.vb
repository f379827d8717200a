<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form_Fiskal
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TSL_Status = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TSP1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.DGV_DOK_Paragon = New System.Windows.Forms.DataGridView()
        Me.Label_Paragon = New System.Windows.Forms.Label()
        Me.Label_ParOpis = New System.Windows.Forms.Label()
        Me.Label_kolejne = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.AxOICFiscalPrinter3 = New AxOICFiscalPrinterLib.AxOICFiscalPrinter()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSL_Status, Me.TSP1})
        Me.TSL_Status.Text = "Gotowy"
        Me.TSP1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.TSP1.Visible = False
        '
        'DGV_DOK_Paragon
        '
        Me.DGV_DOK_Paragon.AllowUserToAddRows = False
        Me.DGV_DOK_Paragon.AllowUserToDeleteRows = False
        Me.DGV_DOK_Paragon.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.DGV_DOK_Paragon.Location = New System.Drawing.Point(12, 35)
        Me.DGV_DOK_Paragon.ReadOnly = True
        Me.DGV_DOK_Paragon.Size = New System.Drawing.Size(660, 390)
        '
        'Label_Paragon, Label_ParOpis, Label_kolejne
        '
        Me.Label_Paragon.AutoSize = True
        Me.Label_Paragon.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!)
        Me.Label_Paragon.Location = New System.Drawing.Point(12, 120)
        Me.Label_Paragon.Visible = False
        Me.Label_ParOpis.AutoSize = True
        Me.Label_ParOpis.Location = New System.Drawing.Point(12, 90)
        Me.Label_ParOpis.Text = "Fiskalizacja dokumentu:"
        Me.Label_ParOpis.Visible = False
        Me.Label_kolejne.AutoSize = True
        Me.Label_kolejne.Location = New System.Drawing.Point(12, 10)
        '
        'Timer1, Timer2
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 1000
        '
        'AxOICFiscalPrinter3
        '
        Me.AxOICFiscalPrinter3.Name = "AxOICFiscalPrinter3"
        Me.AxOICFiscalPrinter3.Visible = False
        '
        'Form_Fiskal
        '
        Me.ClientSize = New System.Drawing.Size(684, 461)
        Me.Controls.Add(Me.DGV_DOK_Paragon)
        Me.Controls.Add(Me.Label_Paragon)
        Me.Controls.Add(Me.Label_ParOpis)
        Me.Controls.Add(Me.Label_kolejne)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.AxOICFiscalPrinter3)
        Me.Name = "Form_Fiskal"
        Me.Text = "Fiskalizator Novitus"
    End Sub

    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TSL_Status As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TSP1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents DGV_DOK_Paragon As System.Windows.Forms.DataGridView
    Friend WithEvents Label_Paragon As System.Windows.Forms.Label
    Friend WithEvents Label_ParOpis As System.Windows.Forms.Label
    Friend WithEvents Label_kolejne As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents AxOICFiscalPrinter3 As AxOICFiscalPrinterLib.AxOICFiscalPrinter
End Class
