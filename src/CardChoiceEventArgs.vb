Imports System.Runtime.InteropServices

''' <summary>
''' Event data for the cardholder's card choice. COM clients see it only through the
''' _CardChoiceEventArgs interface.
''' </summary>
<Guid("9D28BE04-2927-4024-A592-896FA3F03A71")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CardChoiceEventArgs
    Inherits EventArgs
    Implements _CardChoiceEventArgs
#Region "Keep this region tight, do not construct methodds/properties outside this region "
    Private _Choice As Integer
    Private _ProcessCode As String
    Private _KeyPressed As Integer
    Private _AbortByUser As Boolean
#Region " Constructor "

    ''' <summary>
    ''' Needed for COM creation. Choice and KeyPressed stay 0 and ProcessCode stays Nothing.
    ''' </summary>
    Public Sub New()
        ' Default constructor for COMiteration
    End Sub
    ''' <summary>
    ''' Choice and keyPressed are stored separately and neither is checked against the other. Abort
    ''' defaults to False.
    ''' </summary>
    Public Sub New(ByVal choice As Integer, ByVal processCode As String, ByVal keyPressed As Integer, Optional ByVal abort As Boolean = False)
        _Choice = choice
        _ProcessCode = processCode
        _KeyPressed = keyPressed
        _AbortByUser = abort

    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Has the cardholder cancelled the operation
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property AbortByUser() As Boolean Implements _CardChoiceEventArgs.AbortByUser
        Get
            Return _AbortByUser
        End Get
    End Property

    ''' <summary>
    ''' Which choice has the cardholder pressed
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Choice() As Integer Implements _CardChoiceEventArgs.Choice
        Get
            Return _Choice
        End Get
    End Property

    ''' <summary>
    ''' Which button number has the cardholder pressed
    ''' </summary>
    ''' <value>Integer, corresponding to the button no</value>
    ''' <remarks>1 is the leftmost button, 2 the second, 3 the third, and so on</remarks>
    Public ReadOnly Property KeyPressed() As Integer Implements _CardChoiceEventArgs.KeyPressed
        Get
            Return _KeyPressed
        End Get
    End Property

    ''' <summary>
    ''' Which process code was sent at the call of the method
    ''' 1-2 Operation
    ''' 3-4 From (Typ av konto)
    ''' 5-6 To (Typ av konto) 
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ProcessCode() As String Implements _CardChoiceEventArgs.ProcessCode
        Get
            ' Echoes the code the caller passed in. It is not recomputed from Choice.
            Return _ProcessCode
        End Get
    End Property

#End Region
#End Region
End Class
