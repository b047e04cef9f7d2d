' What a till does with the library: connect to the terminal, show a text, read a card, authorise an amount.
' With "begin" it runs the whole transaction through BeginTransaction instead, the terminal asking for
' the card, PIN and amount confirmation. With "emv" it reads a card at the EMV terminal (P2100_EMV), then
' pays with it.
Imports System.Threading
Imports Talnedor.Position

Module Program
    ''' <summary>
    ''' Signalled by OnCardDrawn. The main thread blocks on it because card events arrive
    ''' asynchronously. It is never reset, so once set, any later wait on it returns at once.
    ''' </summary>
    Private ReadOnly cardRead As New ManualResetEvent(False)
    ''' <summary>
    ''' Signalled by OnAuthorize. Like cardRead, it stays set after the first AuthorizeEvent.
    ''' </summary>
    Private ReadOnly authorized As New ManualResetEvent(False)

    Sub Main(ByVal args As String())
        ' "emv" is checked first, so it wins over "begin" when both are given.
        If args.Contains("emv") Then
            RunEmv()
            Return
        End If
        Dim terminal As New P2100()
        ' The handlers are attached before any call that could raise these events, so no early
        ' event is lost.
        AddHandler terminal.CardDrawnEvent, AddressOf OnCardDrawn
        AddHandler terminal.AuthorizeEvent, AddressOf OnAuthorize
        terminal.SetHost("localhost:47443")
        terminal.SetTerminalID("1400012")
        terminal.SetTellusPayID("10000001")
        Console.WriteLine("Connect: " & terminal.Connect())
        terminal.SetText("Welcome", 0)
        If args.Contains("begin") Then
            Console.WriteLine("BeginTransaction: " & terminal.BeginTransaction("10000", "2500", "752", "1"))
            ' The WaitOne result is ignored, so the receipt data is read even if no AuthorizeEvent
            ' came within 60 s.
            authorized.WaitOne(60000)
            Console.WriteLine("GetReceiptData: " & terminal.GetReceiptData())
        Else
            Console.WriteLine("BeginManagedTransaction: " & terminal.BeginManagedTransaction("1"))
            Console.WriteLine("RequestCard: " & terminal.RequestCard())
        End If
        ' In "begin" mode this block is skipped. If no card event comes within 60 s, the program
        ' goes straight to Disconnect.
        If Not args.Contains("begin") AndAlso cardRead.WaitOne(60000) Then
            Console.WriteLine("GetCardData: " & terminal.GetCardData())
            Console.WriteLine("EnterAmount: " & terminal.EnterAmount("100.00", "25.00"))
            Console.WriteLine("RequestAuthorize: " & terminal.RequestAuthorize())
            authorized.WaitOne(10000)
            Console.WriteLine("GetReceiptData: " & terminal.GetReceiptData())
        End If
        Console.WriteLine("Disconnect: " & terminal.Disconnect())
    End Sub

    Private Sub RunEmv()
        Dim terminal As New P2100_EMV()
        AddHandler terminal.CardDrawnEvent, AddressOf OnCardDrawn
        AddHandler terminal.AuthorizeEvent, AddressOf OnAuthorize
        terminal.SetHost("127.0.0.1:47600")
        Console.WriteLine("Connect: " & terminal.Connect())
        Console.WriteLine("ReadCardOnly: " & terminal.ReadCardOnly("Please insert card", ""))
        ' If the card wait times out, the card details are not printed, but BeginTransaction still
        ' runs.
        If cardRead.WaitOne(60000) Then Console.WriteLine("Card holder " & terminal.GetCardholderName() & ", expires " & terminal.GetExpireDate() & ", GetCardData " & terminal.GetCardData())
        Console.WriteLine("BeginTransaction: " & terminal.BeginTransaction("10000", "2500", "752", "1"))
        authorized.WaitOne(60000)
        Console.WriteLine("GetReceiptData: " & terminal.GetReceiptData())
        Console.WriteLine("Disconnect: " & terminal.Disconnect())
    End Sub

    Private Sub OnCardDrawn(ByVal e As CardDrawnEventArgs)
        Console.WriteLine("CardDrawnEvent: card " & e.CardData & ", process code " & e.ProcessCode & ", credit card " & e.CreditCard & ", read error " & e.ReadError)
        ' Releases the 60 s card wait in Main or RunEmv.
        cardRead.Set()
    End Sub

    Private Sub OnAuthorize(ByVal e As AuthorizeEventArgs)
        Console.WriteLine("AuthorizeEvent: approved " & e.AuthorizeOK & ", response code " & e.ResponseCode & ", authorization number " & e.AuthNo)
        ' Releases the authorisation wait. Because this handler runs on the library's event
        ' thread, it can fire after the method that started it has returned.
        authorized.Set()
    End Sub
End Module
