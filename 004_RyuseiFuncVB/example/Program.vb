' Example host of ComClass1: does the calling application's part and no more.
'   send <settings line> <initial BCC> <to> <cc> <bcc> <subject> <body> [attachment ...]
'   check <addresses>
'   apply <folder> <kind>
'   info
Module Program

    Sub Main(ByVal args() As String)
        Dim com As New RyuseiFuncVB.ComClass1
        Select Case args(0)
            Case "send"
                ' trial flag 1: there is no purchase behind the example, so the advertising footer stays
                com.setinItem(args(1), args(2), 1)
                Console.WriteLine("[" & com.Sender(args(3), args(4), args(5), args(6), args(7), String.Join(vbCrLf, args.Skip(8))) & "]")
            Case "check"
                Try
                    For Each addr As String In com.GetAddrStrs(args(1))
                        Console.WriteLine(addr)
                    Next
                    Console.WriteLine(com.GetNormalAddrs(args(1)))
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
                Console.WriteLine(com.AddressRep(args(1)))
            Case "apply"
                Console.WriteLine(com.UtoCos(args(1), CInt(args(2))))
            Case "info"
                Console.WriteLine(com.GetRyuseiSystemDir())
                Console.WriteLine(com.GiveConsCons())
                Console.WriteLine(com.GetVBPath())
        End Select
    End Sub

End Module
