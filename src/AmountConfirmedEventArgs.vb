Imports System.Runtime.InteropServices

''' <summary>
''' Event data for the amount confirmation. COM clients see it only through the
''' _AmountConfirmedEventArgs interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
        <Guid("1197F823-CF4F-46ee-AFDD-3C6C17BC0B4A")> _
        Public Class AmountConfirmedEventArgs
        Inherits EventArgs
        Implements _AmountConfirmedEventArgs

        Private _AmountConfirmed As Boolean
        Private _AbortByUser As Boolean
        Private _KeyPressed As Integer

#Region " Methods "
        ''' <summary>
        ''' Needed for COM creation. All three values stay False or 0.
        ''' </summary>
        Public Sub New()
            ' Default constructor for COMiteration
        End Sub

        ''' <summary>
        ''' All three arguments are required. AmountConfirmed and KeyPressed are stored
        ''' independently, so callers must keep them consistent.
        ''' </summary>
        Public Sub New(ByVal amountConfirmed As Boolean, ByVal abort As Boolean, ByVal key As Integer)
            _AmountConfirmed = amountConfirmed
            _AbortByUser = abort
            _KeyPressed = key
        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' Return the property AbortByUser
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property AbortByUser() As Boolean Implements _AmountConfirmedEventArgs.AbortByUser
            Get
                Return _AbortByUser
            End Get
        End Property

        ''' <summary>
        ''' Has the cardholder confirmed the amount
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property AmountConfirmed() As Boolean Implements _AmountConfirmedEventArgs.AmountConfirmed
            Get
                Return _AmountConfirmed
            End Get
        End Property

        ''' <summary>
        ''' Which key op the device did the cardholder push to confirm or not confirm the amount ?
        ''' Use constants KEY_CONFIRM and KEY_CANCEL
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property KeyPressed() As Integer Implements _AmountConfirmedEventArgs.KeyPressed
            Get
                Return _KeyPressed
            End Get
        End Property
#End Region
    End Class
