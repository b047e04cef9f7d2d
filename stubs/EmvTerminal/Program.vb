' Console front of the EMV terminal stand-in: its operator presents the card and answers.
'   EmvTerminal [--com N] [--card TRACK2[,NAME]] [--insert TRACK2[,NAME]] [--pin DIGITS]
'   then on standard input: card TRACK2 [NAME] (swiped) | insert TRACK2 [NAME] (chip) | pin DIGITS |
'   prompt TEXT | quit
' It listens on FG197045_PORT (default 47200), where the FG197045.dll stand-in connects, and accepts a
' connection on COM port N (default 1, the port name /dev/ttyUSB1).
Module Program
    Sub Main(ByVal args As String())
        Dim port As String = Environment.GetEnvironmentVariable("FG197045_PORT")
        Dim terminal As New EmvTerminal(If(String.IsNullOrEmpty(port), 47200, CInt(port)))
        terminal.Echo = True
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "--com" : i += 1 : terminal.ComPort = args(i)
                Case "--card" : i += 1 : Command(terminal, "card " & args(i).Replace(",", " "))
                Case "--insert" : i += 1 : Command(terminal, "insert " & args(i).Replace(",", " "))
                Case "--pin" : i += 1 : Command(terminal, "pin " & args(i))
            End Select
        Next
        terminal.RunConsole("[emv terminal] ready", Sub(line) Command(terminal, line))
    End Sub

    Private Sub Command(ByVal terminal As EmvTerminal, ByVal line As String)
        Dim words As String() = line.Split({" "c}, 3)
        Select Case words(0)
            Case "card", "insert" : terminal.PresentCard(words(1), If(words.Length > 2, words(2), ""), words(0) = "insert")
            Case "pin" : terminal.EnterPin(words(1))
            Case "prompt" : terminal.Prompt(line.Substring(7))
        End Select
    End Sub
End Module
