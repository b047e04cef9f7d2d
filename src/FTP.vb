Imports DevPower.Net
Imports System.IO

''' <summary>
''' FTP download with a single overall time limit. It is internal and hidden from COM.
''' </summary>
<System.Runtime.InteropServices.Guid("FCFC42E6-FFCF-4f29-98E1-C597717ADD35")> _
<System.Runtime.InteropServices.ComVisible(False)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Friend Class FTP

    Private Structure GetFileStruct
        Public RemoteFile As String
        Public LocalPath As String
        Public LocalFile As String
    End Structure

    Private Structure ConnectStruct
        Public Server As String
        Public User As String
        Public Password As String
        Public Port As Integer
    End Structure

    Protected Const FTP_DLL_FILENAME As String = "DevPower.Net.Ftp.dll"
    ''' <summary>
    ''' One component per instance is shared between the caller and the worker threads, so one
    ''' instance should run only one download at a time.
    ''' </summary>
    Private WithEvents FtpComponent As DevPower.Net.Ftp
    Private Shared isReady As Boolean

    ''' <summary>
    ''' strAdress must be "host:port". The time limit is in milliseconds and covers both the connect
    ''' and the transfer. Returns False on any failure and never throws.
    ''' </summary>
    Friend Function downloadFile(ByVal strAdress As String, ByVal strUser As String, ByVal strPassword As String, ByVal strTimeoutMS As String, ByVal strFileName As String, ByVal strLocalPath As String, ByVal strLocalFileName As String) As Boolean
        Dim BeforeConnect As DateTime

        BeforeConnect = DateTime.Now()

        Try
            If connect(strAdress, strUser, strPassword, strTimeoutMS) Then
                ' Ticks are 100 ns units, so dividing by 10000 gives milliseconds. For example, a
                ' 5000 ms limit and a 1200 ms connect leave 3800 ms for the transfer.
                strTimeoutMS = strTimeoutMS - ((DateTime.Now.Ticks - BeforeConnect.Ticks) / 10000)
                ' we have AFTER connect timeoutMS - time it took to connect
                If strTimeoutMS > 0 Then
                    If fetchFile(strFileName, strLocalFileName, strLocalPath, strTimeoutMS) Then
                        disconnect()
                        Return True
                    End If
                End If
            End If
            ' Reached on every failure path, so the connection is always closed before returning
            ' False.
            disconnect()
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects on a worker thread so the wait can be bounded. An address without a port part, or
    ''' with a port that is not numeric, returns False without trying to connect.
    ''' </summary>
    Private Function connect(ByVal strAdress As String, ByVal strUser As String, ByVal strPassword As String, ByVal timeoutMS As Integer) As Boolean
        Dim port As Integer
        Dim tmp() As String
        Dim arg As ConnectStruct
        Dim connectThread As Threading.Thread

        Try
            tmp = strAdress.Split(":"c)
            If tmp.Length < 2 Then
                Return False
            End If

            If IsNumeric(tmp(1)) = False Then
                Return False
            Else
                port = CInt(tmp(1))
            End If

            ' Create argument
            arg = New ConnectStruct
            arg.Server = tmp(0)
            arg.User = strUser
            arg.Password = strPassword
            arg.Port = port

            ' Start connect in new thread with new data
            connectThread = New Threading.Thread(AddressOf ConnectFTP)
            connectThread.Start(arg)

            ' Wait for thread to finish, kill if timeout
            If connectThread.Join(timeoutMS) Then
                ' If the thread finished but is not connected, execution falls through and the
                ' function returns its default, False.
                If FtpComponent.IsConnected Then
                    Return True
                End If
            Else
                ' Disconnects before aborting so that the component is not left mid-connect.
                disconnect()
                Try
                    connectThread.Abort()
                Catch myException As Exception
                End Try
                Return False
            End If

        Catch myException As Exception
            Return False
        End Try
    End Function

    Private Sub disconnect()
        If Not FtpComponent Is Nothing Then
            Try
                FtpComponent.Disconnect()
            Catch ex As Exception
                'Ignore.
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Downloads on a worker thread, bounded by timeoutMS. If there is no connection, it falls
    ''' through and returns False.
    ''' </summary>
    Private Function fetchFile(ByVal strReFile As String, ByVal strLoFile As String, ByVal strLoPath As String, ByVal timeoutMS As Integer) As Boolean
        Dim arg As GetFileStruct
        Dim getFileThread As Threading.Thread

        Try
            If FtpComponent.IsConnected Then
                FtpComponent.TransferMode = DevPower.Net.Ftp.TransferType.Binary 'BIN-ER
                isReady = False

                ' Create argument
                arg = New GetFileStruct
                arg.RemoteFile = strReFile
                arg.LocalPath = strLoPath
                arg.LocalFile = strLoFile

                ' Start getFile in new thread with new data
                getFileThread = New Threading.Thread(AddressOf GetFile)
                getFileThread.Start(arg)

                ' Wait for thread to finish, kill if timeout
                If getFileThread.Join(timeoutMS) Then
                    ' Done
                    Try
                        FtpComponent.Disconnect()
                    Catch ex As Exception
                    End Try
                    ' Success needs the worker thread to have finished the transfer (isReady), so a
                    ' local file left from an earlier run does not count.
                    If isReady AndAlso File.Exists(strLoPath & "\" & strLoFile) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    disconnect()
                    Try
                        getFileThread.Abort()
                    Catch ex As Exception

                    End Try
                    Return False

                End If
            End If
        Catch myException As Exception
            Return False
        End Try
    End Function

    Private Sub FtpComponent_ConnectionState(ByVal sender As Object, ByVal e As DevPower.Net.Ftp.ConnectionStateEventArgs) Handles FtpComponent.ConnectionState

    End Sub

    Private Sub FtpComponent_TransferComplete(ByVal sender As System.Object, ByVal e As DevPower.Net.Ftp.TransferEventArgs) Handles FtpComponent.TransferComplete

    End Sub

    Friend Sub New()
        FtpComponent = New DevPower.Net.Ftp

    End Sub


    ''' <summary>
    ''' Extract ressource to right place befor loading.
    ''' </summary>
    ''' <remarks>When in COM Mode, the assembly will be found om the GAC, otherwise in debug or common folder, or application folder</remarks>
    Shared Sub New()
        Try
            Dim currentAssembly As System.Reflection.Assembly
            Dim absoluteCodebaseUri As Uri
            Dim fileInfo As FileInfo

            currentAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            absoluteCodebaseUri = New Uri(currentAssembly.GetName.CodeBase)
            fileInfo = New FileInfo(absoluteCodebaseUri.GetComponents(UriComponents.Path, UriFormat.SafeUnescaped))

            Directory.SetCurrentDirectory(fileInfo.DirectoryName)
            ' Writes the DLL next to this assembly's own code base. Any failure falls back to a
            ' relative path, which resolves against the current directory.
            ResourceExtractor.ExtractResourceToFile("Talnedor.Position." & FTP_DLL_FILENAME, fileInfo.DirectoryName & "\" & FTP_DLL_FILENAME)
        Catch ex As Exception
            ' Not COM assembly - resolve DLL name from application directory
            ' (debug or release assemblies will be found in same folder executing application)
            ResourceExtractor.ExtractResourceToFile("Talnedor.Position." & FTP_DLL_FILENAME, FTP_DLL_FILENAME)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Exceptions are swallowed, so failures show up only as isReady
    ''' left False or a timed-out join.
    ''' </summary>
    Protected Sub GetFile(ByVal data As Object)
        Dim arg As GetFileStruct = CType(data, GetFileStruct)

        Try
            If FtpComponent.IsConnected Then
                FtpComponent.GetFile(arg.RemoteFile, arg.LocalPath, arg.LocalFile)
                isReady = True

            Else
                ' Ombytta autentiseringsuppgifter betr anledning ändring i FTP-versionen
                FtpComponent.Passive = False
            End If
        Catch ex As Exception
            ' Ombytta autentiseringsuppgifter betr anledning ändring i FTP-versionen
            FtpComponent.Passive = False
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Exceptions are swallowed, and the caller checks IsConnected after
    ''' the join instead.
    ''' </summary>
    Protected Sub ConnectFTP(ByVal data As Object)
        Dim arg As ConnectStruct = CType(data, ConnectStruct)

        Try
            FtpComponent.Connect(arg.Server, arg.User, arg.Password, arg.Port, True)
        Catch ex As Exception
        Finally

        End Try
    End Sub
End Class
