''' <summary>
''' Handler for the CardChoice-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub CardChoiceEventHandler(ByVal args As CardChoiceEventArgs)
