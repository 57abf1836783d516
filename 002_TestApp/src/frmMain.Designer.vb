Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    'TextBox for displaying data
    Friend WithEvents txtData As System.Windows.Forms.TextBox

    'OpenFileDialog for opening HTML files for testing
    Friend WithEvents OpenDialog As System.Windows.Forms.OpenFileDialog

    'Button for opening HTML files
    Friend WithEvents cmdOpen As System.Windows.Forms.Button

    'Display current charset
    Friend WithEvents lblCharset As System.Windows.Forms.Label

    'Descriptions
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label

    'Display current codepage and its state
    Friend WithEvents lblCodepage As System.Windows.Forms.Label
    Friend WithEvents lblCodepageState As System.Windows.Forms.Label

    'Button for invoking FontDialog
    Friend WithEvents cmdFont As System.Windows.Forms.Button

    'FontDialog for choosing an adequate font
    Friend WithEvents FontDialog As System.Windows.Forms.FontDialog

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.txtData = New System.Windows.Forms.TextBox
        Me.OpenDialog = New System.Windows.Forms.OpenFileDialog
        Me.cmdFont = New System.Windows.Forms.Button
        Me.FontDialog = New System.Windows.Forms.FontDialog
        Me.lblCharset = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblCodepage = New System.Windows.Forms.Label
        Me.lblCodepageState = New System.Windows.Forms.Label
        Me.cmdOpen = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtData
        '
        Me.txtData.AcceptsReturn = True
        Me.txtData.AcceptsTab = True
        Me.txtData.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtData.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtData.Location = New System.Drawing.Point(4, 64)
        Me.txtData.Multiline = True
        Me.txtData.Name = "txtData"
        Me.txtData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtData.Size = New System.Drawing.Size(714, 475)
        Me.txtData.TabIndex = 2
        Me.txtData.Text = ""
        '
        'OpenDialog
        '
        Me.OpenDialog.DefaultExt = "htm"
        '
        'cmdFont
        '
        Me.cmdFont.Location = New System.Drawing.Point(4, 32)
        Me.cmdFont.Name = "cmdFont"
        Me.cmdFont.Size = New System.Drawing.Size(124, 24)
        Me.cmdFont.TabIndex = 1
        Me.cmdFont.Text = "Select font..."
        '
        'lblCharset
        '
        Me.lblCharset.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCharset.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblCharset.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCharset.Location = New System.Drawing.Point(240, 8)
        Me.lblCharset.Name = "lblCharset"
        Me.lblCharset.Size = New System.Drawing.Size(128, 20)
        Me.lblCharset.TabIndex = 5
        Me.lblCharset.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCharset.UseMnemonic = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(176, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 20)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Charset:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(176, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 20)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Codepage:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCodepage
        '
        Me.lblCodepage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCodepage.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblCodepage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCodepage.Location = New System.Drawing.Point(240, 32)
        Me.lblCodepage.Name = "lblCodepage"
        Me.lblCodepage.Size = New System.Drawing.Size(128, 20)
        Me.lblCodepage.TabIndex = 8
        Me.lblCodepage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCodepage.UseMnemonic = False
        '
        'lblCodepageState
        '
        Me.lblCodepageState.Location = New System.Drawing.Point(376, 32)
        Me.lblCodepageState.Name = "lblCodepageState"
        Me.lblCodepageState.Size = New System.Drawing.Size(312, 20)
        Me.lblCodepageState.TabIndex = 9
        Me.lblCodepageState.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdOpen
        '
        Me.cmdOpen.Location = New System.Drawing.Point(4, 8)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(124, 24)
        Me.cmdOpen.TabIndex = 0
        Me.cmdOpen.Text = "Open HTML file..."
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(720, 541)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdOpen, Me.cmdFont, Me.lblCodepageState, Me.lblCharset, Me.lblCodepage, Me.Label2, Me.Label1, Me.txtData})
        Me.Name = "frmMain"
        Me.Text = "HTML to text"
        Me.ResumeLayout(False)

    End Sub

End Class
