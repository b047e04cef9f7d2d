''' <summary>
''' Handler for the Info-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub InfoEventHandler(ByVal args As InfoEventArgs)
