/*
 * Subclasses the password dialog, changing only its form name and message;
 * OwnerPasswordFromTextBox refers to the same text box object as PasswordFromTextBox, so either
 * field gives the typed password.
 */
using System;
using System.Windows.Forms;

//権限パスワード入力ダイアログ（編集が制限されたPDF用）
namespace BunkatsuKun
{
	public class GetOwnerPassword:GetPassword
	{
		public System.Windows.Forms.TextBox OwnerPasswordFromTextBox;

		public GetOwnerPassword(string sOriginalFilePath) : base(sOriginalFilePath)
		{
			this.Name = "GetOwnerPassword";
			label_Message.Text = "このPDFファイルは編集が制限されています\n「権限パスワード」を入力してください";
			OwnerPasswordFromTextBox = PasswordFromTextBox;
		}
	}
}
