''' <summary>
''' Handler for the PinKeyPressed-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub PinKeyPressedEventHandler(ByVal args As PinKeyPressedEventArgs)
