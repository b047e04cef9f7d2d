' Event arguments with no payload of their own; the only constructor takes nothing, so handlers
' receive just EventArgs.
Imports System.Runtime.InteropServices

<Guid("90EEB298-8214-4d75-80EE-1CE7BA94B04E")> _
        <ClassInterface(ClassInterfaceType.None)> _
        Public Class AmountRequiredEventArgs
        Inherits EventArgs
        Implements _AmountRequiredEventArgs

#Region " Constructor "
        Public Sub New()
            ' Default constructor for COMiteration
        End Sub

#End Region
    End Class
