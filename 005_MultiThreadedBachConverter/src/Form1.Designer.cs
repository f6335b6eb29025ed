namespace Multi_Threaded_Bach_Converter
{
    partial class Form1
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.label1 = new System.Windows.Forms.Label();
            this.richTextBox1 = new System.Windows.Forms.RichTextBox();
            this.listThread = new System.Windows.Forms.DataGridView();
            this.listID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listDirInput = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listDirConv = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listDirFailed = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Processed = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listPrinter = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.ProfileName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listConv = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listFailedConv = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.listStatus = new System.Windows.Forms.DataGridViewButtonColumn();
            this.listSetting = new System.Windows.Forms.DataGridViewButtonColumn();
            this.BILogo = new System.Windows.Forms.PictureBox();
            this.logRichTextBox = new System.Windows.Forms.RichTextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.log_File_TextBox = new System.Windows.Forms.TextBox();
            this.log_File_Button = new System.Windows.Forms.Button();
            this.help_pictureBox = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.listThread)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.BILogo)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.help_pictureBox)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(212, 30);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(293, 15);
            this.label1.TabIndex = 1;
            this.label1.Text = "QuateVio Multi-Threaded Converter for 32 bit";
            // 
            // richTextBox1
            // 
            this.richTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.richTextBox1.Location = new System.Drawing.Point(14, 70);
            this.richTextBox1.Name = "richTextBox1";
            this.richTextBox1.ReadOnly = true;
            this.richTextBox1.Size = new System.Drawing.Size(614, 102);
            this.richTextBox1.TabIndex = 3;
            this.richTextBox1.Text = resources.GetString("richTextBox1.Text");
            // 
            // listThread
            // 
            this.listThread.AllowUserToAddRows = false;
            this.listThread.AllowUserToDeleteRows = false;
            this.listThread.AllowUserToOrderColumns = true;
            this.listThread.AllowUserToResizeRows = false;
            this.listThread.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.listThread.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.listID,
            this.listDirInput,
            this.listDirConv,
            this.listDirFailed,
            this.Processed,
            this.listPrinter,
            this.ProfileName,
            this.listConv,
            this.listFailedConv,
            this.listStatus,
            this.listSetting});
            this.listThread.EnableHeadersVisualStyles = false;
            this.listThread.Location = new System.Drawing.Point(14, 158);
            this.listThread.MultiSelect = false;
            this.listThread.Name = "listThread";
            this.listThread.ReadOnly = true;
            this.listThread.RowHeadersVisible = false;
            this.listThread.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.listThread.ShowEditingIcon = false;
            this.listThread.Size = new System.Drawing.Size(614, 89);
            this.listThread.TabIndex = 5;
            this.listThread.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.listThread_CellContentClick);
            // 
            // listID
            // 
            this.listID.HeaderText = "id";
            this.listID.Name = "listID";
            this.listID.ReadOnly = true;
            this.listID.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.listID.Visible = false;
            this.listID.Width = 5;
            // 
            // listDirInput
            // 
            this.listDirInput.HeaderText = "Input folder";
            this.listDirInput.Name = "listDirInput";
            this.listDirInput.ReadOnly = true;
            this.listDirInput.Width = 200;
            // 
            // listDirConv
            // 
            this.listDirConv.HeaderText = "Converted";
            this.listDirConv.Name = "listDirConv";
            this.listDirConv.ReadOnly = true;
            this.listDirConv.Visible = false;
            // 
            // listDirFailed
            // 
            this.listDirFailed.HeaderText = "Failed";
            this.listDirFailed.Name = "listDirFailed";
            this.listDirFailed.ReadOnly = true;
            this.listDirFailed.Visible = false;
            // 
            // Processed
            // 
            this.Processed.HeaderText = "Processed";
            this.Processed.Name = "Processed";
            this.Processed.ReadOnly = true;
            this.Processed.Visible = false;
            // 
            // listPrinter
            // 
            this.listPrinter.HeaderText = "Printer";
            this.listPrinter.Name = "listPrinter";
            this.listPrinter.ReadOnly = true;
            this.listPrinter.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.listPrinter.Width = 150;
            // 
            // ProfileName
            // 
            this.ProfileName.HeaderText = "Profile";
            this.ProfileName.Name = "ProfileName";
            this.ProfileName.ReadOnly = true;
            this.ProfileName.Visible = false;
            // 
            // listConv
            // 
            this.listConv.HeaderText = "Converted";
            this.listConv.Name = "listConv";
            this.listConv.ReadOnly = true;
            this.listConv.Width = 70;
            // 
            // listFailedConv
            // 
            this.listFailedConv.HeaderText = "Failed";
            this.listFailedConv.Name = "listFailedConv";
            this.listFailedConv.ReadOnly = true;
            this.listFailedConv.Width = 50;
            // 
            // listStatus
            // 
            this.listStatus.HeaderText = "Status";
            this.listStatus.Name = "listStatus";
            this.listStatus.ReadOnly = true;
            this.listStatus.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.listStatus.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.listStatus.Width = 70;
            // 
            // listSetting
            // 
            this.listSetting.HeaderText = "Settings";
            this.listSetting.Name = "listSetting";
            this.listSetting.ReadOnly = true;
            this.listSetting.Width = 70;
            // 
            // BILogo
            // 
            this.BILogo.Image = ((System.Drawing.Image)(resources.GetObject("BILogo.Image")));
            this.BILogo.Location = new System.Drawing.Point(13, 13);
            this.BILogo.Name = "BILogo";
            this.BILogo.Size = new System.Drawing.Size(192, 50);
            this.BILogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.BILogo.TabIndex = 0;
            this.BILogo.TabStop = false;
            // 
            // logRichTextBox
            // 
            this.logRichTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.logRichTextBox.HideSelection = false;
            this.logRichTextBox.Location = new System.Drawing.Point(14, 293);
            this.logRichTextBox.Name = "logRichTextBox";
            this.logRichTextBox.ReadOnly = true;
            this.logRichTextBox.Size = new System.Drawing.Size(614, 143);
            this.logRichTextBox.TabIndex = 6;
            this.logRichTextBox.Text = "";
            this.logRichTextBox.WordWrap = false;
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(18, 263);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(44, 13);
            this.label8.TabIndex = 36;
            this.label8.Text = "Log file:";
            // 
            // log_File_TextBox
            // 
            this.log_File_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.log_File_TextBox.Location = new System.Drawing.Point(84, 260);
            this.log_File_TextBox.MaxLength = 260;
            this.log_File_TextBox.Name = "log_File_TextBox";
            this.log_File_TextBox.Size = new System.Drawing.Size(430, 20);
            this.log_File_TextBox.TabIndex = 34;
            this.log_File_TextBox.TabStop = false;
            // 
            // log_File_Button
            // 
            this.log_File_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.log_File_Button.Location = new System.Drawing.Point(520, 259);
            this.log_File_Button.Name = "log_File_Button";
            this.log_File_Button.Size = new System.Drawing.Size(108, 21);
            this.log_File_Button.TabIndex = 35;
            this.log_File_Button.Text = "Browse";
            this.log_File_Button.UseVisualStyleBackColor = true;
            this.log_File_Button.Click += new System.EventHandler(this.log_File_Button_Click);
            // 
            // help_pictureBox
            // 
            this.help_pictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.help_pictureBox.Image = ((System.Drawing.Image)(resources.GetObject("help_pictureBox.Image")));
            this.help_pictureBox.Location = new System.Drawing.Point(614, 442);
            this.help_pictureBox.Margin = new System.Windows.Forms.Padding(0);
            this.help_pictureBox.Name = "help_pictureBox";
            this.help_pictureBox.Size = new System.Drawing.Size(25, 25);
            this.help_pictureBox.TabIndex = 37;
            this.help_pictureBox.TabStop = false;
            this.help_pictureBox.Click += new System.EventHandler(this.help_pictureBox_Click);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(646, 473);
            this.Controls.Add(this.help_pictureBox);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.log_File_TextBox);
            this.Controls.Add(this.log_File_Button);
            this.Controls.Add(this.logRichTextBox);
            this.Controls.Add(this.listThread);
            this.Controls.Add(this.richTextBox1);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.BILogo);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.ShowIcon = false;
            this.Text = "QuateVio Multi-Threaded Converter C# Sample for 32 bit";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.listThread)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.BILogo)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.help_pictureBox)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.PictureBox BILogo;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.RichTextBox richTextBox1;
        private System.Windows.Forms.RichTextBox logRichTextBox;
        public System.Windows.Forms.DataGridView listThread;
        private System.Windows.Forms.DataGridViewTextBoxColumn listID;
        private System.Windows.Forms.DataGridViewTextBoxColumn listDirInput;
        private System.Windows.Forms.DataGridViewTextBoxColumn listDirConv;
        private System.Windows.Forms.DataGridViewTextBoxColumn listDirFailed;
        private System.Windows.Forms.DataGridViewTextBoxColumn Processed;
        private System.Windows.Forms.DataGridViewTextBoxColumn listPrinter;
        private System.Windows.Forms.DataGridViewTextBoxColumn ProfileName;
        private System.Windows.Forms.DataGridViewTextBoxColumn listConv;
        private System.Windows.Forms.DataGridViewTextBoxColumn listFailedConv;
        private System.Windows.Forms.DataGridViewButtonColumn listStatus;
        private System.Windows.Forms.DataGridViewButtonColumn listSetting;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.TextBox log_File_TextBox;
        private System.Windows.Forms.Button log_File_Button;
        private System.Windows.Forms.PictureBox help_pictureBox;

    }
}
