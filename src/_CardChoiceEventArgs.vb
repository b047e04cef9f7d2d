''' <summary>
''' Choice and KeyPressed are both Int32 rather than Boolean, so any value other than the documented
''' 1 and 0 must be handled by the receiver.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), System.Runtime.InteropServices.Guid("BD968863-BE19-4a36-BE7E-1F2DBC20FCAB")> Public Interface _CardChoiceEventArgs
    ''' <summary>
    ''' FSB or CB, 1: FSB, 0: CB
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property Choice() As Int32
    ''' <summary>
    ''' ProcesCode from the Card Choice event
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property ProcessCode() As String
    ''' <summary>
    ''' Key pressed by user in terminal
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property KeyPressed() As Int32
    ''' <summary>
    ''' If something went wrong and why
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property AbortByUser() As Boolean

End Interface
