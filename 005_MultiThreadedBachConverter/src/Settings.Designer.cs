namespace Multi_Threaded_Bach_Converter
{
    partial class Settings
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ComboBox printer_ComboBox;
        private System.Windows.Forms.TextBox input_Dir_TextBox;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button saveButton;
        private System.Windows.Forms.Button closeButton;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Button printingPreferences_Button;
        private System.Windows.Forms.Button input_Dir_Button;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.TextBox conv_Dir_TextBox;
        private System.Windows.Forms.Button output_Dir_Button;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox failed_Dir_TextBox;
        private System.Windows.Forms.Button failed_Dir_Button;
        private System.Windows.Forms.TextBox proc_Dir_TextBox;
        private System.Windows.Forms.Button proc_Dir_Button;
        public System.Windows.Forms.ComboBox profile_ComboBox;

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
            this.label3 = new System.Windows.Forms.Label();
            this.printer_ComboBox = new System.Windows.Forms.ComboBox();
            this.input_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.saveButton = new System.Windows.Forms.Button();
            this.closeButton = new System.Windows.Forms.Button();
            this.label9 = new System.Windows.Forms.Label();
            this.profile_ComboBox = new System.Windows.Forms.ComboBox();
            this.printingPreferences_Button = new System.Windows.Forms.Button();
            this.input_Dir_Button = new System.Windows.Forms.Button();
            this.label11 = new System.Windows.Forms.Label();
            this.conv_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.output_Dir_Button = new System.Windows.Forms.Button();
            this.label7 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.failed_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.failed_Dir_Button = new System.Windows.Forms.Button();
            this.proc_Dir_TextBox = new System.Windows.Forms.TextBox();
            this.proc_Dir_Button = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(5, 13);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(73, 13);
            this.label3.TabIndex = 9;
            this.label3.Text = "Select Printer:";
            // 
            // printer_ComboBox
            // 
            this.printer_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.printer_ComboBox.FormattingEnabled = true;
            this.printer_ComboBox.Location = new System.Drawing.Point(141, 10);
            this.printer_ComboBox.Name = "printer_ComboBox";
            this.printer_ComboBox.Size = new System.Drawing.Size(318, 21);
            this.printer_ComboBox.TabIndex = 8;
            this.printer_ComboBox.SelectedIndexChanged += new System.EventHandler(this.printer_ComboBox_SelectedIndexChanged);
            // 
            // input_Dir_TextBox
            // 
            this.input_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.input_Dir_TextBox.Location = new System.Drawing.Point(141, 64);
            this.input_Dir_TextBox.MaxLength = 260;
            this.input_Dir_TextBox.Name = "input_Dir_TextBox";
            this.input_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.input_Dir_TextBox.TabIndex = 6;
            this.input_Dir_TextBox.TextChanged += new System.EventHandler(this.input_Dir_TextBox_TextChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(5, 66);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(63, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Input folder:";
            // 
            // saveButton
            // 
            this.saveButton.Location = new System.Drawing.Point(141, 172);
            this.saveButton.Name = "saveButton";
            this.saveButton.Size = new System.Drawing.Size(75, 23);
            this.saveButton.TabIndex = 10;
            this.saveButton.Text = "Save";
            this.saveButton.UseVisualStyleBackColor = true;
            this.saveButton.Click += new System.EventHandler(this.saveButton_Click);
            // 
            // closeButton
            // 
            this.closeButton.Location = new System.Drawing.Point(295, 172);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new System.Drawing.Size(75, 23);
            this.closeButton.TabIndex = 11;
            this.closeButton.Text = "Close";
            this.closeButton.UseVisualStyleBackColor = true;
            this.closeButton.Click += new System.EventHandler(this.closeButton_Click);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(4, 40);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(105, 13);
            this.label9.TabIndex = 41;
            this.label9.Text = "Select Printer Profile:";
            // 
            // profile_ComboBox
            // 
            this.profile_ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.profile_ComboBox.FormattingEnabled = true;
            this.profile_ComboBox.Location = new System.Drawing.Point(141, 37);
            this.profile_ComboBox.Name = "profile_ComboBox";
            this.profile_ComboBox.Size = new System.Drawing.Size(318, 21);
            this.profile_ComboBox.TabIndex = 40;
            // 
            // printingPreferences_Button
            // 
            this.printingPreferences_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.printingPreferences_Button.Location = new System.Drawing.Point(468, 10);
            this.printingPreferences_Button.Margin = new System.Windows.Forms.Padding(0);
            this.printingPreferences_Button.Name = "printingPreferences_Button";
            this.printingPreferences_Button.Size = new System.Drawing.Size(108, 21);
            this.printingPreferences_Button.TabIndex = 42;
            this.printingPreferences_Button.Text = "Printing Preferences";
            this.printingPreferences_Button.UseVisualStyleBackColor = true;
            this.printingPreferences_Button.Click += new System.EventHandler(this.printingPreferences_Button_Click);
            // 
            // input_Dir_Button
            // 
            this.input_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.input_Dir_Button.Location = new System.Drawing.Point(468, 64);
            this.input_Dir_Button.Margin = new System.Windows.Forms.Padding(0);
            this.input_Dir_Button.Name = "input_Dir_Button";
            this.input_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.input_Dir_Button.TabIndex = 43;
            this.input_Dir_Button.Text = "Browse";
            this.input_Dir_Button.UseVisualStyleBackColor = true;
            this.input_Dir_Button.Click += new System.EventHandler(this.input_Dir_Button_Click);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(4, 92);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(129, 13);
            this.label11.TabIndex = 46;
            this.label11.Text = "Converted (Output) folder:";
            // 
            // conv_Dir_TextBox
            // 
            this.conv_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.conv_Dir_TextBox.Location = new System.Drawing.Point(141, 90);
            this.conv_Dir_TextBox.MaxLength = 260;
            this.conv_Dir_TextBox.Name = "conv_Dir_TextBox";
            this.conv_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.conv_Dir_TextBox.TabIndex = 44;
            this.conv_Dir_TextBox.TabStop = false;
            this.conv_Dir_TextBox.TextChanged += new System.EventHandler(this.output_Dir_TextBox_TextChanged);
            // 
            // output_Dir_Button
            // 
            this.output_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.output_Dir_Button.Location = new System.Drawing.Point(468, 90);
            this.output_Dir_Button.Margin = new System.Windows.Forms.Padding(0);
            this.output_Dir_Button.Name = "output_Dir_Button";
            this.output_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.output_Dir_Button.TabIndex = 45;
            this.output_Dir_Button.Text = "Browse";
            this.output_Dir_Button.UseVisualStyleBackColor = true;
            this.output_Dir_Button.Click += new System.EventHandler(this.output_Dir_Button_Click);
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(4, 145);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(67, 13);
            this.label7.TabIndex = 52;
            this.label7.Text = "Failed folder:";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(4, 119);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(89, 13);
            this.label5.TabIndex = 51;
            this.label5.Text = "Processed folder:";
            // 
            // failed_Dir_TextBox
            // 
            this.failed_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.failed_Dir_TextBox.Location = new System.Drawing.Point(141, 142);
            this.failed_Dir_TextBox.MaxLength = 260;
            this.failed_Dir_TextBox.Name = "failed_Dir_TextBox";
            this.failed_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.failed_Dir_TextBox.TabIndex = 49;
            this.failed_Dir_TextBox.TabStop = false;
            this.failed_Dir_TextBox.TextChanged += new System.EventHandler(this.failed_Dir_TextBox_TextChanged);
            // 
            // failed_Dir_Button
            // 
            this.failed_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.failed_Dir_Button.Location = new System.Drawing.Point(468, 142);
            this.failed_Dir_Button.Name = "failed_Dir_Button";
            this.failed_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.failed_Dir_Button.TabIndex = 50;
            this.failed_Dir_Button.Text = "Browse";
            this.failed_Dir_Button.UseVisualStyleBackColor = true;
            this.failed_Dir_Button.Click += new System.EventHandler(this.failed_Dir_Button_Click);
            // 
            // proc_Dir_TextBox
            // 
            this.proc_Dir_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.proc_Dir_TextBox.Location = new System.Drawing.Point(141, 116);
            this.proc_Dir_TextBox.MaxLength = 260;
            this.proc_Dir_TextBox.Name = "proc_Dir_TextBox";
            this.proc_Dir_TextBox.Size = new System.Drawing.Size(318, 20);
            this.proc_Dir_TextBox.TabIndex = 47;
            this.proc_Dir_TextBox.TabStop = false;
            this.proc_Dir_TextBox.TextChanged += new System.EventHandler(this.proc_Dir_TextBox_TextChanged);
            // 
            // proc_Dir_Button
            // 
            this.proc_Dir_Button.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.proc_Dir_Button.Location = new System.Drawing.Point(468, 116);
            this.proc_Dir_Button.Name = "proc_Dir_Button";
            this.proc_Dir_Button.Size = new System.Drawing.Size(108, 21);
            this.proc_Dir_Button.TabIndex = 48;
            this.proc_Dir_Button.Text = "Browse";
            this.proc_Dir_Button.UseVisualStyleBackColor = true;
            this.proc_Dir_Button.Click += new System.EventHandler(this.proc_Dir_Button_Click);
            // 
            // Settings
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(587, 204);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.failed_Dir_TextBox);
            this.Controls.Add(this.failed_Dir_Button);
            this.Controls.Add(this.proc_Dir_TextBox);
            this.Controls.Add(this.proc_Dir_Button);
            this.Controls.Add(this.label11);
            this.Controls.Add(this.conv_Dir_TextBox);
            this.Controls.Add(this.output_Dir_Button);
            this.Controls.Add(this.input_Dir_Button);
            this.Controls.Add(this.printingPreferences_Button);
            this.Controls.Add(this.label9);
            this.Controls.Add(this.profile_ComboBox);
            this.Controls.Add(this.closeButton);
            this.Controls.Add(this.saveButton);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.printer_ComboBox);
            this.Controls.Add(this.input_Dir_TextBox);
            this.Controls.Add(this.label2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Settings";
            this.ShowIcon = false;
            this.Text = "Multi-Threaded Converter - Settings";
            this.Load += new System.EventHandler(this.Settings_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
