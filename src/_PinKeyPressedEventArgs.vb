''' <summary>
''' Exposes a single read-only Key value, as a String, to COM clients that bind late through
''' IDispatch.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("2B3042EC-9A4F-47d8-B43C-30849CE37A5E")> Public Interface _PinKeyPressedEventArgs
    ''' <summary>
    ''' Button key
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property Key() As String
End Interface
