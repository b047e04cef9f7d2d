Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the terminal stand-in where the pscom.dll stand-in reaches port 0, and presents the port
''' name /dev/ttyUSB1 that the code maps to port 0. P2100's state is Shared, so tests run one at a time.
''' </summary>
Public Class TerminalFixture
    Implements IDisposable

    Public ReadOnly Terminal As New P2100Terminal.Terminal(47100)
    Public ReadOnly P2100 As P2100

    Public Sub New()
        If Not IO.File.Exists("/dev/ttyUSB1") Then Process.Start("ln", "-s /dev/null /dev/ttyUSB1").WaitForExit()
        Terminal.Start()
        P2100 = New P2100()
    End Sub

    ''' <summary>Waits until the terminal has shown a line containing text.</summary>
    Public Function Showed(ByVal text As String) As Boolean
        For i As Integer = 1 To 100
            If Terminal.Shown.Any(Function(line) line.Contains(text)) Then Return True
            Thread.Sleep(20)
        Next
        Return False
    End Function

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
    End Sub
End Class

<CollectionDefinition("P2100")>
Public Class P2100Collection
    Implements ICollectionFixture(Of TerminalFixture)
End Class
