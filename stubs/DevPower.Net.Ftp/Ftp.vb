' Stand-in for the third-party DevPower.Net.Ftp component (no registry serves it). Only the
' members that FTP.vb calls; the transfer itself is handed on to System.Net.FtpWebRequest.
Imports System.IO
Imports System.Net

Namespace DevPower.Net
    Public Class Ftp
        Public Enum TransferType
            Ascii
            Binary
        End Enum

        Public Class ConnectionStateEventArgs
            Inherits EventArgs
            Public ReadOnly Connected As Boolean
            Public Sub New(ByVal connected As Boolean)
                Me.Connected = connected
            End Sub
        End Class

        Public Class TransferEventArgs
            Inherits EventArgs
            Public ReadOnly RemoteFile As String
            Public ReadOnly Bytes As Long
            Public Sub New(ByVal remoteFile As String, ByVal bytes As Long)
                Me.RemoteFile = remoteFile
                Me.Bytes = bytes
            End Sub
        End Class

        Public Event ConnectionState(ByVal sender As Object, ByVal e As ConnectionStateEventArgs)
        Public Event TransferComplete(ByVal sender As Object, ByVal e As TransferEventArgs)

        Public Property Passive As Boolean = True
        Public Property TransferMode As TransferType = TransferType.Binary

        Private baseUri As String
        Private credentials As NetworkCredential
        Private connected As Boolean

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return connected
            End Get
        End Property

        ''' <summary>Logs in by asking the server for its working directory.</summary>
        Public Sub Connect(ByVal server As String, ByVal user As String, ByVal password As String, ByVal port As Integer, ByVal wait As Boolean)
            baseUri = "ftp://" & server & ":" & port & "/"
            credentials = New NetworkCredential(user, password)
            Using response As FtpWebResponse = CType(NewRequest(baseUri, WebRequestMethods.Ftp.PrintWorkingDirectory).GetResponse(), FtpWebResponse)
            End Using
            connected = True
            RaiseEvent ConnectionState(Me, New ConnectionStateEventArgs(True))
        End Sub

        Public Sub Disconnect()
            connected = False
            RaiseEvent ConnectionState(Me, New ConnectionStateEventArgs(False))
        End Sub

        Public Sub GetFile(ByVal remoteFile As String, ByVal localPath As String, ByVal localFile As String)
            Dim bytes As Long
            Using response As WebResponse = NewRequest(baseUri & remoteFile.TrimStart("/"c), WebRequestMethods.Ftp.DownloadFile).GetResponse(),
                  source As Stream = response.GetResponseStream(),
                  target As New FileStream(Path.Combine(localPath, localFile), FileMode.Create)
                source.CopyTo(target)
                bytes = target.Length
            End Using
            RaiseEvent TransferComplete(Me, New TransferEventArgs(remoteFile, bytes))
        End Sub

        Private Function NewRequest(ByVal uri As String, ByVal method As String) As FtpWebRequest
            Dim request As FtpWebRequest = CType(WebRequest.Create(uri), FtpWebRequest)
            request.Method = method
            request.Credentials = credentials
            request.UsePassive = Passive
            request.UseBinary = (TransferMode = TransferType.Binary)
            Return request
        End Function
    End Class
End Namespace
