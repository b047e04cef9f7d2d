''' <summary>
''' Dispatch-only interface of eight event methods, each taking one argument object. Late-bound
''' handlers bind by the DispIds 1 to 8, so renumbering them breaks existing handlers.
''' PersonnummerRequiredEvent is the one whose argument type name, PersNoRequiredEventArgs, does not
''' match its event name.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("21118FEF-29B9-42fd-B539-3DC7FD02BFD6")> Public Interface _P2100Events
    <System.Runtime.InteropServices.DispId(1)> Sub AmountConfirmedEvent(ByVal args As AmountConfirmedEventArgs)
    <System.Runtime.InteropServices.DispId(2)> Sub AmountRequiredEvent(ByVal args As AmountRequiredEventArgs)
    <System.Runtime.InteropServices.DispId(3)> Sub AuthorizeEvent(ByVal args As AuthorizeEventArgs)
    <System.Runtime.InteropServices.DispId(4)> Sub CardChoiceEvent(ByVal args As CardChoiceEventArgs)
    <System.Runtime.InteropServices.DispId(5)> Sub CardDrawnEvent(ByVal args As CardDrawnEventArgs)
    <System.Runtime.InteropServices.DispId(6)> Sub PersonnummerRequiredEvent(ByVal args As PersNoRequiredEventArgs)
    <System.Runtime.InteropServices.DispId(7)> Sub PinEnteredEvent(ByVal args As PinEnteredEventArgs)
    <System.Runtime.InteropServices.DispId(8)> Sub PinKeyPressedEvent(ByVal args As PinKeyPressedEventArgs)
End Interface
