''' <summary>
''' Only InfoEvent on _P2100_EMVEvents delivers this type. Rows are numbered 1 to 4 here, while the
''' display methods number rows 0 to 3. The four action members are typed but, per their notes,
''' carry only 0 or empty strings for now, so handlers should not branch on them.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("1AD4ECED-EC6B-4b25-8582-AA73F7C0BD7E")> Public Interface _InfoEventArgs

    ''' <summary>
    ''' Handles target application info requests
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property InfoRow1() As String
    ''' <summary>
    ''' Handles target application info requests
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property InfoRow2() As String
    ''' <summary>
    ''' Handles target application info requests
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property InfoRow3() As String
    ''' <summary>
    ''' Handles target application info requests
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property InfoRow4() As String
    ''' <summary>
    ''' Is reserved for later use right now it comes with the value 0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ActionType() As Int32
    ''' <summary>
    ''' Is reserved for later use right now it comes with an empty string
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ActionCommands() As String
    ''' <summary>
    ''' Is reserved for later use right now it comes with an empty string
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ActionResponseValidCharacters() As String
    ''' <summary>
    ''' Is reserved for later use right now it comes with the value 0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ActionResponseMaxLength() As Int32
End Interface
