''' <summary>
''' Read-only IDispatch view of an amount confirmation: whether it was confirmed, whether the user
''' aborted, and the key pressed.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("39E2CABA-D1B4-4b76-BACB-09C8CBEA21C4")> Public Interface _AmountConfirmedEventArgs
    ReadOnly Property AmountConfirmed() As Boolean

    ReadOnly Property AbortByUser() As Boolean
    ReadOnly Property KeyPressed() As Int32
End Interface
