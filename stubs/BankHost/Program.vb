' Console front of the bank host stand-in.   BankHost [PORT]   (default 47600; point P2100_EMV at it
' with SetHost("127.0.0.1:47600")). It runs until its standard input ends or says quit.
Module Program
    Sub Main(ByVal args As String())
        Dim host As New BankHost(If(args.Length > 0, CInt(args(0)), 47600))
        host.Echo = True
        host.RunConsole("[bank] ready", Sub(line)
                                        End Sub)
    End Sub
End Module
