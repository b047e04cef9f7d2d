''' <summary>
''' Events raised by the EMV object. The interface is IDispatch-only, so each event is invoked by
''' its DispId. A client sink receives InfoEvent as 1001 through PinKeyPressedEvent as 1009. The
''' same handler names carry different numbers in _P2100Events: AmountConfirmedEvent is 1 there and
''' 1002 here. One sink class therefore cannot serve both sources by id, and renumbering either list
''' or changing the GUID breaks sinks already compiled against it.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("1076B7DA-FFE8-476d-BBFD-AE0D573D0FAE")> Public Interface _P2100_EMVEvents
    ''' <summary>
    ''' Legger ut event strings allteftersom dom blir tillängliga vid start av transaktion
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1001)> Sub InfoEvent(ByVal args As InfoEventArgs)

    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1002)> Sub AmountConfirmedEvent(ByVal args As AmountConfirmedEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1003)> Sub AmountRequiredEvent(ByVal args As AmountRequiredEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1004)> Sub AuthorizeEvent(ByVal args As AuthorizeEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1005)> Sub CardChoiceEvent(ByVal args As CardChoiceEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1006)> Sub CardDrawnEvent(ByVal args As CardDrawnEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1007)> Sub PersonnummerRequiredEvent(ByVal args As PersNoRequiredEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1008)> Sub PinEnteredEvent(ByVal args As PinEnteredEventArgs)
    ''' <summary>
    ''' Body Event som tänder en labbel set inne i programmets state snurra på korten.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(1009)> Sub PinKeyPressedEvent(ByVal args As PinKeyPressedEventArgs)

End Interface
