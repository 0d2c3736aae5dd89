/*
 * Runs MainForm.DividePdfMain on one background STA thread fed from a queue, where a WinForms
 * timer answers each password dialog and message box and records it. Tests build PDFs with
 * iTextSharp, split them, and check the return code, the output files and the exact sequence of
 * dialogs shown.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using BunkatsuKun;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Xunit;

// MainForm.DividePdfMain as Main calls it; the dialogs and message boxes answered in-process
public class MainFormTests
{
    /// <summary>
    /// xUnit makes a new instance per test, so each test gets its own GUID-named folder.
    /// </summary>
    readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
    /// <summary>
    /// Holds the class name of each password dialog and the text of each message box, in the order
    /// they appeared.
    /// </summary>
    readonly List<string> shown = new List<string>();

    // pages A4, A5 and Letter
    string Pdf(string name, string user, string owner)
    {
        var path = Path.Combine(dir, name);
        var document = new Document(PageSize.A4);
        var writer = PdfWriter.GetInstance(document, new FileStream(path, FileMode.Create));
        // A null user password with an owner password gives a file that opens without a password
        // but allows only printing.
        if (owner != null) writer.SetEncryption(true, user, owner, PdfWriter.AllowPrinting);
        document.Open();
        foreach (var size in new[] { PageSize.A4, PageSize.A5, PageSize.Letter })
        {
            document.SetPageSize(size);
            document.NewPage();
            document.Add(new Paragraph(size.ToString()));
        }
        document.Close();
        return path;
    }

    // Mono's WinForms keeps to one thread: every split runs on this one, as on the program's main thread
    static readonly BlockingCollection<Action> work = new BlockingCollection<Action>();

    static MainFormTests()
    {
        var thread = new Thread(() => { foreach (var action in work.GetConsumingEnumerable()) action(); }) { IsBackground = true };
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
    }

    // each password dialog gets the next password, or Cancel when none is left; each message box OK
    int Divide(string[] passwords, params string[] args)
    {
        var answers = new Queue<string>(passwords);
        // Each showing of a form is answered once; the VisibleChanged handler drops the form, so a
        // later showing is answered again.
        var answered = new HashSet<Form>();
        int result = 1;
        var done = new ManualResetEventSlim();
        work.Add(() =>
        {
            // A WinForms timer ticks through this thread's message loop, so it fires while
            // DividePdfMain waits in a modal dialog or message box.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (var form in Application.OpenForms.Cast<Form>().Where(f => f.Visible && !(f is MainForm) && answered.Add(f)).ToList())
                {
                    form.VisibleChanged += (o, a) => answered.Remove(form);
                    var dialog = form as GetPassword;
                    if (dialog == null)
                    {
                        shown.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form));
                        form.DialogResult = DialogResult.OK;
                    }
                    else
                    {
                        shown.Add(dialog.GetType().Name);
                        if (answers.Count > 0) dialog.PasswordFromTextBox.Text = answers.Dequeue();
                        dialog.DialogResult = dialog.PasswordFromTextBox.Text == "" ? DialogResult.Cancel : DialogResult.OK;
                    }
                }
            };
            timer.Start();
            // args[0] is the source PDF and the rest are output paths for pages 1, 2 and so on;
            // the last argument is their count.
            result = new MainForm().DividePdfMain(args[0], args, args.Length - 1);
            timer.Dispose();
            done.Set();
        });
        Assert.True(done.Wait(60000), string.Join("|", shown));
        return result;
    }

    [Fact]
    public void SplitsIntoOnePageFiles()
    {
        // Outputs p1, an empty path and p3.pdf go into a folder named new that isn't made yet:
        // .pdf is added to p1, nothing is written for the empty path, and the folder is created.
        Assert.Equal(0, Divide(new string[0], Pdf("a.pdf", null, null), dir + "\\new\\p1", "", dir + "\\new\\p3.pdf"));
        Assert.Equal(new[] { "p1.pdf", "p3.pdf" }, Directory.GetFiles(Path.Combine(dir, "new")).Select(Path.GetFileName).OrderBy(f => f));
        foreach (var page in new[] { 1, 3 })
        {
            var reader = new PdfReader(Path.Combine(dir, "new", "p" + page + ".pdf"));
            Assert.Equal(1, reader.NumberOfPages);
            // Each output keeps the size of its source page.
            Assert.Equal((page == 1 ? PageSize.A4 : PageSize.Letter).Height, reader.GetPageSize(1).Height);
        }
        Assert.Empty(shown);

        // a page shown turned by 270 degrees is written as shown: its bottom-left corner at the bottom right
        var turned = Path.Combine(dir, "turned.pdf");
        var stamper = new PdfStamper(new PdfReader(Pdf("b.pdf", null, null)), new FileStream(turned, FileMode.Create));
        stamper.Reader.GetPageN(1).Put(PdfName.Rotate, new PdfNumber(270));
        stamper.Close();
        Assert.Equal(0, Divide(new string[0], turned, dir + "\\t1.pdf"));
        // Captures the six numbers of the cm operator that places the page as a form XObject.
        var placed = Regex.Match(Encoding.ASCII.GetString(new PdfReader(Path.Combine(dir, "t1.pdf")).GetPageContent(1)), @"q (\S+) (\S+) (\S+) (\S+) (\S+) (\S+) cm /Xf");
        // [0 1 -1 0 842 0], 842 being the A4 height, maps (x, y) to (842 − y, x): source (0, 0)
        // goes to (842, 0) and (0, 842) goes to (0, 0).
        Assert.Equal(new[] { 0, 1, -1, 0, PageSize.A4.Height, 0 }, placed.Groups.Cast<Group>().Skip(1).Select(g => float.Parse(g.Value, CultureInfo.InvariantCulture)));

        // a split that fails in the background work gives -1
        typeof(MainForm).GetMethod("BW_RunWorkerCompleted", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(FormatterServices.GetUninitializedObject(typeof(MainForm)), new object[] { null, new RunWorkerCompletedEventArgs(null, new IOException(), false) });
        Assert.Equal(-1, typeof(MainForm).GetField("glbFlg", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null));
    }

    [Fact]
    public void AsksThePermissionsPasswordOfAnEditRestrictedPdf()
    {
        var source = Pdf("edit.pdf", null, "owner");
        // The output keeps the source's permissions and owner password: it is restricted when
        // opened without a password and has full permissions with owner.
        Assert.Equal(0, Divide(new[] { "owner" }, source, dir + "\\e1.pdf"));
        Assert.Equal(new[] { "GetOwnerPassword" }, shown);
        var reader = new PdfReader(Path.Combine(dir, "e1.pdf"));
        Assert.False(reader.IsOpenedWithFullPermissions);
        Assert.Equal(new PdfReader(source).Permissions, reader.Permissions);
        Assert.True(new PdfReader(Path.Combine(dir, "e1.pdf"), System.Text.Encoding.ASCII.GetBytes("owner")).IsOpenedWithFullPermissions);

        shown.Clear();
        // Three wrong tries: the first two each bring a wrong-password message, and the third ends
        // with the cannot-split message.
        Assert.Equal(-1, Divide(new[] { "x", "y", "z" }, source, dir + "\\e2.pdf"));
        Assert.Equal(new[] { "GetOwnerPassword", "パスワードが違います\n正しいパスワードを入力してください", "GetOwnerPassword",
            "パスワードが違います\n正しいパスワードを入力してください", "GetOwnerPassword", "分割できません" }, shown);
        shown.Clear();
        Assert.Equal(-1, Divide(new string[0], source, dir + "\\e3.pdf"));
        Assert.Equal(new[] { "GetOwnerPassword", "分割できません" }, shown);
        Assert.False(File.Exists(Path.Combine(dir, "e2.pdf")) || File.Exists(Path.Combine(dir, "e3.pdf")));
    }

    [Fact]
    public void TakesOnlyThePermissionsPasswordOfAnOpenProtectedPdf()
    {
        var source = Pdf("open.pdf", "user", "owner");
        // The open password user is refused as not the permissions password and the dialog comes
        // again; owner then splits.
        Assert.Equal(0, Divide(new[] { "user", "owner" }, source, dir + "\\o1.pdf"));
        Assert.Equal(new[] { "GetPassword", "入力されたパスワードは「権限パスワード」ではありません\n「権限パスワード」を入力してください", "GetPassword" }, shown);
        var output = Path.Combine(dir, "o1.pdf");
        // The output still needs a password to open, and both passwords keep their roles.
        Assert.Throws<BadPasswordException>(() => new PdfReader(output));
        Assert.False(new PdfReader(output, System.Text.Encoding.ASCII.GetBytes("user")).IsOpenedWithFullPermissions);
        Assert.True(new PdfReader(output, System.Text.Encoding.ASCII.GetBytes("owner")).IsOpenedWithFullPermissions);
    }

    [Fact]
    public void ChecksBeforeSplitting()
    {
        var source = Pdf("a.pdf", null, null);
        var text = Path.Combine(dir, "a.txt");
        File.WriteAllText(text, "text");
        // A 250-character folder name pushes the source path past 255 characters.
        var longPath = Path.Combine(Directory.CreateDirectory(Path.Combine(dir, new string('d', 250))).FullName, "a.pdf");
        File.Copy(source, longPath);
        // An empty source path returns 0 and shows nothing; each later call adds one message, in
        // the order listed below.
        Assert.Equal(0, Divide(new string[0], "", dir + "\\p1.pdf"));
        Assert.Equal(-1, Divide(new string[0], text, dir + "\\p1.pdf"));
        Assert.Equal(-1, Divide(new string[0], source + ".missing", dir + "\\p1.pdf"));
        Assert.Equal(-1, Divide(new string[0], longPath, dir + "\\p1.pdf"));
        Assert.Equal(-1, Divide(new string[0], source, "", ""));
        // The same target joined by Path.Combine instead of backslashes is refused as not a full
        // path.
        Assert.Equal(-1, Divide(new string[0], source, Path.Combine(dir, "p1.pdf")));
        using (File.Open(Path.Combine(dir, "held.pdf"), FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            Assert.Equal(-1, Divide(new string[0], source, dir + "\\held.pdf"));
        Assert.Equal(new[] { "分割元ファイルがPDFファイルではありません", "分割元PDFファイル情報取得に失敗しました",
            "分割元PDFファイルパスが長過ぎます\n半角255文字以内に収めてください", "分割後PDFファイルパスが存在しません\n置換項目が正しいか確認してください",
            "分割後PDFファイルパスが不正です\nフルパスで入力してください", "既に存在している分割後PDFファイルが開かれています\nファイルを閉じてから再度分割を行なってください" }, shown);
        Assert.False(File.Exists(Path.Combine(dir, "p1.pdf")));
    }
}
