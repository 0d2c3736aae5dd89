/*
 * Shows a masked password box under a message and the file path, which is cut short with an
 * ellipsis when too long; OK and Cancel, also bound to Enter and Esc, set the DialogResult.
 */
using System;
using System.Windows.Forms;

//パスワード入力ダイアログ（開くのにパスワードが必要なPDF用）
namespace BunkatsuKun
{
	public class GetPassword:Form
	{
		protected System.Windows.Forms.Label label_Message;
		private System.Windows.Forms.Label label_File;
		public System.Windows.Forms.TextBox PasswordFromTextBox;
		private System.Windows.Forms.Button button_OK;
		private System.Windows.Forms.Button button_Cancel;

		private void InitializeComponent()
		{
			this.label_Message = new System.Windows.Forms.Label();
			this.label_File = new System.Windows.Forms.Label();
			this.PasswordFromTextBox = new System.Windows.Forms.TextBox();
			this.button_OK = new System.Windows.Forms.Button();
			this.button_Cancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label_Message
			// 
			this.label_Message.Location = new System.Drawing.Point(12, 9);
			this.label_Message.Name = "label_Message";
			this.label_Message.Size = new System.Drawing.Size(315, 24);
			this.label_Message.TabIndex = 0;
			this.label_Message.Text = "このPDFファイルにはパスワードが設定されています\n「権限パスワード」を入力してください";
			// 
			// label_File
			// 
			this.label_File.AutoEllipsis = true;
			this.label_File.Location = new System.Drawing.Point(12, 37);
			this.label_File.Name = "label_File";
			this.label_File.Size = new System.Drawing.Size(315, 12);
			this.label_File.TabIndex = 1;
			// 
			// PasswordFromTextBox
			// 
			this.PasswordFromTextBox.Location = new System.Drawing.Point(14, 55);
			this.PasswordFromTextBox.Name = "PasswordFromTextBox";
			this.PasswordFromTextBox.PasswordChar = '*';
			this.PasswordFromTextBox.Size = new System.Drawing.Size(313, 19);
			this.PasswordFromTextBox.TabIndex = 2;
			// 
			// button_OK
			// 
			this.button_OK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.button_OK.Location = new System.Drawing.Point(171, 83);
			this.button_OK.Name = "button_OK";
			this.button_OK.Size = new System.Drawing.Size(75, 23);
			this.button_OK.TabIndex = 3;
			this.button_OK.Text = "OK";
			// 
			// button_Cancel
			// 
			this.button_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.button_Cancel.Location = new System.Drawing.Point(252, 83);
			this.button_Cancel.Name = "button_Cancel";
			this.button_Cancel.Size = new System.Drawing.Size(75, 23);
			this.button_Cancel.TabIndex = 4;
			this.button_Cancel.Text = "キャンセル";
			// 
			// GetPassword
			// 
			this.AcceptButton = this.button_OK;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.button_Cancel;
			this.ClientSize = new System.Drawing.Size(339, 118);
			this.Controls.Add(this.label_Message);
			this.Controls.Add(this.label_File);
			this.Controls.Add(this.PasswordFromTextBox);
			this.Controls.Add(this.button_OK);
			this.Controls.Add(this.button_Cancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "GetPassword";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "流星くん -for Mail-";
			this.TopMost = true;
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		public GetPassword(string sOriginalFilePath)
		{
			InitializeComponent();
			label_File.Text = sOriginalFilePath;
		}
	}
}
