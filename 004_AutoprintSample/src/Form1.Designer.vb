Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents stop_Button As System.Windows.Forms.Button
    Private WithEvents start_Button As System.Windows.Forms.Button
    Public WithEvents failed_Converted_Count_Label As System.Windows.Forms.Label
    Private WithEvents label6 As System.Windows.Forms.Label
    Public WithEvents converted_Count_Label As System.Windows.Forms.Label
    Private WithEvents label3 As System.Windows.Forms.Label
    Public WithEvents result_RichTextBox As System.Windows.Forms.RichTextBox
    Private WithEvents mainMenu1 As System.Windows.Forms.MainMenu
    Private WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Private WithEvents viewLog_Button As System.Windows.Forms.Button
    Private WithEvents label10 As System.Windows.Forms.Label
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents label11 As System.Windows.Forms.Label
    Private WithEvents output_Dir_TextBox As System.Windows.Forms.TextBox
    Private WithEvents output_Dir_Button As System.Windows.Forms.Button
    Private WithEvents printingPreferences_Button As System.Windows.Forms.Button
    Private WithEvents label8 As System.Windows.Forms.Label
    Private WithEvents label7 As System.Windows.Forms.Label
    Private WithEvents label5 As System.Windows.Forms.Label
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents printer_ComboBox As System.Windows.Forms.ComboBox
    Private WithEvents log_File_TextBox As System.Windows.Forms.TextBox
    Private WithEvents log_File_Button As System.Windows.Forms.Button
    Private WithEvents failed_Dir_TextBox As System.Windows.Forms.TextBox
    Private WithEvents failed_Dir_Button As System.Windows.Forms.Button
    Private WithEvents proc_Dir_TextBox As System.Windows.Forms.TextBox
    Private WithEvents proc_Dir_Button As System.Windows.Forms.Button
    Private WithEvents input_Dir_TextBox As System.Windows.Forms.TextBox
    Private WithEvents input_Dir_Button As System.Windows.Forms.Button
    Private WithEvents help_pictureBox As System.Windows.Forms.PictureBox
    Private WithEvents label9 As System.Windows.Forms.Label
    Private WithEvents profile_ComboBox As System.Windows.Forms.ComboBox
    '''<summary>
    ''' Required designer variable.
    '''</summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "VB6 Form Initialize"

    Friend WithEvents menuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents menuItem4 As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.menuItem3 = New System.Windows.Forms.MenuItem()
        Me.menuItem4 = New System.Windows.Forms.MenuItem()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.label2 = New System.Windows.Forms.Label()
        Me.stop_Button = New System.Windows.Forms.Button()
        Me.start_Button = New System.Windows.Forms.Button()
        Me.failed_Converted_Count_Label = New System.Windows.Forms.Label()
        Me.label6 = New System.Windows.Forms.Label()
        Me.converted_Count_Label = New System.Windows.Forms.Label()
        Me.label3 = New System.Windows.Forms.Label()
        Me.result_RichTextBox = New System.Windows.Forms.RichTextBox()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.viewLog_Button = New System.Windows.Forms.Button()
        Me.label10 = New System.Windows.Forms.Label()
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.label9 = New System.Windows.Forms.Label()
        Me.label11 = New System.Windows.Forms.Label()
        Me.output_Dir_TextBox = New System.Windows.Forms.TextBox()
        Me.profile_ComboBox = New System.Windows.Forms.ComboBox()
        Me.output_Dir_Button = New System.Windows.Forms.Button()
        Me.printingPreferences_Button = New System.Windows.Forms.Button()
        Me.label8 = New System.Windows.Forms.Label()
        Me.label7 = New System.Windows.Forms.Label()
        Me.label5 = New System.Windows.Forms.Label()
        Me.label4 = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.printer_ComboBox = New System.Windows.Forms.ComboBox()
        Me.log_File_TextBox = New System.Windows.Forms.TextBox()
        Me.log_File_Button = New System.Windows.Forms.Button()
        Me.failed_Dir_TextBox = New System.Windows.Forms.TextBox()
        Me.failed_Dir_Button = New System.Windows.Forms.Button()
        Me.proc_Dir_TextBox = New System.Windows.Forms.TextBox()
        Me.proc_Dir_Button = New System.Windows.Forms.Button()
        Me.input_Dir_TextBox = New System.Windows.Forms.TextBox()
        Me.input_Dir_Button = New System.Windows.Forms.Button()
        Me.help_pictureBox = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panel1.SuspendLayout()
        CType(Me.help_pictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'menuItem3
        '
        Me.menuItem3.Index = -1
        Me.menuItem3.Text = "On&line Help"
        '
        'menuItem4
        '
        Me.menuItem4.Index = -1
        Me.menuItem4.Text = "&About"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(15, 5)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(194, 52)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'label2
        '
        Me.label2.Location = New System.Drawing.Point(213, 2)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(346, 76)
        Me.label2.TabIndex = 3
        Me.label2.Text = resources.GetString("label2.Text")
        '
        'stop_Button
        '
        Me.stop_Button.Enabled = False
        Me.stop_Button.Location = New System.Drawing.Point(512, 269)
        Me.stop_Button.Name = "stop_Button"
        Me.stop_Button.Size = New System.Drawing.Size(75, 21)
        Me.stop_Button.TabIndex = 30
        Me.stop_Button.Text = "Stop"
        Me.stop_Button.UseVisualStyleBackColor = True
        '
        'start_Button
        '
        Me.start_Button.Enabled = False
        Me.start_Button.Location = New System.Drawing.Point(422, 269)
        Me.start_Button.Name = "start_Button"
        Me.start_Button.Size = New System.Drawing.Size(75, 21)
        Me.start_Button.TabIndex = 29
        Me.start_Button.Text = "Start"
        Me.start_Button.UseVisualStyleBackColor = True
        '
        'failed_Converted_Count_Label
        '
        Me.failed_Converted_Count_Label.AutoSize = True
        Me.failed_Converted_Count_Label.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.failed_Converted_Count_Label.Location = New System.Drawing.Point(218, 274)
        Me.failed_Converted_Count_Label.Name = "failed_Converted_Count_Label"
        Me.failed_Converted_Count_Label.Size = New System.Drawing.Size(14, 13)
        Me.failed_Converted_Count_Label.TabIndex = 28
        Me.failed_Converted_Count_Label.Text = "0"
        '
        'label6
        '
        Me.label6.AutoSize = True
        Me.label6.Location = New System.Drawing.Point(175, 274)
        Me.label6.Name = "label6"
        Me.label6.Size = New System.Drawing.Size(38, 13)
        Me.label6.TabIndex = 27
        Me.label6.Text = "Failed:"
        '
        'converted_Count_Label
        '
        Me.converted_Count_Label.AutoSize = True
        Me.converted_Count_Label.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.converted_Count_Label.Location = New System.Drawing.Point(82, 274)
        Me.converted_Count_Label.Name = "converted_Count_Label"
        Me.converted_Count_Label.Size = New System.Drawing.Size(14, 13)
        Me.converted_Count_Label.TabIndex = 26
        Me.converted_Count_Label.Text = "0"
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(19, 274)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(59, 13)
        Me.label3.TabIndex = 25
        Me.label3.Text = "Converted:"
        '
        'result_RichTextBox
        '
        Me.result_RichTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.result_RichTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.result_RichTextBox.HideSelection = False
        Me.result_RichTextBox.Location = New System.Drawing.Point(15, 314)
        Me.result_RichTextBox.Name = "result_RichTextBox"
        Me.result_RichTextBox.ReadOnly = True
        Me.result_RichTextBox.Size = New System.Drawing.Size(587, 205)
        Me.result_RichTextBox.TabIndex = 24
        Me.result_RichTextBox.Text = ""
        Me.result_RichTextBox.WordWrap = False
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem2})
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 0
        Me.MenuItem2.Text = "&About"
        '
        'viewLog_Button
        '
        Me.viewLog_Button.Enabled = False
        Me.viewLog_Button.Location = New System.Drawing.Point(330, 270)
        Me.viewLog_Button.Name = "viewLog_Button"
        Me.viewLog_Button.Size = New System.Drawing.Size(75, 21)
        Me.viewLog_Button.TabIndex = 31
        Me.viewLog_Button.Text = "View Log"
        Me.viewLog_Button.UseVisualStyleBackColor = True
        '
        'label10
        '
        Me.label10.AutoSize = True
        Me.label10.Location = New System.Drawing.Point(19, 295)
        Me.label10.Name = "label10"
        Me.label10.Size = New System.Drawing.Size(52, 13)
        Me.label10.TabIndex = 32
        Me.label10.Text = "Event log"
        '
        'panel1
        '
        Me.panel1.Controls.Add(Me.label9)
        Me.panel1.Controls.Add(Me.label11)
        Me.panel1.Controls.Add(Me.output_Dir_TextBox)
        Me.panel1.Controls.Add(Me.profile_ComboBox)
        Me.panel1.Controls.Add(Me.output_Dir_Button)
        Me.panel1.Controls.Add(Me.printingPreferences_Button)
        Me.panel1.Controls.Add(Me.label8)
        Me.panel1.Controls.Add(Me.label7)
        Me.panel1.Controls.Add(Me.label5)
        Me.panel1.Controls.Add(Me.label4)
        Me.panel1.Controls.Add(Me.label1)
        Me.panel1.Controls.Add(Me.printer_ComboBox)
        Me.panel1.Controls.Add(Me.log_File_TextBox)
        Me.panel1.Controls.Add(Me.log_File_Button)
        Me.panel1.Controls.Add(Me.failed_Dir_TextBox)
        Me.panel1.Controls.Add(Me.failed_Dir_Button)
        Me.panel1.Controls.Add(Me.proc_Dir_TextBox)
        Me.panel1.Controls.Add(Me.proc_Dir_Button)
        Me.panel1.Controls.Add(Me.input_Dir_TextBox)
        Me.panel1.Controls.Add(Me.input_Dir_Button)
        Me.panel1.Location = New System.Drawing.Point(15, 71)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(587, 192)
        Me.panel1.TabIndex = 33
        '
        'label9
        '
        Me.label9.AutoSize = True
        Me.label9.Location = New System.Drawing.Point(4, 35)
        Me.label9.Name = "label9"
        Me.label9.Size = New System.Drawing.Size(105, 13)
        Me.label9.TabIndex = 43
        Me.label9.Text = "Select Printer Profile:"
        '
        'label11
        '
        Me.label11.AutoSize = True
        Me.label11.Location = New System.Drawing.Point(4, 87)
        Me.label11.Name = "label11"
        Me.label11.Size = New System.Drawing.Size(129, 13)
        Me.label11.TabIndex = 37
        Me.label11.Text = "Converted (Output) folder:"
        '
        'output_Dir_TextBox
        '
        Me.output_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.output_Dir_TextBox.Location = New System.Drawing.Point(141, 85)
        Me.output_Dir_TextBox.Name = "output_Dir_TextBox"
        Me.output_Dir_TextBox.Size = New System.Drawing.Size(318, 20)
        Me.output_Dir_TextBox.TabIndex = 35
        Me.output_Dir_TextBox.TabStop = False
        '
        'profile_ComboBox
        '
        Me.profile_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.profile_ComboBox.FormattingEnabled = True
        Me.profile_ComboBox.Location = New System.Drawing.Point(141, 32)
        Me.profile_ComboBox.Name = "profile_ComboBox"
        Me.profile_ComboBox.Size = New System.Drawing.Size(318, 21)
        Me.profile_ComboBox.TabIndex = 42
        '
        'output_Dir_Button
        '
        Me.output_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.output_Dir_Button.Location = New System.Drawing.Point(468, 85)
        Me.output_Dir_Button.Margin = New System.Windows.Forms.Padding(0)
        Me.output_Dir_Button.Name = "output_Dir_Button"
        Me.output_Dir_Button.Size = New System.Drawing.Size(108, 21)
        Me.output_Dir_Button.TabIndex = 36
        Me.output_Dir_Button.Text = "Browse"
        Me.output_Dir_Button.UseVisualStyleBackColor = True
        '
        'printingPreferences_Button
        '
        Me.printingPreferences_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.printingPreferences_Button.Location = New System.Drawing.Point(468, 5)
        Me.printingPreferences_Button.Margin = New System.Windows.Forms.Padding(0)
        Me.printingPreferences_Button.Name = "printingPreferences_Button"
        Me.printingPreferences_Button.Size = New System.Drawing.Size(108, 21)
        Me.printingPreferences_Button.TabIndex = 34
        Me.printingPreferences_Button.Text = "Printing Preferences"
        Me.printingPreferences_Button.UseVisualStyleBackColor = True
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(4, 165)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(44, 13)
        Me.label8.TabIndex = 33
        Me.label8.Text = "Log file:"
        '
        'label7
        '
        Me.label7.AutoSize = True
        Me.label7.Location = New System.Drawing.Point(4, 139)
        Me.label7.Name = "label7"
        Me.label7.Size = New System.Drawing.Size(67, 13)
        Me.label7.TabIndex = 32
        Me.label7.Text = "Failed folder:"
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(4, 113)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(89, 13)
        Me.label5.TabIndex = 31
        Me.label5.Text = "Processed folder:"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(4, 61)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(63, 13)
        Me.label4.TabIndex = 30
        Me.label4.Text = "Input folder:"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(4, 9)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(73, 13)
        Me.label1.TabIndex = 29
        Me.label1.Text = "Select Printer:"
        '
        'printer_ComboBox
        '
        Me.printer_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.printer_ComboBox.FormattingEnabled = True
        Me.printer_ComboBox.Location = New System.Drawing.Point(141, 5)
        Me.printer_ComboBox.Name = "printer_ComboBox"
        Me.printer_ComboBox.Size = New System.Drawing.Size(318, 21)
        Me.printer_ComboBox.TabIndex = 28
        '
        'log_File_TextBox
        '
        Me.log_File_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.log_File_TextBox.Location = New System.Drawing.Point(141, 162)
        Me.log_File_TextBox.Name = "log_File_TextBox"
        Me.log_File_TextBox.Size = New System.Drawing.Size(318, 20)
        Me.log_File_TextBox.TabIndex = 19
        Me.log_File_TextBox.TabStop = False
        '
        'log_File_Button
        '
        Me.log_File_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.log_File_Button.Location = New System.Drawing.Point(468, 161)
        Me.log_File_Button.Name = "log_File_Button"
        Me.log_File_Button.Size = New System.Drawing.Size(108, 21)
        Me.log_File_Button.TabIndex = 20
        Me.log_File_Button.Text = "Browse"
        Me.log_File_Button.UseVisualStyleBackColor = True
        '
        'failed_Dir_TextBox
        '
        Me.failed_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.failed_Dir_TextBox.Location = New System.Drawing.Point(141, 136)
        Me.failed_Dir_TextBox.Name = "failed_Dir_TextBox"
        Me.failed_Dir_TextBox.Size = New System.Drawing.Size(318, 20)
        Me.failed_Dir_TextBox.TabIndex = 16
        Me.failed_Dir_TextBox.TabStop = False
        '
        'failed_Dir_Button
        '
        Me.failed_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.failed_Dir_Button.Location = New System.Drawing.Point(468, 136)
        Me.failed_Dir_Button.Name = "failed_Dir_Button"
        Me.failed_Dir_Button.Size = New System.Drawing.Size(108, 21)
        Me.failed_Dir_Button.TabIndex = 17
        Me.failed_Dir_Button.Text = "Browse"
        Me.failed_Dir_Button.UseVisualStyleBackColor = True
        '
        'proc_Dir_TextBox
        '
        Me.proc_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.proc_Dir_TextBox.Location = New System.Drawing.Point(141, 110)
        Me.proc_Dir_TextBox.Name = "proc_Dir_TextBox"
        Me.proc_Dir_TextBox.Size = New System.Drawing.Size(318, 20)
        Me.proc_Dir_TextBox.TabIndex = 13
        Me.proc_Dir_TextBox.TabStop = False
        '
        'proc_Dir_Button
        '
        Me.proc_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.proc_Dir_Button.Location = New System.Drawing.Point(468, 110)
        Me.proc_Dir_Button.Name = "proc_Dir_Button"
        Me.proc_Dir_Button.Size = New System.Drawing.Size(108, 21)
        Me.proc_Dir_Button.TabIndex = 14
        Me.proc_Dir_Button.Text = "Browse"
        Me.proc_Dir_Button.UseVisualStyleBackColor = True
        '
        'input_Dir_TextBox
        '
        Me.input_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.input_Dir_TextBox.Location = New System.Drawing.Point(141, 59)
        Me.input_Dir_TextBox.Name = "input_Dir_TextBox"
        Me.input_Dir_TextBox.Size = New System.Drawing.Size(318, 20)
        Me.input_Dir_TextBox.TabIndex = 7
        Me.input_Dir_TextBox.TabStop = False
        '
        'input_Dir_Button
        '
        Me.input_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.input_Dir_Button.Location = New System.Drawing.Point(468, 59)
        Me.input_Dir_Button.Margin = New System.Windows.Forms.Padding(0)
        Me.input_Dir_Button.Name = "input_Dir_Button"
        Me.input_Dir_Button.Size = New System.Drawing.Size(108, 21)
        Me.input_Dir_Button.TabIndex = 8
        Me.input_Dir_Button.Text = "Browse"
        Me.input_Dir_Button.UseVisualStyleBackColor = True
        '
        'help_pictureBox
        '
        Me.help_pictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.help_pictureBox.Image = CType(resources.GetObject("help_pictureBox.Image"), System.Drawing.Image)
        Me.help_pictureBox.Location = New System.Drawing.Point(588, 523)
        Me.help_pictureBox.Name = "help_pictureBox"
        Me.help_pictureBox.Size = New System.Drawing.Size(25, 25)
        Me.help_pictureBox.TabIndex = 35
        Me.help_pictureBox.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(616, 551)
        Me.Controls.Add(Me.help_pictureBox)
        Me.Controls.Add(Me.panel1)
        Me.Controls.Add(Me.label10)
        Me.Controls.Add(Me.viewLog_Button)
        Me.Controls.Add(Me.stop_Button)
        Me.Controls.Add(Me.start_Button)
        Me.Controls.Add(Me.failed_Converted_Count_Label)
        Me.Controls.Add(Me.label6)
        Me.Controls.Add(Me.converted_Count_Label)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.result_RichTextBox)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.mainMenu1
        Me.Name = "Form1"
        Me.Text = "Auto-print VB.NET Sample for 32 bit"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panel1.ResumeLayout(False)
        Me.panel1.PerformLayout()
        CType(Me.help_pictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
