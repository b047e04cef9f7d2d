''' <summary>
''' Every member is ReadOnly, so a handler cannot write back through this view. PinOK, NoPin and
''' AbortByUser are independent Booleans, and nothing here ties PinData or MAC to any one of them,
''' so read the flags before using the strings.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("C6CFA396-DB5A-4e6e-ABFB-6C8CBB2D1627")> Public Interface _PinEnteredEventArgs
    ''' <summary>
    ''' Retunrerar kortdata från kortet
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    ReadOnly Property PinData() As String
    ''' <summary>
    ''' Retunrerar ett MAC kort
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property MAC() As String

    ''' <summary>
    ''' Retunrerar ett Flag ifal det uppstod något fel i med kortet.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property PinOK() As Boolean

    ''' <summary>
    ''' Retunrerar ett Flag som säger om man lyckades använda sig av pin koden eller ej.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property NoPin() As Boolean
    ''' <summary>
    ''' Returnerar ett flag som talar om att någing inmatning som gjordes via dator och ej i terminalen. Dvs men avbryter transaktion
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property AbortByUser() As Boolean

End Interface
