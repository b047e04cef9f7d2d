''' <summary>
''' Handler for the AmountRequired-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub AmountRequiredEventHandler(ByVal args As AmountRequiredEventArgs)
