Imports System.Runtime.InteropServices

''' <summary>
''' Event data for PIN entry. COM clients see it only through the _PinEnteredEventArgs interface.
''' </summary>
<Guid("DCC1BAA7-2CAD-445d-A7E0-64DCFFF39D7E")> _
        <ClassInterface(ClassInterfaceType.None)> _
         Public Class PinEnteredEventArgs
        Inherits EventArgs
        Implements _PinEnteredEventArgs

#Region " Keep this region tight, do not construct methodds/properties outside this region "
        Private _PinData As String
        Private _MAC As String
        Private _PinOK As Boolean
        Private _NoPin As Boolean
        Private _AbortByUser As Boolean

#Region " Constructor "
        ''' <summary>
        ''' Needed for COM creation. Strings stay Nothing and flags stay False.
        ''' </summary>
        Public Sub New()
            ' Default constructor for COMiteration
        End Sub
        ''' <summary>
        ''' PinOK, NoPin and abort all default to False. A two-argument call therefore reports a PIN
        ''' that was entered but not confirmed as correct.
        ''' </summary>
        Public Sub New(ByVal pinData As String, ByVal mac As String, Optional ByVal pinOk As Boolean = False, Optional ByVal noPin As Boolean = False, Optional ByVal abort As Boolean = False)
            _PinData = pinData
            _MAC = mac
            _PinOK = pinOk
            _NoPin = noPin
            _AbortByUser = abort
        End Sub
#End Region
#Region " Properties "
        ''' <summary>
        ''' Was the abort-button pressed (only supported by National Readers)
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property AbortByUser() As Boolean Implements _PinEnteredEventArgs.AbortByUser
            Get
                Return _AbortByUser
            End Get
        End Property

        ''' <summary>
        ''' Message Authentication Code
        ''' </summary>
        ''' <value>MAC</value>
        ''' <remarks>Only used if Encryption is used</remarks>
        Public ReadOnly Property MAC() As String Implements _PinEnteredEventArgs.MAC
            Get
                ' Returned unchanged. It may be Nothing or empty whenever the caller supplied no
                ' MAC.
                Return _MAC
            End Get
        End Property

        ''' <summary>
        ''' Indicates if the Cardholder didn't enter a pin
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property NoPin() As Boolean Implements _PinEnteredEventArgs.NoPin
            Get
                Return _NoPin
            End Get
        End Property

        ''' <summary>
        ''' The PIN-code
        ''' <c>String</c>
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property PinData() As String Implements _PinEnteredEventArgs.PinData
            Get
                Return _PinData
            End Get
        End Property

        ''' <summary>
        ''' Has the user typde in the right Pin, in possible tries
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property PinOK() As Boolean Implements _PinEnteredEventArgs.PinOK
            Get
                Return _PinOK
            End Get
        End Property
#End Region
#End Region

    End Class
