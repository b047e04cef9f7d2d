' Copies a resource embedded in the executing assembly to a disk file, and later deletes that
' file. ExtractResourceToFile is called first to create the file on disk, and Cleanup removes it
' once it is no longer needed.
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Threading

<Guid("FA80445C-C7EF-41f9-BDEA-CAA9DB474700")> _
<ComVisible(False)> _
<ClassInterface(ClassInterfaceType.None)> _
Friend Class ResourceExtractor
    ''' <summary>
    ''' Does nothing if the target file already exists, so an existing file is kept as it is and is
    ''' not overwritten.
    ''' </summary>
    Friend Shared Sub ExtractResourceToFile(ByVal resourceName As String, ByVal filename As String)
        If System.IO.File.Exists(filename) Then
            Return
        End If

        Using s As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            Using f As New FileStream(filename, FileMode.Create)
                ' The buffer is sized from the stream's full length and filled by a single Read
                ' call. CInt limits the resource to what fits in an Integer.
                Dim data As Byte() = New Byte(CInt(s.Length) - 1) {}
                s.Read(data, 0, data.Length)
                f.Write(data, 0, data.Length)
            End Using
        End Using
    End Sub

    Friend Shared Sub Cleanup(ByVal filename As String)
        If System.IO.File.Exists(filename) Then
            ' Full file access to the path is demanded before deleting. If the demand or the
            ' delete throws, the method waits 500 ms and tries once more. A second failure is
            ' ignored and leaves the file in place.
            Try
                Dim f As New System.Security.Permissions.FileIOPermission(PermissionState.Unrestricted)
                f.AddPathList(FileIOPermissionAccess.AllAccess, filename)
                f.Demand()

                System.IO.File.Delete(filename)
            Catch exc1 As Exception
                ' On NT, the file can't be deleted immediately
                ' after the process using it terminates.
                ' Wait a half second and try again:
                System.Threading.Thread.Sleep(500)
                Try
                    System.IO.File.Delete(filename)
                Catch exc2 As Exception

                End Try
            End Try
        End If
    End Sub
End Class
