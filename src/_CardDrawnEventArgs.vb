''' <summary>
''' CreditCard, SwedbankCard and FSBCard are separate Booleans, so nothing here prevents none or
''' more than one of them being True. Handlers should not assume exactly one is set. AbortByUser and
''' ReadError are likewise independent flags.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("01F0A0C3-DD9F-4f16-BE38-DAFCAB53EE62")> Public Interface _CardDrawnEventArgs

    ''' <summary>
    ''' CardData is the data drawn from the card (all data from track 1 and track 2.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property CardData() As String

    ''' <summary>
    ''' Processcode
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property ProcessCode() As String

    ''' <summary>
    ''' Boolean indication if card was credit.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property CreditCard() As Boolean

    ''' <summary>
    ''' Boolean indication if card was swedbank.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property SwedbankCard() As Boolean

    ''' <summary>
    ''' Indication if card was FSB.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property FSBCard() As Boolean

    ''' <summary>
    ''' Boolean indiction of an error with the user or the machine.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property AbortByUser() As Boolean

    ''' <summary>
    ''' Boolean indiction of an error in the external or the internal reader
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property ReadError() As Boolean

End Interface
