''' <summary>
''' Handler for the PinEntered-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub PinEnteredEventHandler(ByVal args As PinEnteredEventArgs)
