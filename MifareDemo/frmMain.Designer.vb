Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents cboPorts As System.Windows.Forms.ComboBox
    Friend WithEvents chkExtOnly As System.Windows.Forms.CheckBox
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents chkSendKey As System.Windows.Forms.CheckBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents TimerPlugin As System.Windows.Forms.Timer
    Friend WithEvents labCaption6 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents labCaption5 As System.Windows.Forms.Label
    Friend WithEvents txtHex As System.Windows.Forms.TextBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cboBlock As System.Windows.Forms.ComboBox
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtView As System.Windows.Forms.TextBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents txtKey As System.Windows.Forms.TextBox
    Friend WithEvents labCaption1 As System.Windows.Forms.Label
    Friend WithEvents optKeyTypeB As System.Windows.Forms.RadioButton
    Friend WithEvents optKeyTypeA As System.Windows.Forms.RadioButton
    Friend WithEvents cboSector As System.Windows.Forms.ComboBox
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents labCardSN As System.Windows.Forms.Label
    Friend WithEvents labCaption2 As System.Windows.Forms.Label
    Friend WithEvents labCaption3 As System.Windows.Forms.Label
    Friend WithEvents optHex As System.Windows.Forms.RadioButton
    Friend WithEvents optASCII As System.Windows.Forms.RadioButton
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents labCaption As System.Windows.Forms.Label
    Friend WithEvents cboSaveSector As System.Windows.Forms.ComboBox
    Friend WithEvents optSaveKeyTypeB As System.Windows.Forms.RadioButton
    Friend WithEvents optSaveKeyTypeA As System.Windows.Forms.RadioButton
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents labCaption4 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtSendKey As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Button4 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.chkExtOnly = New System.Windows.Forms.CheckBox
        Me.cboPorts = New System.Windows.Forms.ComboBox
        Me.txtView = New System.Windows.Forms.TextBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.chkSendKey = New System.Windows.Forms.CheckBox
        Me.txtSendKey = New System.Windows.Forms.TextBox
        Me.Button11 = New System.Windows.Forms.Button
        Me.Button10 = New System.Windows.Forms.Button
        Me.Button12 = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.Button15 = New System.Windows.Forms.Button
        Me.labCaption1 = New System.Windows.Forms.Label
        Me.cboSector = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.optKeyTypeB = New System.Windows.Forms.RadioButton
        Me.optKeyTypeA = New System.Windows.Forms.RadioButton
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.labCaption5 = New System.Windows.Forms.Label
        Me.Button18 = New System.Windows.Forms.Button
        Me.Button17 = New System.Windows.Forms.Button
        Me.Button16 = New System.Windows.Forms.Button
        Me.Button6 = New System.Windows.Forms.Button
        Me.Label7 = New System.Windows.Forms.Label
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtHex = New System.Windows.Forms.TextBox
        Me.labCaption3 = New System.Windows.Forms.Label
        Me.labCaption2 = New System.Windows.Forms.Label
        Me.labCardSN = New System.Windows.Forms.Label
        Me.cboBlock = New System.Windows.Forms.ComboBox
        Me.Button8 = New System.Windows.Forms.Button
        Me.Button7 = New System.Windows.Forms.Button
        Me.optASCII = New System.Windows.Forms.RadioButton
        Me.optHex = New System.Windows.Forms.RadioButton
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.txtKey = New System.Windows.Forms.TextBox
        Me.labCaption6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Button9 = New System.Windows.Forms.Button
        Me.Label8 = New System.Windows.Forms.Label
        Me.optSaveKeyTypeB = New System.Windows.Forms.RadioButton
        Me.optSaveKeyTypeA = New System.Windows.Forms.RadioButton
        Me.cboSaveSector = New System.Windows.Forms.ComboBox
        Me.labCaption4 = New System.Windows.Forms.Label
        Me.Button14 = New System.Windows.Forms.Button
        Me.Button13 = New System.Windows.Forms.Button
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.labCaption = New System.Windows.Forms.Label
        Me.TimerPlugin = New System.Windows.Forms.Timer
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(0, 25)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(248, 239)
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Button4)
        Me.TabPage1.Controls.Add(Me.Button3)
        Me.TabPage1.Controls.Add(Me.chkExtOnly)
        Me.TabPage1.Controls.Add(Me.cboPorts)
        Me.TabPage1.Controls.Add(Me.txtView)
        Me.TabPage1.Controls.Add(Me.Button2)
        Me.TabPage1.Controls.Add(Me.Button1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Size = New System.Drawing.Size(240, 211)
        Me.TabPage1.Text = "RS232"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(161, 157)
        Me.Button4.Size = New System.Drawing.Size(72, 24)
        Me.Button4.Text = "Clear"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(161, 184)
        Me.Button3.Size = New System.Drawing.Size(72, 24)
        Me.Button3.Text = "Exit"
        '
        'chkExtOnly
        '
        Me.chkExtOnly.Checked = True
        Me.chkExtOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExtOnly.Location = New System.Drawing.Point(128, 128)
        Me.chkExtOnly.Size = New System.Drawing.Size(90, 20)
        Me.chkExtOnly.Text = "External"
        Me.chkExtOnly.Visible = False
        '
        'cboPorts
        '
        Me.cboPorts.Location = New System.Drawing.Point(6, 158)
        Me.cboPorts.Size = New System.Drawing.Size(128, 23)
        '
        'txtView
        '
        Me.txtView.Location = New System.Drawing.Point(5, 4)
        Me.txtView.Multiline = True
        Me.txtView.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtView.Size = New System.Drawing.Size(228, 148)
        Me.txtView.Text = ""
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(80, 184)
        Me.Button2.Size = New System.Drawing.Size(72, 24)
        Me.Button2.Text = "Close Port"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(5, 184)
        Me.Button1.Size = New System.Drawing.Size(72, 24)
        Me.Button1.Text = "Auto Scan"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.chkSendKey)
        Me.TabPage2.Controls.Add(Me.txtSendKey)
        Me.TabPage2.Controls.Add(Me.Button11)
        Me.TabPage2.Controls.Add(Me.Button10)
        Me.TabPage2.Controls.Add(Me.Button12)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.Button15)
        Me.TabPage2.Controls.Add(Me.labCaption1)
        Me.TabPage2.Controls.Add(Me.cboSector)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Controls.Add(Me.Label1)
        Me.TabPage2.Controls.Add(Me.optKeyTypeB)
        Me.TabPage2.Controls.Add(Me.optKeyTypeA)
        Me.TabPage2.Controls.Add(Me.PictureBox3)
        Me.TabPage2.Controls.Add(Me.PictureBox2)
        Me.TabPage2.Controls.Add(Me.PictureBox1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 21)
        Me.TabPage2.Size = New System.Drawing.Size(240, 214)
        Me.TabPage2.Text = "Request"
        '
        'chkSendKey
        '
        Me.chkSendKey.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular)
        Me.chkSendKey.Location = New System.Drawing.Point(38, 155)
        Me.chkSendKey.Size = New System.Drawing.Size(77, 20)
        Me.chkSendKey.Text = "Send Key"
        '
        'txtSendKey
        '
        Me.txtSendKey.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
        Me.txtSendKey.Location = New System.Drawing.Point(122, 155)
        Me.txtSendKey.MaxLength = 12
        Me.txtSendKey.Size = New System.Drawing.Size(112, 21)
        Me.txtSendKey.Text = "FFFFFFFFFFFF"
        '
        'Button11
        '
        Me.Button11.Location = New System.Drawing.Point(122, 42)
        Me.Button11.Size = New System.Drawing.Size(90, 19)
        Me.Button11.Text = "Anti-collision"
        '
        'Button10
        '
        Me.Button10.Location = New System.Drawing.Point(122, 6)
        Me.Button10.Size = New System.Drawing.Size(90, 19)
        Me.Button10.Text = "Request"
        '
        'Button12
        '
        Me.Button12.Location = New System.Drawing.Point(122, 77)
        Me.Button12.Size = New System.Drawing.Size(90, 19)
        Me.Button12.Text = "Select Card"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(3, 182)
        Me.Label4.Size = New System.Drawing.Size(116, 14)
        Me.Label4.Text = "Label4"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button15
        '
        Me.Button15.Location = New System.Drawing.Point(122, 179)
        Me.Button15.Size = New System.Drawing.Size(90, 19)
        Me.Button15.Text = "Authenticate"
        '
        'labCaption1
        '
        Me.labCaption1.Location = New System.Drawing.Point(68, 115)
        Me.labCaption1.Size = New System.Drawing.Size(51, 16)
        Me.labCaption1.Text = "Sector"
        Me.labCaption1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cboSector
        '
        Me.cboSector.Location = New System.Drawing.Point(121, 112)
        Me.cboSector.Size = New System.Drawing.Size(90, 23)
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(3, 79)
        Me.Label3.Size = New System.Drawing.Size(116, 14)
        Me.Label3.Text = "Label3"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(3, 44)
        Me.Label2.Size = New System.Drawing.Size(116, 14)
        Me.Label2.Text = "Label2"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(3, 8)
        Me.Label1.Size = New System.Drawing.Size(116, 14)
        Me.Label1.Text = "Label1"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'optKeyTypeB
        '
        Me.optKeyTypeB.Location = New System.Drawing.Point(177, 134)
        Me.optKeyTypeB.Size = New System.Drawing.Size(56, 23)
        Me.optKeyTypeB.Text = "Key B"
        '
        'optKeyTypeA
        '
        Me.optKeyTypeA.Checked = True
        Me.optKeyTypeA.Location = New System.Drawing.Point(120, 134)
        Me.optKeyTypeA.Size = New System.Drawing.Size(56, 23)
        Me.optKeyTypeA.Text = "Key A"
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(158, 97)
        Me.PictureBox3.Size = New System.Drawing.Size(18, 18)
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(158, 62)
        Me.PictureBox2.Size = New System.Drawing.Size(18, 18)
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(158, 26)
        Me.PictureBox1.Size = New System.Drawing.Size(18, 18)
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.labCaption5)
        Me.TabPage3.Controls.Add(Me.Button18)
        Me.TabPage3.Controls.Add(Me.Button17)
        Me.TabPage3.Controls.Add(Me.Button16)
        Me.TabPage3.Controls.Add(Me.Button6)
        Me.TabPage3.Controls.Add(Me.Label7)
        Me.TabPage3.Controls.Add(Me.txtValue)
        Me.TabPage3.Controls.Add(Me.Label6)
        Me.TabPage3.Controls.Add(Me.txtHex)
        Me.TabPage3.Controls.Add(Me.labCaption3)
        Me.TabPage3.Controls.Add(Me.labCaption2)
        Me.TabPage3.Controls.Add(Me.labCardSN)
        Me.TabPage3.Controls.Add(Me.cboBlock)
        Me.TabPage3.Controls.Add(Me.Button8)
        Me.TabPage3.Controls.Add(Me.Button7)
        Me.TabPage3.Controls.Add(Me.optASCII)
        Me.TabPage3.Controls.Add(Me.optHex)
        Me.TabPage3.Location = New System.Drawing.Point(4, 21)
        Me.TabPage3.Size = New System.Drawing.Size(240, 214)
        Me.TabPage3.Text = "Blocks"
        '
        'labCaption5
        '
        Me.labCaption5.Location = New System.Drawing.Point(8, 144)
        Me.labCaption5.Size = New System.Drawing.Size(48, 16)
        Me.labCaption5.Text = "Value"
        '
        'Button18
        '
        Me.Button18.Enabled = False
        Me.Button18.Location = New System.Drawing.Point(181, 165)
        Me.Button18.Size = New System.Drawing.Size(56, 20)
        Me.Button18.Text = "Read"
        '
        'Button17
        '
        Me.Button17.Enabled = False
        Me.Button17.Location = New System.Drawing.Point(123, 165)
        Me.Button17.Size = New System.Drawing.Size(56, 20)
        Me.Button17.Text = "Dec."
        '
        'Button16
        '
        Me.Button16.Enabled = False
        Me.Button16.Location = New System.Drawing.Point(65, 165)
        Me.Button16.Size = New System.Drawing.Size(56, 20)
        Me.Button16.Text = "Inc."
        '
        'Button6
        '
        Me.Button6.Enabled = False
        Me.Button6.Location = New System.Drawing.Point(7, 165)
        Me.Button6.Size = New System.Drawing.Size(56, 20)
        Me.Button6.Text = "Format"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(16, 186)
        Me.Label7.Size = New System.Drawing.Size(216, 14)
        Me.Label7.Text = "Label7"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtValue
        '
        Me.txtValue.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular)
        Me.txtValue.Location = New System.Drawing.Point(65, 141)
        Me.txtValue.MaxLength = 10
        Me.txtValue.Size = New System.Drawing.Size(168, 20)
        Me.txtValue.Text = ""
        Me.txtValue.WordWrap = False
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 109)
        Me.Label6.Size = New System.Drawing.Size(216, 14)
        Me.Label6.Text = "Label6"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHex
        '
        Me.txtHex.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular)
        Me.txtHex.Location = New System.Drawing.Point(3, 64)
        Me.txtHex.Size = New System.Drawing.Size(234, 20)
        Me.txtHex.Text = "12345678901234567890123456789012"
        Me.txtHex.WordWrap = False
        '
        'labCaption3
        '
        Me.labCaption3.Location = New System.Drawing.Point(112, 27)
        Me.labCaption3.Size = New System.Drawing.Size(37, 16)
        Me.labCaption3.Text = "Block"
        '
        'labCaption2
        '
        Me.labCaption2.Location = New System.Drawing.Point(8, 27)
        Me.labCaption2.Size = New System.Drawing.Size(88, 16)
        Me.labCaption2.Text = "Sector"
        '
        'labCardSN
        '
        Me.labCardSN.Location = New System.Drawing.Point(8, 8)
        Me.labCardSN.Size = New System.Drawing.Size(224, 16)
        Me.labCardSN.Text = "Card S/N:"
        '
        'cboBlock
        '
        Me.cboBlock.Location = New System.Drawing.Point(160, 24)
        Me.cboBlock.Size = New System.Drawing.Size(72, 23)
        '
        'Button8
        '
        Me.Button8.Enabled = False
        Me.Button8.Location = New System.Drawing.Point(175, 86)
        Me.Button8.Size = New System.Drawing.Size(56, 20)
        Me.Button8.Text = "Write"
        '
        'Button7
        '
        Me.Button7.Enabled = False
        Me.Button7.Location = New System.Drawing.Point(119, 86)
        Me.Button7.Size = New System.Drawing.Size(56, 20)
        Me.Button7.Text = "Read"
        '
        'optASCII
        '
        Me.optASCII.Location = New System.Drawing.Point(10, 43)
        Me.optASCII.Size = New System.Drawing.Size(88, 24)
        Me.optASCII.Text = "ASCII"
        '
        'optHex
        '
        Me.optHex.Location = New System.Drawing.Point(112, 43)
        Me.optHex.Size = New System.Drawing.Size(88, 24)
        Me.optHex.Text = "Binary"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.txtKey)
        Me.TabPage4.Controls.Add(Me.labCaption6)
        Me.TabPage4.Controls.Add(Me.Label5)
        Me.TabPage4.Controls.Add(Me.Button9)
        Me.TabPage4.Controls.Add(Me.Label8)
        Me.TabPage4.Controls.Add(Me.optSaveKeyTypeB)
        Me.TabPage4.Controls.Add(Me.optSaveKeyTypeA)
        Me.TabPage4.Controls.Add(Me.cboSaveSector)
        Me.TabPage4.Controls.Add(Me.labCaption4)
        Me.TabPage4.Controls.Add(Me.Button14)
        Me.TabPage4.Controls.Add(Me.Button13)
        Me.TabPage4.Location = New System.Drawing.Point(4, 21)
        Me.TabPage4.Size = New System.Drawing.Size(240, 214)
        Me.TabPage4.Text = "Option"
        '
        'txtKey
        '
        Me.txtKey.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
        Me.txtKey.Location = New System.Drawing.Point(124, 33)
        Me.txtKey.MaxLength = 12
        Me.txtKey.Size = New System.Drawing.Size(112, 21)
        Me.txtKey.Text = "FFFFFFFFFFFF"
        '
        'labCaption6
        '
        Me.labCaption6.ForeColor = System.Drawing.Color.Blue
        Me.labCaption6.Location = New System.Drawing.Point(96, 139)
        Me.labCaption6.Size = New System.Drawing.Size(136, 16)
        Me.labCaption6.Text = "(Return to Auto-Mode)"
        Me.labCaption6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 118)
        Me.Label5.Size = New System.Drawing.Size(128, 14)
        Me.Label5.Text = "Label5"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button9
        '
        Me.Button9.Enabled = False
        Me.Button9.Location = New System.Drawing.Point(146, 112)
        Me.Button9.Size = New System.Drawing.Size(85, 24)
        Me.Button9.Text = "Halt"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(16, 88)
        Me.Label8.Size = New System.Drawing.Size(216, 16)
        Me.Label8.Text = "Label8"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'optSaveKeyTypeB
        '
        Me.optSaveKeyTypeB.Location = New System.Drawing.Point(65, 32)
        Me.optSaveKeyTypeB.Size = New System.Drawing.Size(56, 24)
        Me.optSaveKeyTypeB.Text = "Key B"
        '
        'optSaveKeyTypeA
        '
        Me.optSaveKeyTypeA.Checked = True
        Me.optSaveKeyTypeA.Location = New System.Drawing.Point(6, 32)
        Me.optSaveKeyTypeA.Size = New System.Drawing.Size(56, 24)
        Me.optSaveKeyTypeA.Text = "Key A"
        '
        'cboSaveSector
        '
        Me.cboSaveSector.Location = New System.Drawing.Point(48, 8)
        Me.cboSaveSector.Size = New System.Drawing.Size(84, 23)
        '
        'labCaption4
        '
        Me.labCaption4.Location = New System.Drawing.Point(8, 10)
        Me.labCaption4.Size = New System.Drawing.Size(37, 16)
        Me.labCaption4.Text = "Sector"
        '
        'Button14
        '
        Me.Button14.Location = New System.Drawing.Point(147, 56)
        Me.Button14.Size = New System.Drawing.Size(85, 24)
        Me.Button14.Text = "Save All  Key"
        '
        'Button13
        '
        Me.Button13.Location = New System.Drawing.Point(55, 56)
        Me.Button13.Size = New System.Drawing.Size(85, 24)
        Me.Button13.Text = "Save Key"
        '
        'labCaption
        '
        Me.labCaption.Location = New System.Drawing.Point(4, 267)
        Me.labCaption.Size = New System.Drawing.Size(235, 15)
        Me.labCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'TimerPlugin
        '
        Me.TimerPlugin.Interval = 10
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(250, 303)
        Me.Controls.Add(Me.labCaption)
        Me.Controls.Add(Me.TabControl1)
        Me.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = "Mifare Demo"

    End Sub
End Class
