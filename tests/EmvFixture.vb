Imports System.Threading
Imports Xunit

''' <summary>
''' Starts the EMV terminal stand-in where the FG197045.dll stand-in connects, answering on COM port 1
''' (the port name /dev/ttyUSB1), and creates P2100_EMV as a till does. The maintenance check goes to a
''' fixed host on port 443: the hosts file points that name here, where a gateway stand-in serves it.
''' The bank host stand-in answers the messages P2100_EMV relays to its Host.
''' </summary>
Public Class EmvFixture
    Implements IDisposable

    Public ReadOnly Terminal As New EmvTerminal.EmvTerminal(47200)
    Public ReadOnly Emv As P2100_EMV
    Public ReadOnly Bank As New BankHost.BankHost(47600)
    Public ReadOnly Gateway As New Gateway.Gateway(443, Global.Gateway.Gateway.LocalhostCertificate(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".talnedor-gateway")))

    Public Sub New()
        If Not IO.File.Exists("/dev/ttyUSB1") Then Process.Start("ln", "-s /dev/null /dev/ttyUSB1").WaitForExit()
        If Not IO.File.ReadAllText("/etc/hosts").Contains("secure.gateway.example") Then IO.File.AppendAllText("/etc/hosts", "127.0.0.1 secure.gateway.example" & vbLf)
        Terminal.Start()
        Gateway.Start()
        Bank.Start()
        Emv = New P2100_EMV()
    End Sub

    ''' <summary>Waits up to 10 s until the terminal has shown or been sent a line containing text.</summary>
    Public Function Showed(ByVal text As String) As Boolean
        For i As Integer = 1 To 500
            If Terminal.Shown.Any(Function(line) line.Contains(text)) Then Return True
            Thread.Sleep(20)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Emv.Disconnect()
        Terminal.Stop()
        Gateway.Stop()
        Bank.Stop()
    End Sub

    ''' <summary>Runs action and returns the next AuthorizeEvent, or Nothing after 20 s.</summary>
    Public Function NextAuthorizeEvent(ByVal action As Action) As AuthorizeEventArgs
        Dim received As AuthorizeEventArgs = Nothing
        Dim handler As AuthorizeEventHandler = Sub(e) received = e
        AddHandler Emv.AuthorizeEvent, handler
        action()
        SpinWait.SpinUntil(Function() received IsNot Nothing, 20000)
        RemoveHandler Emv.AuthorizeEvent, handler
        Return received
    End Function

    ''' <summary>Runs action and returns the next CardDrawnEvent, or Nothing after 10 s.</summary>
    Public Function NextCardEvent(ByVal action As Action) As CardDrawnEventArgs
        Dim received As CardDrawnEventArgs = Nothing
        Dim handler As CardDrawnEventHandler = Sub(e) received = e
        AddHandler Emv.CardDrawnEvent, handler
        action()
        SpinWait.SpinUntil(Function() received IsNot Nothing, 10000)
        RemoveHandler Emv.CardDrawnEvent, handler
        Return received
    End Function
End Class

<CollectionDefinition("EMV")>
Public Class EmvCollection
    Implements ICollectionFixture(Of EmvFixture)
End Class
