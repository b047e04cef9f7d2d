' What a till does with the library: connect to the terminal, show a text, read a card.
Imports System.Threading
Imports Talnedor.Position

Module Program
    Private ReadOnly cardRead As New ManualResetEvent(False)

    Sub Main()
        Dim terminal As New P2100()
        AddHandler terminal.CardDrawnEvent, AddressOf OnCardDrawn
        terminal.SetTerminalID("1400012")
        terminal.SetTellusPayID("10000001")
        Console.WriteLine("Connect: " & terminal.Connect())
        terminal.SetText("Welcome", 0)
        Console.WriteLine("BeginManagedTransaction: " & terminal.BeginManagedTransaction("1"))
        Console.WriteLine("RequestCard: " & terminal.RequestCard())
        If cardRead.WaitOne(60000) Then Console.WriteLine("GetCardData: " & terminal.GetCardData())
        Console.WriteLine("Disconnect: " & terminal.Disconnect())
    End Sub

    Private Sub OnCardDrawn(ByVal e As CardDrawnEventArgs)
        Console.WriteLine("CardDrawnEvent: card " & e.CardData & ", process code " & e.ProcessCode & ", credit card " & e.CreditCard & ", read error " & e.ReadError)
        cardRead.Set()
    End Sub
End Module
