''' <summary>
''' Handler for the PersonnummerRequired-event
''' </summary>
''' <remarks></remarks>
Public Delegate Sub PersonnummerRequiredEventHandler(ByVal args As PersNoRequiredEventArgs)
