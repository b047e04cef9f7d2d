''' <summary>
''' Every member is ReadOnly through this interface. ResponseCode is a String, so compare it as
''' text: as numbers "00" and "0" would both be 0. NetErrorCode and NetErrorMessage report a network
''' failure separately from ResponseCode.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("2A0B9DEA-D4C1-4a47-A064-6352CC6174A2")> Public Interface _AuthorizeEventArgs

    ''' <summary>
    ''' Return True to approve transaction, false to cancel (Removes entry at FSB's web-service). Default value is True
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Approves transaction, completing the FSB web-service request and having the terminal print the receipt before returning to root screen, by sending 
    ''' the ASCII values 134 and 121 to the terminal. Return False if you don't agree with the customer, removing the entry at the FSB's web-service and returning to the start screen as well. 
    ''' Alternatively leave as default if processing is on a separate thread, and call CancelTransaction() to cancel the transaction.</remarks>
    ReadOnly Property AuthorizeOK() As Boolean

    ''' <summary>
    ''' The ResponseCode, 00 means OK, everything else is an error message
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ResponseCode() As String
    ''' <summary>
    ''' The 6 letter Auth code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property AuthNo() As String
    ''' <summary>
    ''' ID at accqurier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property AcquierID() As String
    ''' <summary>
    ''' A String with no format constraint in the contract, next to the bank details OrgNo, Phone
    ''' and AcquierBank.
    ''' </summary>
    ReadOnly Property Address() As String
    ''' <summary>
    ''' Org number, registerd number of the bank
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property OrgNo() As String
    ''' <summary>
    ''' Phone number of issuers bank
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Phone() As String
    ''' <summary>
    ''' Acquiering bank
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property AcquierBank() As String
    ''' <summary>
    ''' Returns an error code form the terminal for that there where an error with the Network Connection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property NetErrorCode() As Int32
     ''' <summary>
     ''' Returns the terminal error message for the error that accourde in network connection exchange. 
     ''' </summary>
     ''' <value></value>
     ''' <returns></returns>
     ''' <remarks></remarks>
    ReadOnly Property NetErrorMessage() As String

End Interface
