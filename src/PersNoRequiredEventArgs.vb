' Signals a required input without any payload; only a parameterless constructor exists, so
' handlers get nothing beyond EventArgs.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)> _
        <Guid("E03152AC-9782-420d-97A0-54BD1C3AB137")> _
        Public Class PersNoRequiredEventArgs
        Inherits EventArgs
        Implements _PersNoRequiredEventArgs

#Region " Constructor "
        Public Sub New()
            ' Default constructor for COMiteration
        End Sub
#End Region
    End Class
