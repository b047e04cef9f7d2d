''' <summary>
''' Handler for the AmountConfirmed-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub AmountConfirmedEventHandler(ByVal args As AmountConfirmedEventArgs)
