Imports System.Runtime.InteropServices

''' <summary>
''' Event data for a card read. ClassInterfaceType.None means COM clients reach these members only
''' through the _CardDrawnEventArgs interface, so any new member must be added there as well.
''' </summary>
<Guid("7E85BA4E-7E09-4b2c-AD35-25B03D44EAB0")> _
        <ClassInterface(ClassInterfaceType.None)> _
        Public Class CardDrawnEventArgs
    Inherits EventArgs
    Implements _CardDrawnEventArgs
#Region " Keep this region tight, do not construct methodds/properties outside this region "
    Private _CardData As String
    Private _ProcessCode As String
    Private _CreditCard As Boolean
    Private _SwedbankCard As Boolean
    Private _AbortByUser As Boolean
    Private _ReadError As Boolean

#Region " Constructor "
    ''' <summary>
    ''' COM can only create the class through a public parameterless constructor. An instance built
    ''' this way has Nothing in both strings and False in every flag.
    ''' </summary>
    Public Sub New()
        ' Default constructor for COMiteration
    End Sub
    ''' <summary>
    ''' The three trailing flags are optional and default to False, so a plain three-argument call
    ''' reports a normal read that was not aborted. All fields are set only here and are read-only
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal cardData As String, ByVal processCode As String, ByVal creditCard As Boolean, Optional ByVal SwedbankCard As Boolean = False, Optional ByVal abort As Boolean = False, Optional ByVal readError As Boolean = False)
        _CardData = cardData
        _ProcessCode = processCode
        _CreditCard = creditCard
        _SwedbankCard = SwedbankCard
        _AbortByUser = abort
        _ReadError = readError
    End Sub
#End Region
#Region " Properties "
    ''' <summary>
    ''' Has the use pressed a key to abort the operation
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property AbortByUser() As Boolean Implements _CardDrawnEventArgs.AbortByUser
        Get
            Return _AbortByUser
        End Get
    End Property

    ''' <summary>
    ''' The Card Data (min 22 digits)
    ''' 1 - 6 BIN digits
    ''' 7 - 22 PAN digits
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property CardData() As String Implements _CardDrawnEventArgs.CardData
        Get
            ' The length and layout described above are not checked here. The value is returned
            ' exactly as the caller passed it in.
            Return _CardData
        End Get
    End Property

    ''' <summary>
    ''' Is input a Credit Card ?
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property CreditCard() As Boolean Implements _CardDrawnEventArgs.CreditCard
        Get
            Return _CreditCard
        End Get
    End Property

    ''' <summary>
    ''' Is input a Swedbank Card
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property SwedbankCard() As Boolean Implements _CardDrawnEventArgs.SwedbankCard
        Get
            Return _SwedbankCard
        End Get
    End Property

    ''' <summary>
    ''' The Process Code
    ''' 1-2 Operation
    ''' 3-4 From (Typ av konto)
    ''' 5-6 To (Typ av konto)
    ''' </summary>
    ''' <value>Process Code</value>
    ''' <remarks>See Risgiro specification for appropiate Process Code</remarks>
    Public ReadOnly Property ProcessCode() As String Implements _CardDrawnEventArgs.ProcessCode
        Get
            Return _ProcessCode
        End Get
    End Property

    ''' <summary>
    ''' Indicates if data could not be read
    ''' </summary>
    ''' <value><c>Boolean</c></value>
    Public ReadOnly Property ReadError() As Boolean Implements _CardDrawnEventArgs.ReadError
        Get
            Return _ReadError
        End Get
    End Property
#End Region
#End Region

#Region " To be removed in version 4.0 "
    ''' <summary>
    ''' Returns the same field as SwedbankCard, so the two properties always agree.
    ''' </summary>
    Public ReadOnly Property FSBCard() As Boolean Implements _CardDrawnEventArgs.FSBCard
        Get
            Return _SwedbankCard
        End Get
    End Property
#End Region

End Class
