' Console front of the gateway stand-in.   Gateway [PORT]   (default 47443)
' On standard input its operator types: maintenance SHORT LONG | maintenance off | quit
Imports System.IO

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 47443)
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".talnedor-gateway")
        Dim gateway As New Gateway(port, Gateway.LocalhostCertificate(folder))
        gateway.Echo = True
        gateway.RunConsole("[gateway] ready on localhost:" & port,
                           Sub(line)
                               Dim words As String() = line.Split({" "c}, 3)
                               If words(0) = "maintenance" Then
                                   gateway.Maintenance = If(words(1) = "off", "0,0,,", "1,1," & words(1) & "," & If(words.Length > 2, words(2), ""))
                               End If
                           End Sub)
    End Sub
End Module
