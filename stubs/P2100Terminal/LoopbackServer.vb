' Base of the stand-ins that listen on loopback TCP (the terminals, the gateway, the bank host): accepts
' one connection after another and hands each to Serve until stopped, and runs the console front.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public MustInherit Class LoopbackServer
    ''' <summary>Echoes what the stand-in shows or does to the console.</summary>
    Public Property Echo As Boolean

    Private ReadOnly listener As TcpListener

    Protected Sub New(ByVal port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim acceptor As New Thread(AddressOf AcceptLoop)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub

    Public Overridable Sub [Stop]()
        listener.Stop()
    End Sub

    ''' <summary>Serves one connection; the next is accepted when it returns.</summary>
    Protected MustOverride Sub Serve(ByVal connection As TcpClient)

    Private Sub AcceptLoop()
        Try
            Do
                Serve(listener.AcceptTcpClient())
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Reads count bytes, or returns Nothing when the connection ends first.</summary>
    Protected Shared Function ReadExactly(ByVal stream As NetworkStream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(data, done, count - done)
            If n <= 0 Then Return Nothing
            done += n
        End While
        Return data
    End Function

    ''' <summary>
    ''' The console front: starts, writes ready, hands each line of standard input to command until it
    ''' ends or says quit, then stops.
    ''' </summary>
    Public Sub RunConsole(ByVal ready As String, ByVal command As Action(Of String))
        Start()
        Console.WriteLine(ready)
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing OrElse line = "quit" Then Exit Do
            command(line)
        Loop
        [Stop]()
    End Sub
End Class
