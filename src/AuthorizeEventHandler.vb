''' <summary>
''' Handler for the Authorize-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub AuthorizeEventHandler(ByVal args As AuthorizeEventArgs)
