/*
 * Splits a PDF into one-page files from the command line: argument 0 is the source file and
 * argument i names the output for page i, with an empty argument skipping that page. MainForm
 * shows a small progress window and checks the source and output paths. It then opens the source
 * with iTextSharp to find which password it needs, asks for that password through dialogs, and
 * hands the work to a BackgroundWorker that writes each page with the source's key length and
 * permissions. The static securityLevel is set during the check and may change while the password
 * is read; it decides both how the source is opened and how outputs are encrypted. The worker's
 * outcome goes into the static glbFlg, which DividePdfMain waits for and returns as the process
 * exit code.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text;
using System.IO;
using iTextSharp;
using iTextSharp.text;
using iTextSharp.text.pdf;

//分割プログラム管理部
namespace BunkatsuKun
{
	static class Program
	{
		//引数：分割元PDF、1ページ目の分割後PDF、2ページ目の分割後PDF…　戻り値は分割結果
		[STAThread]
		static int Main(string[] args)
		{
			// rowCount is args.Length-1, so args[1..rowCount] are the output paths and page number
			// equals array index; e.g. "in.pdf a.pdf "" c.pdf" gives rowCount 3 with page 2
			// skipped.
			return new MainForm().DividePdfMain(args[0], args, args.Length - 1);
		}
	}

	public class MainForm:Form
	{
		private const string RYUSEI    = "流星くん -for Mail- Ver2.1";
		/// <summary>
		/// Path length limit: a path is rejected once its length reaches this value, so 255
		/// characters is the longest accepted.
		/// </summary>
		private const int    TWOEIGHT  = 256;
		private const int    TWONINE   = 512;
		private const int    TWOTEN    = 1024;
		private const int    MAXCOUNT  = 3;	// パスワード入力最大回数
		/// <summary>
		/// Values for securityLevel, chosen by how the source opens: with full permissions, opened
		/// but restricted (owner password needed), not opened without a password, and the case set
		/// after a password check where both a user and an owner password are known.
		/// </summary>
		private const int    NO_SECURITY        = 1;
		private const int    EDIT_SECURITY      = 2;
		private const int    OPEN_SECURITY      = 3;
		private const int    EDIT_OPEN_SECURITY = 4;

		/// <summary>
		/// Shared by DividePdfMain, fnGetPassword, fnDividePdf and the worker thread; stays 0 until
		/// the source has been opened once.
		/// </summary>
		private static int securityLevel = 0;
		/// <summary>
		/// Split result read by DividePdfMain after the worker ends: stays 1 if no worker
		/// completed, set to 0 or -1 by BW_RunWorkerCompleted.
		/// </summary>
		private static int glbFlg        = 1;

		/// <summary>
		/// Passwords as ASCII bytes; both fields null means no usable password was obtained,
		/// through cancel or too many failed tries.
		/// </summary>
		private struct Password
		{
			public byte[] byteUserPass;
			public byte[] byteOwnerPass;
		}

		/// <summary>
		/// Everything BW_DoWork needs, passed as the RunWorkerAsync argument so the worker reads no
		/// locals of the caller.
		/// </summary>
		private struct SendBW
		{
			public string    sOriginalFilePath;
			public ArrayList sFilePathes;
			public int       rowCount;
			public byte[]    byteUserPass;
			public byte[]    byteOwnerPass;
		}

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label label_Status;
		private System.Windows.Forms.ProgressBar progressBar;
		private System.ComponentModel.BackgroundWorker BW;


		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.label_Status = new System.Windows.Forms.Label();
			this.progressBar = new System.Windows.Forms.ProgressBar();
			this.BW = new System.ComponentModel.BackgroundWorker();
			this.SuspendLayout();
			// 
			// label_Status
			// 
			this.label_Status.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.label_Status.AutoEllipsis = true;
			this.label_Status.AutoSize = true;
			this.label_Status.Location = new System.Drawing.Point(12, 45);
			this.label_Status.MaximumSize = new System.Drawing.Size(200, 17);
			this.label_Status.Name = "label_Status";
			this.label_Status.Size = new System.Drawing.Size(41, 12);
			this.label_Status.TabIndex = 2;
			this.label_Status.Text = "処理中";
			// 
			// progressBar
			// 
			this.progressBar.Location = new System.Drawing.Point(14, 12);
			this.progressBar.Name = "progressBar";
			this.progressBar.Size = new System.Drawing.Size(313, 23);
			this.progressBar.TabIndex = 3;
			// 
			// BW
			// 
			this.BW.WorkerReportsProgress = true;
			this.BW.DoWork += new System.ComponentModel.DoWorkEventHandler(this.BW_DoWork);
			this.BW.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.BW_RunWorkerCompleted);
			this.BW.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.BW_ProgressChanged);
			// 
			// MainForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(339, 64);
			this.ControlBox = false;
			this.Controls.Add(this.progressBar);
			this.Controls.Add(this.label_Status);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "MainForm";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "流星くん -for Mail-";
			this.TopMost = true;
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		
//■  初期化部
		public MainForm()
		{
			//
			// Windowsフォーム デザイナ サポートに必要です。
			//
			InitializeComponent();

			// Replaces the designer's title and status text before the window is shown.
			this.Text = RYUSEI;
			label_Status.Text = "PDFファイル分割準備中";
			progressBar.Value=0;
			BW.WorkerReportsProgress = true;
		}
		
		private void InitializeBackgoundWorker()
		{
			// 要求された操作の実行可能なイベントハンドラを設定します。
			BW.DoWork += new DoWorkEventHandler(BW_DoWork);
			BW.RunWorkerCompleted +=new RunWorkerCompletedEventHandler(BW_RunWorkerCompleted);
			BW.ProgressChanged +=new ProgressChangedEventHandler(BW_ProgressChanged);
		}

//■  分割メインコール部		
		public int DividePdfMain(string sOriginalFilePath, string[] sAfterFilePathes, int rowCount)
		{
			//								戻り値：０正常  −１異常
			this.Show();
			// Starts at 1; on the normal path it is replaced by glbFlg in the finally block.
			int iRet = 1;

//■		初期値チェック
		if(sOriginalFilePath == "")
		{
			this.Close();
			return 0;
		}
		
		//		戻り値が－１の場合は分割を行わず処理終了（エラー）
		//			ファイル存在チェック
		if(System.IO.File.Exists(sOriginalFilePath))
		{
			// Case-insensitive test of the last four characters: "Doc.PDF" passes, "doc.pdfx" does
			// not.
			string sAfter   = sOriginalFilePath.Substring(sOriginalFilePath.Length-4);
			string sAfterLw = sAfter.ToLower();
			if(sAfterLw != ".pdf")
			{
				MessageBox.Show("分割元ファイルがPDFファイルではありません", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				this.Close();
				return -1;
			}
			FileInfo fi  = new FileInfo(sOriginalFilePath);
			// An existing but empty file is reported with the same message as a missing one.
			if(fi.Length == 0)
			{
				MessageBox.Show("分割元PDFファイル情報取得に失敗しました", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				this.Close();
				return -1;
			}
		}
		else
		{
			MessageBox.Show("分割元PDFファイル情報取得に失敗しました", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			this.Close();
			return -1;
		}
		//		ファイルパス長さチェック
		if(sOriginalFilePath.Length >= TWOEIGHT)
		{
			//	ＯＳ及びアプリケーション、それぞれの最大文字数の最小値＝２５５文字 を超えた場合は分割を行わず処理終了（エラー）
			MessageBox.Show("分割元PDFファイルパスが長過ぎます\n半角255文字以内に収めてください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			this.Close();
			return -1;
		}
		//		分割指示ファイル数チェック
		int iFileCnt = 0;		//	分割指示ファイル数
		// Any single non-empty output path is enough; the flag is set, not counted.
		for(int i=1; i<=rowCount; i++)
		{
			if(sAfterFilePathes[i] != "")
			{
				iFileCnt = 1;
			}
		}
		if(iFileCnt == 0)
		{
			//	一行も分割指示がなければ分割を行わず処理終了（エラー）
			MessageBox.Show("分割後PDFファイルパスが存在しません\n置換項目が正しいか確認してください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			this.Close();
			return -1;
		}
		//		二重拡張子付与＆ファイル存在チェック
		string sAfterFilePath;
		ArrayList sFilePathes = new ArrayList();
		// Index 0 is a placeholder so that sFilePathes[i] is the output for page i, matching the
		// argument index.
		sFilePathes.Add("");
		
		for(int j=1; j<=rowCount; j++)
		{
			sAfterFilePath = sAfterFilePathes[j];
			try
			{
				// A path shorter than four characters, the empty one included, makes Substring
				// throw ArgumentOutOfRangeException and is treated as empty, so its page is
				// skipped; others get ".pdf" appended unless they end in it, e.g. C:\out\p1
				// becomes C:\out\p1.pdf.
				string sTail   = sAfterFilePath.Substring(sAfterFilePath.Length-4);
				string sTailLw = sTail.ToLower();
				if(sTailLw != ".pdf")
				{
					sAfterFilePath = sAfterFilePath + ".pdf";
				}
				if(System.IO.File.Exists(sAfterFilePath))
				{
					//		既存ファイルが開かれているかどうかの調査
					FileInfo   fi     = new FileInfo(sAfterFilePath);
					// FileInfo.Open with only a mode opens for read and write without sharing, so
					// an existing output held open elsewhere raises IOException here before any
					// page is written.
					FileStream stream = fi.Open(FileMode.Open);
					stream.Close();
				}
			}
			catch (System.ArgumentOutOfRangeException)
			{
				sAfterFilePath = "";
			}
			catch (System.IO.IOException)
			{
				MessageBox.Show("既に存在している分割後PDFファイルが開かれています\nファイルを閉じてから再度分割を行なってください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				this.Close();
				return -1;
			}
			catch (System.Exception fileErr)
			{
				// An unexpected error is only reported; the loop goes on and the finally block
				// still records the path.
				MessageBox.Show("未知のエラーが発生しました：　エラー番号001" 
					+ "\n以下に表示されたメッセージを添えてお問い合わせください\n\n"
					+ fileErr.Message + fileErr.ToString(), RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			finally
			{
				// Runs on every outcome that does not return, keeping one entry per argument so
				// indices stay aligned.
				sFilePathes.Add(sAfterFilePath);
			}
		}
		
		//		最大文字数チェック＆フルパスチェック
		for(int k=1; k<=rowCount; k++)
		{
			string sPath = (string)sFilePathes[k];
			if(sPath != "")
			{
				if(sPath.Length >= TWOEIGHT)
				{
					//		ＯＳ及びアプリケーション、それぞれの最大文字数の最小値＝２５５文字 を超えた場合は分割を行わず処理終了
					MessageBox.Show("分割後PDFファイルパスが長過ぎます\n半角255文字以内に収めてください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
					this.Close();
					return -1;
				}
				// A path with no backslash is taken as not a full path; fnCreateDividePdfFile also
				// needs a backslash to find the output folder.
				if(sPath.LastIndexOf('\\') == -1)
				{
					//		フルパスチェック
					MessageBox.Show("分割後PDFファイルパスが不正です\nフルパスで入力してください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
					this.Close();
					return -1;
				}
			}
		}
		
//■		パスワード取得（＆ダイアログ表示）及びロック解放	

		label_Status.Text = "分割元PDFファイルパスワード調査中";

		try
		{
			// Opening without a password classifies the source: full permissions means no
			// protection, a restricted open means an owner password is needed, and
			// BadPasswordException means an open password is needed.
			PdfReader reader = new PdfReader(sOriginalFilePath);
			if(reader.IsOpenedWithFullPermissions == true)
			{
				securityLevel = NO_SECURITY;
				reader.Close();
				// Its result is not returned; the finally block replaces iRet with glbFlg.
				iRet = fnPreDividePdf_Pass(false, sOriginalFilePath, sFilePathes, rowCount);
			}
			else
			{
				securityLevel = EDIT_SECURITY;
				reader.Close();
				iRet = fnPreDividePdf_Pass(true, sOriginalFilePath, sFilePathes, rowCount);
				if(iRet == -1)
				{
					return -1;
				}
			}
		}
		catch (iTextSharp.text.pdf.BadPasswordException)
		{
			securityLevel = OPEN_SECURITY;
			iRet = fnPreDividePdf_Pass(true, sOriginalFilePath, sFilePathes, rowCount);
			if(iRet == -1)
			{
				return -1;
			}
		}
		catch (System.IO.IOException) 
		{
			MessageBox.Show("分割元PDFファイルの内容が正常ではありません\n分割に失敗しました", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			this.Close();
			return -1;
		}
		catch (System.Exception pdfErr)
		{
			MessageBox.Show("未知のエラーが発生しました：　エラー番号002" 
				+ "\n以下に表示されたメッセージを添えてお問い合わせください\n\n"
				+ pdfErr.Message + pdfErr.ToString(), RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			this.Close();
			return -1;
		}
		finally
		{
			// fnDividePdf only starts the worker, so the UI thread pumps messages here until it
			// ends, letting ProgressChanged and RunWorkerCompleted run and set glbFlg before it is
			// read. On the early returns above the return value is already fixed, so the
			// assignment below does not change it.
			while (BW.IsBusy)
			{
				Application.DoEvents();
			}
			progressBar.Value=0;
			iRet = MainForm.glbFlg;
			this.Close();
		}

//■		正常終了
		return iRet;

		}

		/// <summary>
		/// With YNpass false it splits without passwords; otherwise it asks for a password and
		/// picks which one goes to fnDividePdf as user and owner from securityLevel, which
		/// fnGetPassword may have changed. Returns 0 once a split is started, -1 when no password
		/// was obtained, and 1 when the level matched no case.
		/// </summary>
		private int fnPreDividePdf_Pass(bool YNpass, string sOriginalFilePath, ArrayList sFilePathes, int rowCount)
		{
			int iRet = 1;
			if(YNpass)
			{
				Password Pass = fnGetPassword(sOriginalFilePath);
				if(Pass.byteUserPass != null  ||  Pass.byteOwnerPass != null)
				{
					switch(securityLevel)
					{
						case EDIT_SECURITY	:	fnDividePdf(sOriginalFilePath, sFilePathes, null,             Pass.byteOwnerPass, rowCount);
												iRet  = 0;
												break;
						case OPEN_SECURITY	:	fnDividePdf(sOriginalFilePath, sFilePathes, Pass.byteUserPass, null,             rowCount);
												iRet  = 0;
												break;
						case EDIT_OPEN_SECURITY	:	fnDividePdf(sOriginalFilePath, sFilePathes, Pass.byteUserPass, Pass.byteOwnerPass, rowCount);
													iRet = 0;
													break;
						default				:	break;
					}
				}
				else
				{
					MessageBox.Show("分割できません", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Stop);
					iRet  = -1;
				}
			}
			else
			{
				fnDividePdf(sOriginalFilePath, sFilePathes, null, null, rowCount);
				iRet  = 0;
			}
			return(iRet);
		}

		/// <summary>
		/// Shows the owner-password dialog for EDIT_SECURITY and the open-password dialog
		/// otherwise, up to MAXCOUNT times, checking each entry by reopening the source with it;
		/// cancel or MAXCOUNT failed tries return a Password with both fields null.
		/// </summary>
		private Password fnGetPassword(string sOriginalFilePath)
		{
			GetPassword      form0   = new GetPassword(sOriginalFilePath);
			GetOwnerPassword form1   = new GetOwnerPassword(sOriginalFilePath);

			DialogResult ret;
			string       sPassword   = "";
			byte[]       byteUserPass  = null;
			byte[]       byteOwnerPass = null;
			
			System.Text.Encoding ascii = System.Text.Encoding.ASCII;
			// Example with MAXCOUNT 3: three wrong entries show the retry message after the first
			// two only, then the loop ends and the null pair is returned.
			for(int intCounter=0; intCounter < MainForm.MAXCOUNT; intCounter++)
			{
				if(securityLevel == EDIT_SECURITY)
				{
					ret = form1.ShowDialog();
				}
				else
				{
					ret = form0.ShowDialog();
				}
				
				if(ret == DialogResult.Cancel)
				{
					Password dummyPass;
					dummyPass.byteUserPass  = null;
					dummyPass.byteOwnerPass = null;
					return dummyPass;
				}
				else if(ret == DialogResult.OK)
				{
					if(securityLevel == EDIT_SECURITY)
					{
						sPassword   = form1.OwnerPasswordFromTextBox.Text;
						byteOwnerPass = ascii.GetBytes(sPassword);
					}
					else if(securityLevel == OPEN_SECURITY)
					{
						sPassword = form0.PasswordFromTextBox.Text;
						byteUserPass = ascii.GetBytes(sPassword);
					}
				}
				try
				{
					Password getPass;
					getPass.byteUserPass  = null;
					getPass.byteOwnerPass = null;

					PdfReader reader = null;
					if(securityLevel == EDIT_SECURITY)
					{
						reader  = new PdfReader(sOriginalFilePath, byteOwnerPass);
						// The owner password must give full permissions; otherwise it is handled
						// as a wrong password and the dialog is shown again.
						if(reader.IsOpenedWithFullPermissions != true)
						{
							reader.Close();
							throw new iTextSharp.text.pdf.BadPasswordException("PdfReader not opened with owner password");
						}
						reader.Close();
						getPass.byteOwnerPass = byteOwnerPass;
						return getPass;
					}
					else if(securityLevel == OPEN_SECURITY)
					{
						reader  = new PdfReader(sOriginalFilePath, byteUserPass);
						// For a source that would not open, the entered password must also be the
						// owner password: one that opens the file only with restrictions raises
						// ArgumentException, whose handler asks for the permissions password.
						if(reader.IsOpenedWithFullPermissions != true)
						{
							reader.Close();
							throw new ArgumentException("PdfReader opened with user password");
						}
						else
						{
							reader.Close();
							// The entered password is kept as owner password and the user password
							// is taken from the reader, so the outputs can be encrypted with both.
							getPass.byteOwnerPass = byteUserPass;
							getPass.byteUserPass  = reader.ComputeUserPassword();
							if(getPass.byteOwnerPass != getPass.byteUserPass)
							{
								securityLevel = EDIT_OPEN_SECURITY;
							}
							return getPass;
						}
					}
				}
				catch (iTextSharp.text.pdf.BadPasswordException)
				{
					// No message on the last try, since the loop then ends and the caller reports
					// the failure.
					if(intCounter < MainForm.MAXCOUNT-1)
					{
						MessageBox.Show("パスワードが違います\n正しいパスワードを入力してください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Stop);
					}
					if(securityLevel == EDIT_SECURITY)
					{
						form1.OwnerPasswordFromTextBox.Text = "";
					}
					else if(securityLevel == OPEN_SECURITY)
					{
						form0.PasswordFromTextBox.Text = "";
					}
				}
				catch (System.ArgumentException)
				{
					if(intCounter < MainForm.MAXCOUNT-1)
					{
						MessageBox.Show("入力されたパスワードは「権限パスワード」ではありません\n「権限パスワード」を入力してください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Stop);
					}
					form0.PasswordFromTextBox.Text = "";
				}
				catch (System.Exception pdfErr)
				{
					MessageBox.Show("未知のエラーが発生しました：　エラー番号003" 
						+ "\n以下に表示されたメッセージを添えてお問い合わせください\n\n"
						+ pdfErr.Message + pdfErr.ToString(), RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
					if(securityLevel == EDIT_SECURITY)
					{
						form1.OwnerPasswordFromTextBox.Text = "";
					}
					else if(securityLevel == OPEN_SECURITY)
					{
						form0.PasswordFromTextBox.Text = "";
					}
				}
			}
			Password dummyPass2;
			dummyPass2.byteUserPass  = null;
			dummyPass2.byteOwnerPass = null;
			return dummyPass2;
		}

		/// <summary>
		/// Sets the progress range to rowCount, packs the arguments into SendBW and starts the
		/// worker, returning at once; passwords are dropped when the source had no protection.
		/// </summary>
		public void fnDividePdf(string sOriginalFilePath, ArrayList sFilePathes, byte[] byteUserPass, byte[] byteOwnerPass, int rowCount)
		{
			label_Status.Text = "PDFファイル分割中";
			progressBar.Maximum = rowCount;

			SendBW sg;
			
			sg.sOriginalFilePath = sOriginalFilePath;
			sg.sFilePathes        = sFilePathes;
			sg.rowCount        = rowCount;
			if(securityLevel == NO_SECURITY)
			{
				sg.byteUserPass  = null;
				sg.byteOwnerPass = null;
			}
			else
			{
				sg.byteUserPass  = byteUserPass;
				sg.byteOwnerPass = byteOwnerPass;
			}
			
			BW.RunWorkerAsync(sg);
		}
		
		private void BW_DoWork(object sender, DoWorkEventArgs e)
		{
			SendBW sg  = (SendBW)e.Argument;
	
			//reading the pdf document
			// Only the owner password is passed; for OPEN_SECURITY fnGetPassword stores the
			// entered password in byteOwnerPass, so the reader still opens.
			PdfReader reader = new PdfReader(sg.sOriginalFilePath, sg.byteOwnerPass);
			

			//creating dividePdf files
			int iPass   = 1;
			bool blnRet = true;
			// Stops at whichever ends first, so output paths beyond the page count are ignored; i
			// is both the list index and the page number.
			for(int i=1; i<=sg.rowCount  &&  i<=reader.NumberOfPages; i++)
			{
				// An empty entry writes no file but still advances the bar.
				if((string)sg.sFilePathes[i] ==  "")
				{
					//	空文字はファイル作らず次へ。プログレスバー加算のみ
					BW.ReportProgress(iPass);
				}
				else
				{
					bool blnRet1;
					// With NO_SECURITY the outputs are written without passwords.
					if(securityLevel == NO_SECURITY)
					{
						blnRet1 = fnCreateDividePdfFile(reader, (string)sg.sFilePathes[i], i, null, null);
					}
					else
					{
						blnRet1 = fnCreateDividePdfFile(reader, (string)sg.sFilePathes[i], i, sg.byteUserPass, sg.byteOwnerPass);
					}
					if(blnRet1 == false)
					{
						// One failed page marks the whole run failed but does not stop the
						// remaining pages.
						blnRet = false;
					}
					BW.ReportProgress(iPass);
				}
				iPass +=1;
			}
			// Fills the bar to its maximum even when the PDF has fewer pages than rows, e.g. 5
			// rows and 3 pages report 1, 2, 3 and then 5.
			BW.ReportProgress(sg.rowCount);
			
			if(reader != null)
			{
				reader.Close();
			}
			e.Result = blnRet;
		}

		private void BW_ProgressChanged(object sender, ProgressChangedEventArgs e)
		{
			progressBar.Value = e.ProgressPercentage;
		}
		
		private void BW_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			// e.Result is a bool only when DoWork completed; an exception in DoWork leaves e.Error
			// set, and the split has failed.
			if(e.Error == null && (bool)e.Result == true)
			{
				// Success needs the worker to finish and every written page to return true.
				glbFlg=0;
			}
			else
			{
				glbFlg=-1;
			}
		}

//■		分割ファイル作成部		
		private bool fnCreateDividePdfFile(iTextSharp.text.pdf.PdfReader reader,string sFilePath, int iPageNumber, byte[] byteUserPass, byte[] byteOwnerPass)
		{
			// Writes one page into its own file by importing it onto a new page of the same
			// rotated size, encrypting as securityLevel says; any exception gives false plus a
			// message, and the document is closed in every case.
			bool blnRet = true;
			Document document = null;
			try
			{

				document = new Document(reader.GetPageSizeWithRotation(iPageNumber));

				//Outputファイルフォルダ確認
				string sPreFolder = sFilePath.Substring(0, sFilePath.LastIndexOf('\\')); 

				// The folder is the text before the last backslash; a missing folder, with any
				// missing parents, is created.
				if(Directory.Exists(sPreFolder) == false)
				{
					Directory.CreateDirectory(sPreFolder);	//フォルダ無ければ作る
				}
				// FileMode.Create replaces an existing file of the same name.
				PdfWriter writer=PdfWriter.GetInstance(document, new FileStream(sFilePath, FileMode.Create));
				

				//PDFファイルのセキュリティを付与
				if(securityLevel != NO_SECURITY)
				{
					// Passwords are turned back from ASCII bytes into strings for SetEncryption; a
					// missing one stays empty.
					string sUser  = "";
					string sOwner = "";
					if(byteUserPass != null)
					{
						sUser  = System.Text.Encoding.ASCII.GetString(byteUserPass);
					}
					if(byteOwnerPass != null)
					{
						sOwner = System.Text.Encoding.ASCII.GetString(byteOwnerPass);
					}
					
					// The output keeps the source's key length and permission flags; which
					// passwords are set follows securityLevel, with null leaving that password
					// out.
					bool bol128Key = reader.Is128Key();
					switch(securityLevel)
					{
						case EDIT_SECURITY		:	writer.SetEncryption(bol128Key, null,  sOwner, reader.Permissions);
													break;
						case OPEN_SECURITY		:	writer.SetEncryption(bol128Key, sUser, null,   reader.Permissions);
													break;
						case EDIT_OPEN_SECURITY	:	writer.SetEncryption(bol128Key, sUser, sOwner, reader.Permissions);
													break;
						default					:	break;
					}
				}
				// Encryption is set before Open because iTextSharp writes it when the document is
				// opened.
				document.Open();
				
				PdfContentByte cb = writer.DirectContent;

				document.SetPageSize(reader.GetPageSizeWithRotation(iPageNumber));
			    document.NewPage();
				

				PdfImportedPage page=writer.GetImportedPage(reader, iPageNumber);
				

				int rotation = reader.GetPageRotation(iPageNumber);


				if(rotation == 90)
				{
					// For pages rotated 90 or 270 degrees the imported page is turned by a quarter
					// turn the same way and moved up (90) or right (270) by the rotated size so it
					// stays inside the page; other rotations are placed unchanged.
					cb.AddTemplate(page, 0, -1f, 1f, 0, 0, reader.GetPageSizeWithRotation(iPageNumber).Height);
				}
				else if(rotation == 270)
				{
					cb.AddTemplate(page, 0, 1f, -1f, 0, reader.GetPageSizeWithRotation(iPageNumber).Width, 0);
				}
				else
				{
					cb.AddTemplate(page, 1f, 0, 0, 1f, 0, 0);
				}
				
			}
			catch (System.IO.DirectoryNotFoundException)
			{
				blnRet = false;
				MessageBox.Show("分割後PDFファイルのパスが無効です\n（割り当てられていないドライブであるなど）\n分割後PDFファイルのフルパスの見直し、修正をお願いします", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.IO.PathTooLongException)
			{
				blnRet = false;
				MessageBox.Show("パスの長さががシステム定義の最大長を超えています\n248文字未満にしてください", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.IO.IOException)
			{
				blnRet = false;
				MessageBox.Show("指定されたディレクトリは使用できません\n分割後PDFファイルのフルパスの見直し、修正をお願いします", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.UnauthorizedAccessException)
			{
				blnRet = false;
				MessageBox.Show("ディレクトリに必要なアクセス許可がありません\n分割後PDFファイルのフルパスの見直し、修正をお願いします", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.ArgumentNullException)
			{
				blnRet = false;
				MessageBox.Show("分割後PDFファイルのフルパスが無効です\n見直し、修正をお願いします", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.ArgumentException)
			{
				blnRet = false;
				MessageBox.Show("分割後PDFファイルのフルパスに無効な文字が含まれています\n見直し、修正をお願いします", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.NotSupportedException)
			{
				blnRet = false;
				MessageBox.Show("コロン（：）文字だけでディレクトリを作成しようとしました\n分割後PDFファイルのフルパスの見直し、修正をお願いします", RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			catch (System.Exception pdfErr)
			{
				blnRet = false;
				MessageBox.Show("未知のエラーが発生しました：　エラー番号004" 
					+ "\n以下に表示されたメッセージを添えてお問い合わせください\n\n"
					+ pdfErr.Message + pdfErr.ToString(), RYUSEI, MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			finally
			{
				// Closing the document finishes and writes the file; it is also closed when an
				// exception stopped the work before Open.
				if(document != null)
				{
					document.Close();
				}
			}
			return blnRet;

		}
	}
}
