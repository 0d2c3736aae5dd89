' Sends one mail through the MSW library using settings stored by an earlier setinItem call, and
' offers helpers that check and normalize comma-separated address lists and one that uploads a
' local CSV file by HTTP POST. setinItem must run before Sender. Sender reads the SMTP host, port,
' credentials, TLS mode, timeout and size limit from fixed positions in the shared setup array,
' and adds the strBill footer to every body. Both Sender and UtoCos report their outcome through a
' return value instead of throwing. UtoCos also reuses the strResult field to hold the CSV text.
Option Explicit On
Imports System
Imports System.Configuration
Imports System.IO
Imports System.Text
Imports MSW.MSW
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.AppDomain
Imports System.Net
Imports System.Collections.Specialized

<Assembly: CLSCompliant(True)>

<ComClass(ComClass1.ClassId, ComClass1.InterfaceId, ComClass1.EventsId)> _
Public Class ComClass1

#Region "COMサポート用"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no  longer be able to access the class.
    Public Const ClassId As String = "1159314d-c788-4e3f-ab74-574d64eef755"
    Public Const InterfaceId As String = "5353434a-3a6f-4cfa-9afb-4863194f9449"
    Public Const EventsId As String = "801607f1-c551-4cbb-9c08-090cd76ae757"
#End Region

#Region "定数"
    ''' <summary>
    ''' Sent as the "version" field of every UtoCos upload.
    ''' </summary>
    Const versionStr As String = "2.1.3"
    Const postUrl As String = "https://ryusei-support.example/ryusei/register/ryuseireg.php"
    Const consOK As Integer = 0
    ''' <summary>
    ''' Used as the caption of every message box that UtoCos shows.
    ''' </summary>
    Const consMcap As String = "流星くん -for Mail- ver2.1.3"
    ''' <summary>
    ''' Returned unchanged by GiveConsCons.
    ''' </summary>
    Const conStrKey As String = "YOUR_KEY_HERE"
    Const strItem As String = "http://schemas.microsoft.com/cdo/configuration/"
    ''' <summary>
    ''' Footer that setinItem stores in strBill when intTime is 1 or 2, and that Sender then appends
    ''' to each body; the three leading line breaks set it apart from the message text.
    ''' </summary>
    Const ryuseiAd As String = vbCrLf & vbCrLf & vbCrLf & _
        "☆彡━━━━━━━━━━━━━━━━━━━━━━━━━━━━☆彡" & vbCrLf & _
        "　◆◆ 給与明細に、営業メールに、告知メールの一括送信に！ ◆◆" & vbCrLf & _
        "　　◆ 本メールは「流星くん -for Mail-」で送信されています ◆" & vbCrLf & vbCrLf & _
        "▽ 流星くん -for Mail-とは ▽" & vbCrLf & _
        "　最大1000件送信可能なメール一括送信ソフトです。" & vbCrLf & _
        "　充実したテキスト取込や100項目に及ぶ置き換え機能に加えて、" & vbCrLf & _
        "　PDFのページ単位分割や、パスワードつきZIP作成も備えたソフトです。" & vbCrLf & vbCrLf & _
        "▽ こんな『便利！』をお届けします！！ ▽" & vbCrLf & _
        "　１.　コスト削減" & vbCrLf & _
        "　　郵送や個別メール送信に比べて、圧倒的に時間を削減ができます。" & vbCrLf & _
        "　　やり取りをメールにすることで、紙資源も節約できます。" & vbCrLf & _
        "　２.　機密保持" & vbCrLf & _
        "　　郵便事故やメールの誤送信の危険がなくなります。" & vbCrLf & _
        "　　大切な情報もパスワードつきのZIPにして、安心して送信できます。" & vbCrLf & vbCrLf & _
        "▽ 三ヶ月間無料！　詳細は下記サイトにて！ ▽" & vbCrLf & _
        "　http://www.ryusei-support.example/ryuseikun/" & vbCrLf & _
        "　問い合わせ： https://www.ryusei-support.example/ryusei/Contacts" & vbCrLf & _
        "☆彡━━━━━━━━━━━━━━━━━━━━━━━━━━━━☆彡"
#End Region

#Region "変数"
    ''' <summary>
    ''' Filled by setinItem from the comma-separated settings. Sender reads indices 0, 1 and 3
    ''' through 9, plus 11 and 13, so the list needs at least 14 fields. With fewer fields, the
    ''' index error is caught by Sender's general handler and returned as text.
    ''' </summary>
    Dim setup() As String = {""}
    ''' <summary>
    ''' Shared by two methods: Sender puts its error text here, empty on success, and UtoCos puts
    ''' the CSV file contents here.
    ''' </summary>
    Dim strResult As String = ""     'エラーが起きた時に入れる
    Dim strSubject As String = ""    '件名
    Dim strIdent() As String        '最初に送る内容
    Dim FromBcc As String = ""      '初期送信BCC

#End Region

    ''' <summary>
    ''' Footer added to every body by Sender; it is empty unless setinItem received intTime 1 or 2.
    ''' </summary>
    Private strBill As String = ""

#Region "初期設定"
    ''' <summary>
    ''' Stores settings for later Sender calls without checking them, so a short or malformed list
    ''' only shows up when Sender indexes it. intTime 1 and 2 both attach the footer, and any other
    ''' value clears it.
    ''' </summary>
    Public Sub setinItem(ByVal settings As String, _
    ByVal strBcc As String, ByVal intTime As Integer)
        setup = Split(settings, ",")        '初期アドレス
        FromBcc = strBcc                    '初期送信BCC
        ' Nothing becomes an empty string, so the later concatenation of the two BCC lists in
        ' Sender always works on text.
        If FromBcc Is Nothing Then
            FromBcc = ""
        End If

        If intTime = 1 Then
            '評価版（購入後はこちらを使用）
            Me.strBill = ryuseiAd
        ElseIf intTime = 2 Then
            '評価版（購入後はこちらを使用）
            Me.strBill = ryuseiAd
        Else
            Me.strBill = ""
        End If

    End Sub
    Public Function GiveConsCons() As String

        GiveConsCons = conStrKey

    End Function

    ''' <summary>
    ''' Returns the full path of the loaded assembly file, including the file name, not only its
    ''' folder.
    ''' </summary>
    Public Function GetVBPath() As String

        Return Me.GetType.Assembly.Location

    End Function

#End Region

    ''' <summary>
    ''' Builds a MIME encoded-word from the bytes in the given encoding, e.g. "A" in UTF-8 gives
    ''' "=?utf-8?B?QQ==?=".
    ''' </summary>
    Private Function EncodeStr(ByRef str As String, ByVal enc As Encoding) As String
        Dim base64 As String = Convert.ToBase64String(enc.GetBytes(str))
        Return String.Format("=?{0}?B?{1}?=", enc.BodyName, base64)
    End Function

    ''' <summary>
    ''' Builds a split filename parameter in which every byte is percent-encoded, even ASCII bytes.
    ''' With UTF-8, the first segment starts at 20 characters and grows by 3 per byte, so it holds
    ''' 18 bytes (74 characters). Each continuation segment starts at 13 characters and holds 20
    ''' bytes.
    ''' </summary>
    Private Function EncodeRFC2231Header(ByRef str As String, ByVal enc As Encoding) As String
        Dim result As String = ""
        Dim spacer As String = " filename*0*=" & enc.BodyName & "''"
        Dim bytes As Byte() = enc.GetBytes(str)
        Dim ccnt As Int64 = 0
        For Each b As Byte In bytes
            ' The length is checked before a byte is added, so a segment can pass 72 by one escape
            ' and is never empty.
            If spacer.Length >= 72 Then
                ccnt += 1
                result += spacer & ";" & vbCrLf
                spacer = " filename*" & ccnt & "*="
            End If
            spacer += "%" & b.ToString("X2")
        Next
        result += spacer
        Return result
    End Function

    ''' <summary>
    ''' Looks up the extension (with its dot) under HKEY_CLASSES_ROOT and reads its "Content Type"
    ''' value. It falls back to application/octet-stream when either the key or the value is
    ''' missing.
    ''' </summary>
    Private Function GetMimeTypeByExtension(ByVal extension As String) As String
        Dim regkey As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(extension)
        If regkey Is Nothing Then
            Return "application/octet-stream"
        End If
        Dim mimetype As Object = regkey.GetValue("Content Type")
        regkey.Close()
        If mimetype Is Nothing Then
            Return "application/octet-stream"
        End If
        Return CStr(mimetype)
    End Function

    Private Function OnRemoteCertificateValidationCallback(ByVal sender As Object, _
    ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
    ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
    ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        ' Accepts the certificate only if validation reported no policy error of any kind.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None

    End Function

#Region "メール送信"
    Public Function Sender(ByRef mto As String, ByRef mcc As String, _
        ByRef mbcc As String, ByRef msubj As String, ByRef mtxt As String, _
        ByRef mattach As String) As String

        Try
            Dim IName As String = setup(4)
            ' Val yields 0 for non-numeric text, so a bad port, timeout or size setting becomes 0
            ' instead of raising an error.
            Dim IPort As Integer = CInt(Val(setup(5)))
            Dim IAuth As MSW.AuthType = CType(IIf(setup(6) = "1", MSW.AuthType.Auto, MSW.AuthType.None), MSW.AuthType)
            Dim ISmtpUser As String = setup(7)
            Dim ISmtpPass As String = setup(8)
            Dim ITimeout As Integer = CInt(Val(setup(11)))
            Dim IFrom As String = GetNameAddress(setup(0), setup(1))
            ' Reply-To is kept only when the setting contains "@"; otherwise it is left empty.
            Dim IreplyTo As String = CStr(IIf(setup(3).Contains("@"), setup(3).Trim(), ""))
            ' Trim runs on the result of IIf, so a Nothing argument is turned into empty text
            ' before trimming.
            Dim ITo As String = CStr(IIf(mto IsNot Nothing, mto, "").Trim())
            Dim ICc As String = CStr(IIf(mcc IsNot Nothing, mcc, "").Trim())
            ' Joins the default BCC and the per-call BCC with a comma, e.g. "a@x" and "b@y" give
            ' "a@x,b@y". When either part is empty, the stray comma is passed to MSW as it is.
            Dim IBcc As String = CStr(IIf(FromBcc IsNot Nothing, FromBcc, "").Trim() & "," & _
                            IIf(mbcc IsNot Nothing, mbcc, "").Trim())
            Dim ISubject As String = CStr(IIf(msubj IsNot Nothing, msubj, ""))
            Dim IBody As String = CStr(IIf(mtxt IsNot Nothing, mtxt, "") _
                & IIf(strBill IsNot Nothing, strBill, ""))
            Dim ISsl As String = setup(9)
            Dim IMaxBytes As Integer = CInt(Val(setup(13)))
            Dim strAttaches As String = CStr(IIf(mattach IsNot Nothing, mattach, "").Trim())

            Dim IsslStatus As MSW.SSLType = MSW.SSLType.NONE
            ' Values "1" and "3" select implicit SSL, and "2" and "4" select STARTTLS. Any other
            ' value, "0" included, leaves the connection unencrypted.
            Select Case ISsl
                Case "1"
                    IsslStatus = MSW.SSLType.SmtpOverSSL
                Case "2"
                    IsslStatus = MSW.SSLType.StartTLS
                Case "3"
                    IsslStatus = MSW.SSLType.SmtpOverSSL
                Case "4"
                    IsslStatus = MSW.SSLType.StartTLS
            End Select

            Dim mswObj As MSW.MSW = MSW.MSW.Get( _
                IName, IPort, IAuth, ISmtpUser, ISmtpPass, IsslStatus, IMaxBytes)
            mswObj.Timeout = ITimeout
            mswObj.From = IFrom
            mswObj.ReplyTo = IreplyTo
            mswObj.To = ITo
            mswObj.Cc = ICc
            mswObj.Bcc = IBcc
            mswObj.Subject = ISubject
            mswObj.Body = IBody
            If strAttaches.Length > 0 Then
                Dim filePath As String
                ' Attachments are given one path per line, separated by CRLF; each path is trimmed
                ' and gets a MIME type from its extension.
                For Each filePath In Split(strAttaches, vbCrLf)
                    mswObj.Files.Add(filePath.Trim, Me.GetMimeTypeByExtension(Path.GetExtension(filePath)))
                Next
            End If
            mswObj.Send()
            ' An empty return value therefore means the mail was sent.
            strResult = ""
        Catch ex As MSW.MSWException
            strResult = "(" + ex.ErrCode.ToString + ")" + ex.Message
        Catch ex As System.Net.Mail.SmtpException
            strResult = "(" + Val(ex.StatusCode).ToString + ")" + ex.Message
        Catch ex As System.Security.Authentication.InvalidCredentialException
            strResult = "(SSL)" + ex.Message
        Catch ex As System.Security.Authentication.AuthenticationException
            strResult = "(SSL)" + ex.Message
        Catch ex As Exception
            ' Any other failure returns Err.Number, the exception type, the message and the full
            ' exception text.
            strResult = Err.Number & " : " & ex.GetType.ToString & vbCrLf & ex.Message.ToString & vbCrLf & ex.ToString
        Finally
            ' Runs after every call, whether the send succeeded or failed.
            GC.Collect()
        End Try

        Sender = strResult

    End Function

#End Region

#Region "チェッカー補助ツール"


    ''' <summary>
    ''' カンマ区切りのアドレスを配列で返す
    ''' </summary>
    ''' <param name="adrStr">アドレスの複数行文字列</param>
    ''' <returns>アドレス一覧 正しいアドレスがない場合長さ0の配列</returns>
    Public Function GetAddrStrs(ByVal adrStr As String) As String()

        ' Splits at every comma, including a comma inside a quoted display name, and skips empty
        ' entries. Display names are dropped, so "Taro <a@b>" gives "a@b". Any entry MailAddress
        ' rejects aborts the whole call with a message naming both the full input and the bad
        ' entry.
        Dim addrs() As String = adrStr.Split(",")
        Dim destAddrs As New List(Of String)

        For Each addr As String In addrs
            addr = addr.Trim
            If addr.Length > 0 Then
                Try
                    destAddrs.Add(New System.Net.Mail.MailAddress(addr).Address)
                Catch ex As Exception
                    Throw New Exception("「" & adrStr & "」内のアドレス「" & addr & "」を不正だと判定しました。")
                End Try
            End If
        Next

        GetAddrStrs = destAddrs.ToArray

    End Function

    ''' <summary>
    ''' 「表示名 <アドレス>」形式に正規化する
    ''' </summary>
    Public Function GetNormalAddrs(ByVal adrStr As String) As String

        Dim addrs() As String = adrStr.Split(",")
        Dim destAddrs As New List(Of String)

        For Each addr As String In addrs
            addr = addr.Trim
            If addr.Length > 0 Then
                Try
                    ' Parsing removes quotes around the display name, so "\"Taro\" <a@b>, c@d" is
                    ' returned as "Taro <a@b>, c@d".
                    Dim oneAddr As New System.Net.Mail.MailAddress(addr)
                    If oneAddr.DisplayName.Length > 0 Then
                        destAddrs.Add(oneAddr.DisplayName & " <" & oneAddr.Address & ">")
                    Else
                        destAddrs.Add(oneAddr.Address)
                    End If
                Catch ex As Exception
                    Throw New Exception("「" & adrStr & "」内のアドレス「" & addr & "」を不正だと判定しました。")
                End Try
            End If
        Next

        Return String.Join(", ", destAddrs.ToArray)

    End Function


    ''' <summary>
    ''' 不正な「<」を補正するツール
    ''' </summary>
    Public Function AddressRep(ByVal strTarget As String) As String

        Dim kakko As Long
        Dim kaku As Long = 1

        ' InStr is 1-based. After a space is inserted, the "<" moves right by one; searching again
        ' from kakko finds it, and the next scan starts just past it. Trace for "a<b<c": a space
        ' goes in before position 2, giving "a <b<c"; the scan resumes at 4 and finds "<" at 5,
        ' giving "a <b <c"; the scan then resumes at 7 and stops.
        Do While InStr(kaku, strTarget, "<", CompareMethod.Text) <> 0
            kakko = InStr(kaku, strTarget, "<", CompareMethod.Text)
            ' StrConv narrows the character before "<", so a full-width space also counts as a
            ' space. Example: "Taro<a@b>" becomes "Taro <a@b>". A "<" at position 1 is left
            ' alone.
            If kakko > 1 AndAlso StrConv(Mid(strTarget, kakko - 1, 1), vbNarrow) <> " " Then
                strTarget = strTarget.Insert(kakko - 1, " ")
            End If
            kaku = InStr(CInt(kakko), strTarget, "<", CompareMethod.Text) + 1
        Loop

        Return strTarget

    End Function

#End Region

#Region "申請補助"

#Region "申請処理"

    ''' <summary>
    ''' 申請する
    ''' </summary>
    ''' <param name="strVBpath">configコンフィグ参照先</param>
    ''' <param name="intKind">申請種別</param>
    ''' <returns>処理結果代入
    ''' 0:OK
    ''' -1:失敗
    ''' </returns>
    Public Function UtoCos(ByVal strVBpath As String, ByVal intKind As Integer) As Integer

        Dim srReadCsv As StreamReader
        Dim strTroub As String = ""
        Dim intResult As Integer = -1

        'config.csvファイル読み込み
        Try
            srReadCsv = New IO.StreamReader(strVBpath & "\config2.csv", _
                System.Text.Encoding.GetEncoding(932))
            ' This overwrites any error text that Sender left in the shared field.
            strResult = srReadCsv.ReadToEnd
            srReadCsv.Close()
            srReadCsv.Dispose()
            srReadCsv = Nothing
        Catch ex As Exception
            MsgBox("サンプル社に送信するデータの作成が失敗しました。申請できません。" & vbNewLine & "流星くんダウンロードサイトからお問い合わせください", MsgBoxStyle.Exclamation, consMcap)
            If srReadCsv IsNot Nothing Then srReadCsv.Dispose()
            srReadCsv = Nothing
            Return -1
        End Try

        '申請先に書き込む
        If strResult = "" Then
            '空白
        Else
            Dim client As WebClient = New WebClient()
            Dim postData As NameValueCollection = New NameValueCollection
            postData.Add("version", versionStr)
            postData.Add("kind", intKind.ToString())
            postData.Add("datacsv", strResult)
            Dim resFromServer() As Byte = New Byte() {}
            Dim lastError As String = ""

            Try

                ' intResult becomes consOK as soon as the upload returns. In the catch block, a
                ' value still at 0 means the request reached the server but the reply was empty or
                ' unusable, while -1 means a network failure or an "Error" reply.
                resFromServer = client.UploadValues(My.MySettings.Default.PostUrl, "POST", postData)
                intResult = consOK
                lastError = Encoding.UTF8.GetString(resFromServer)

                If String.IsNullOrEmpty(lastError) Then
                    Throw New Exception("正しいレスポンスを取得できませんでした。")
                End If

                ' A reply that starts with "Error" counts as a refusal; the catch block shows that
                ' reply and then a general failure message.
                If lastError.Substring(0, 5) = "Error" Then
                    intResult = -1
                    Throw New Exception("Errorレスポンスが返りました")
                End If

                MsgBox(lastError, MsgBoxStyle.Information, consMcap)

            Catch ex As Exception

                ' This branch does not return, so execution continues below with intResult at -1
                ' and the file is not emptied.
                If intResult = consOK Then
                    intResult = -1
                    MsgBox("申請が失敗した可能性があります。" & vbNewLine _
                    & "5分以上待っても確認メールが届かない場合は、" & vbNewLine _
                    & "お手数をおかけいたしますが、もう一度手続きを行うか、" & vbNewLine _
                    & "流星くんダウンロードサイトからお問い合わせください。", MsgBoxStyle.Exclamation, consMcap)
                Else
                    If Not String.IsNullOrEmpty(lastError) Then
                        MsgBox(lastError, MsgBoxStyle.Exclamation, consMcap)
                    End If
                    MsgBox(Err.Number & " : 申請が失敗しました。" & vbNewLine _
        & "何度も申請に失敗する場合、お手数をおかけいたしますが、" & vbNewLine _
        & "インストールフォルダのsystemフォルダ内の、config2.csvを弊社までご送付ください。" & vbNewLine _
        & "弊社にて受領し、申請内容の作業を行います。", MsgBoxStyle.Exclamation, consMcap)
                    Return -1
                End If

            End Try


        End If

        ' Emptying the file makes the next UtoCos call find no data and skip the upload.
        If intResult = consOK Then CreateEmpFile(strVBpath & "\config2.csv")

        Return intResult

    End Function

    ''' <summary>
    ''' 空ファイル作成
    ''' </summary>
    Public Function CreateEmpFile(ByRef strCFilePath As String) As Integer

        ' File.Create truncates an existing file or creates a new one; Using closes it at once,
        ' leaving it zero-length.
        Using fs As IO.FileStream = IO.File.Create(strCFilePath)
        End Using
        CreateEmpFile = consOK

    End Function

#End Region

    ''' <summary>
    ''' Opens the machine-wide key read-only and returns its SystemDir value. It returns an empty
    ''' string when the key or the value is missing.
    ''' </summary>
    Public Function GetRyuseiSystemDir() As String
        Dim regkey As Microsoft.Win32.RegistryKey
        regkey = Registry.LocalMachine.OpenSubKey(
 "Software\DrabeRix\Ryuseikun", False)
        If regkey Is Nothing Then
            Return ""
        End If

        'レジストリから値を取得
        Dim systemDir As String = DirectCast(regkey.GetValue("SystemDir", ""), String)
        regkey.Close()
        Return systemDir

    End Function

#End Region

End Class
