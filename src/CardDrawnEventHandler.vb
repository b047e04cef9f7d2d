''' <summary>
''' Handler signature that takes one CardDrawnEventArgs argument and returns nothing.
''' </summary>
Public Delegate Sub CardDrawnEventHandler(ByVal args As CardDrawnEventArgs)
