' Base of the terminal stand-ins: a loopback server where a stand-in for the device's native library
' carries each message as a 4-byte big-endian length and its bytes (one character a byte); it hands
' each message to Handle, and keeps what the device showed.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public MustInherit Class LinkedDevice
    Inherits LoopbackServer

    Private ReadOnly shownLines As New List(Of String)
    Private ReadOnly name As String
    Private client As TcpClient

    Protected Sub New(ByVal port As Integer, ByVal name As String)
        MyBase.New(port)
        Me.name = name
    End Sub

    Public Overrides Sub [Stop]()
        MyBase.Stop()
        SyncLock Me
            If client IsNot Nothing Then client.Close()
        End SyncLock
    End Sub

    ''' <summary>Everything shown or done so far.</summary>
    Public ReadOnly Property Shown As String()
        Get
            SyncLock shownLines
                Return shownLines.ToArray()
            End SyncLock
        End Get
    End Property

    Protected Sub Record(ByVal line As String)
        SyncLock shownLines
            shownLines.Add(line)
        End SyncLock
        If Echo Then Console.WriteLine("[" & name & "] " & line)
    End Sub

    ''' <summary>Acts on one message from the till; called while holding the device's lock.</summary>
    Protected MustOverride Sub Handle(ByVal message As String)

    Protected Overrides Sub Serve(ByVal connection As TcpClient)
        SyncLock Me
            client = connection
        End SyncLock
        Dim stream As NetworkStream = connection.GetStream()
        Try
            Do
                Dim header As Byte() = ReadExactly(stream, 4)
                If header Is Nothing Then Exit Do
                Dim body As Byte() = ReadExactly(stream, IPAddress.NetworkToHostOrder(BitConverter.ToInt32(header, 0)))
                If body Is Nothing Then Exit Do
                SyncLock Me
                    Handle(Encoding.GetEncoding(28591).GetString(body))
                End SyncLock
            Loop
        Catch ex As Exception
            If Echo Then Console.WriteLine("[" & name & "] " & ex.Message)
        End Try
        connection.Close()
    End Sub

    Protected Sub Send(ByVal message As String)
        Dim body As Byte() = Encoding.GetEncoding(28591).GetBytes(message)
        Dim header As Byte() = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(body.Length))
        Try
            Dim stream As NetworkStream = client.GetStream()
            stream.Write(header, 0, 4)
            stream.Write(body, 0, body.Length)
        Catch ex As Exception
        End Try
    End Sub
End Class
