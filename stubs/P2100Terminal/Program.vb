' Console front of the P2100 terminal stand-in: its operator types the customer's input.
'   P2100Terminal [--k1200] [--swipe TRACK2[,TRACK3]] [--key K] [--pin DIGITS] ...
'   then on standard input: swipe TRACK2 [TRACK3] | key K | pin [DIGITS] | quit
'   (keys: E = OK, C = cancel, 1 and 2 = the left and right soft keys)
' It listens on PSCOM_BASE_PORT (default 47100), which the pscom.dll stand-in reaches as port 0.
Module Program
    Sub Main(ByVal args As String())
        Dim basePort As String = Environment.GetEnvironmentVariable("PSCOM_BASE_PORT")
        Dim terminal As New Terminal(If(String.IsNullOrEmpty(basePort), 47100, CInt(basePort)))
        terminal.Echo = True
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "--k1200" : terminal.Identification = "HFT507;SEC1;SN0012345;77;V2;SW0"
                Case "--swipe" : i += 1 : Command(terminal, "swipe " & args(i).Replace(",", " "))
                Case "--key" : i += 1 : Command(terminal, "key " & args(i))
                Case "--pin" : i += 1 : Command(terminal, "pin " & args(i))
            End Select
        Next
        terminal.RunConsole("[terminal] ready", Sub(line) Command(terminal, line))
    End Sub

    Private Sub Command(ByVal terminal As Terminal, ByVal line As String)
        Dim words As String() = line.Split(" "c)
        Select Case words(0)
            Case "swipe" : terminal.Swipe(words(1), If(words.Length > 2, words(2), ""))
            Case "key" : terminal.PressKey(words(1))
            Case "pin" : terminal.EnterPin(If(words.Length > 1, words(1), ""))
        End Select
    End Sub
End Module
