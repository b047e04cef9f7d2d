Imports System.Runtime.InteropServices

''' <summary>
''' Event data for an authorization reply. COM clients see it only through the _AuthorizeEventArgs
''' interface, so any new member must also be declared there.
''' </summary>
<Guid("1F4700A8-4A5F-490c-AD55-133E20D3A536")> _
            <ClassInterface(ClassInterfaceType.None)> _
            Public Class AuthorizeEventArgs
        Inherits EventArgs
        Implements _AuthorizeEventArgs

        Private _AuthorizeOK As Boolean
        Private _ResponseCode As String
        Private _AuthNo As String
        Private _AcquierID As String
        Private _Address As String
        Private _OrgNo As String
        Private _Phone As String
        Private _AcquierBank As String
        Private _NetErrorCode As Integer
        Private _NetErrorMessage As String

#Region " Constructor "
        ''' <summary>
        ''' Needed for COM creation. Every string stays Nothing, AuthorizeOK stays False and
        ''' NetErrorCode stays 0.
        ''' </summary>
        Public Sub New()
            ' Default constructor for COMiteration
        End Sub
        ''' <summary>
        ''' AuthorizeOK is taken as given and is not derived from responseCode, so the caller
        ''' decides what counts as approved. The net error arguments default to 0 and an empty
        ''' string. That means an instance built with this constructor returns "" from
        ''' NetErrorMessage, while a default-constructed one returns Nothing.
        ''' </summary>
        Public Sub New(ByVal ok As Boolean, ByVal responseCode As String, ByVal authNo As String, ByVal acquierID As String, ByVal address As String, ByVal orgNo As String, ByVal phone As String, ByVal acquierBank As String, Optional ByVal netErrorCode As Integer = 0, Optional ByVal netErrorMessage As String = "")
            _AuthorizeOK = ok
            _ResponseCode = responseCode
            _AuthNo = authNo
            _AcquierID = acquierID
            _Address = address
            _OrgNo = orgNo
            _Phone = phone
            _AcquierBank = acquierBank
            ' 0 is the default when no network error is passed, so callers can test for that
            ' value.
            _NetErrorCode = netErrorCode
            _NetErrorMessage = netErrorMessage

        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' The name of the Aquierer
        ''' </summary>
        ''' <value><c>String</c> the name of the acquierer</value>
        ''' <remarks></remarks>
        Public ReadOnly Property AcquierBank() As String Implements _AuthorizeEventArgs.AcquierBank
            Get
                Return _AcquierBank
            End Get
        End Property

        ''' <summary>
        ''' The ID for the Aquierer (Acceptant id)
        ''' </summary>
        ''' <value><c>String</c> T.ex Dinx001</value>
        ''' <remarks></remarks>
        Public ReadOnly Property AcquierID() As String Implements _AuthorizeEventArgs.AcquierID
            Get
                Return _AcquierID
            End Get
        End Property

        ''' <summary>
        ''' The address for the Aquierer, the bankofficce
        ''' </summary>
        ''' <value><c>String</c> The address for the Aquierer, th ebankoffice</value>
        ''' <remarks></remarks>
        Public ReadOnly Property Address() As String Implements _AuthorizeEventArgs.Address
            Get
                Return _Address
            End Get
        End Property

        ''' <summary>
        ''' The Authorize Number from the remote authorization
        ''' </summary>
        ''' <value><c>String</c> The authorization code (min 6 digits)</value>
        ''' <remarks></remarks>
        Public ReadOnly Property AuthNo() As String Implements _AuthorizeEventArgs.AuthNo
            Get
                Return _AuthNo
            End Get
        End Property

        ''' <summary>
        ''' Was the authorization OK (the response code was Accepted/Approved)
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property AuthorizeOK() As Boolean Implements _AuthorizeEventArgs.AuthorizeOK
            Get
                ' Returns exactly the flag given to the constructor, whatever ResponseCode holds.
                Return _AuthorizeOK
            End Get
        End Property

        ''' <summary>
        ''' Return the property NetErrorCode
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property NetErrorCode() As Integer Implements _AuthorizeEventArgs.NetErrorCode
            Get
                Return _NetErrorCode
            End Get
        End Property

        ''' <summary>
        ''' Return the property NetErrorMessage
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property NetErrorMessage() As String Implements _AuthorizeEventArgs.NetErrorMessage
            Get
                Return _NetErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' The organisation number for the Aquierer
        ''' </summary>
        ''' <value><c>String</c></value>
        ''' <remarks></remarks>
        Public ReadOnly Property OrgNo() As String Implements _AuthorizeEventArgs.OrgNo
            Get
                Return _OrgNo
            End Get
        End Property

        ''' <summary>
        ''' The phone number for the Aquierer
        ''' </summary>
        ''' <value><c>String</c></value>
        ''' <remarks></remarks>
        Public ReadOnly Property Phone() As String Implements _AuthorizeEventArgs.Phone
            Get
                Return _Phone
            End Get
        End Property

        ''' <summary>
        ''' The response code from the Aquierer, for decoding se Risgiros specification 
        ''' </summary>
        ''' <value><c>String</c> 2 bytes which represents the Response code</value>
        ''' <remarks></remarks>
        Public ReadOnly Property ResponseCode() As String Implements _AuthorizeEventArgs.ResponseCode
            Get
                ' Stored as a string so that leading zeros in the code are kept.
                Return _ResponseCode
            End Get
        End Property
#End Region
    End Class
