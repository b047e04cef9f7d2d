Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the terminal stand-in where the pscom.dll stand-in reaches port 0, and presents the port
''' name /dev/ttyUSB1 that the code maps to port 0; starts the gateway stand-in and points P2100 at it.
''' P2100's state is Shared, so tests run one at a time.
''' </summary>
Public Class TerminalFixture
    Implements IDisposable

    Public ReadOnly Terminal As New P2100Terminal.Terminal(47100)
    Public ReadOnly P2100 As P2100
    Public ReadOnly Gateway As New Gateway.Gateway(47443, Global.Gateway.Gateway.LocalhostCertificate(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".talnedor-gateway")))

    Public Sub New()
        If Not IO.File.Exists("/dev/ttyUSB1") Then Process.Start("ln", "-s /dev/null /dev/ttyUSB1").WaitForExit()
        Terminal.Start()
        Gateway.Start()
        P2100 = New P2100()
        P2100.SetHost("localhost:47443")
        P2100.SetTellusPayID(Gateway.TellusPayID)
        P2100.SetTerminalID(Gateway.TerminalID)
    End Sub

    ''' <summary>Whether the transaction status has bit set.</summary>
    Public Function Has(ByVal bit As P2100.TransactionStatusEnum) As Boolean
        Return (P2100.GetTransactionStatus() And bit) <> 0
    End Function

    ''' <summary>Waits until the terminal has shown a line containing text.</summary>
    Public Function Showed(ByVal text As String) As Boolean
        For i As Integer = 1 To 100
            If Terminal.Shown.Any(Function(line) line.Contains(text)) Then Return True
            Thread.Sleep(20)
        Next
        Return False
    End Function

    ''' <summary>Runs action and returns the next AuthorizeEvent, or Nothing after 20 s.</summary>
    Public Function NextAuthorizeEvent(ByVal action As Action) As AuthorizeEventArgs
        Dim received As AuthorizeEventArgs = Nothing
        Dim done As New ManualResetEvent(False)
        Dim handler As AuthorizeEventHandler = Sub(e)
                                                   received = e
                                                   done.Set()
                                               End Sub
        AddHandler P2100.AuthorizeEvent, handler
        action()
        done.WaitOne(20000)
        RemoveHandler P2100.AuthorizeEvent, handler
        Return received
    End Function

    ''' <summary>Starts a managed transaction and reads the card track2 from the terminal stand-in.</summary>
    Public Sub ManagedCard(ByVal track2 As String)
        P2100.BeginManagedTransaction("1")
        NextCardEvent(Sub()
                          P2100.RequestCard()
                          Terminal.Swipe(track2)
                      End Sub)
        ' The card is read once its process code is set (an event of an earlier card may come first).
        SpinWait.SpinUntil(Function() P2100.GetProcessCode() <> "", 5000)
    End Sub

    ''' <summary>Runs action and returns the next CardDrawnEvent, or Nothing after 5 s.</summary>
    Public Function NextCardEvent(ByVal action As Action) As CardDrawnEventArgs
        Dim received As CardDrawnEventArgs = Nothing
        Dim done As New ManualResetEvent(False)
        Dim handler As CardDrawnEventHandler = Sub(e)
                                                   received = e
                                                   done.Set()
                                               End Sub
        AddHandler P2100.CardDrawnEvent, handler
        action()
        done.WaitOne(5000)
        RemoveHandler P2100.CardDrawnEvent, handler
        Return received
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        P2100.CancelManagedTransaction()
        P2100.Disconnect()
        Terminal.Stop()
        Gateway.Stop()
    End Sub
End Class

<CollectionDefinition("P2100")>
Public Class P2100Collection
    Implements ICollectionFixture(Of TerminalFixture)
End Class
