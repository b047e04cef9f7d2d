' Carries four display rows plus an action description to an event handler, all as read-only
' values. The action description is a type, commands, the allowed response characters and a
' maximum response length. Every value is fixed by the eight-argument constructor. The
' parameterless constructor leaves the strings Nothing and the integers 0.
Imports System.Runtime.InteropServices

<Guid("D9764C07-FD5A-4200-A2FF-90D88FE1F2BE")> _
        <ClassInterface(ClassInterfaceType.None)> _
        Public Class InfoEventArgs
        Inherits EventArgs
        Implements _InfoEventArgs

        ''' <summary>
        ''' The rows are handed back exactly as given, with no check on their length or content.
        ''' </summary>
        Private _InfoRow1 As String
        Private _InfoRow2 As String
        Private _InfoRow3 As String
        Private _InfoRow4 As String
        ''' <summary>
        ''' ActionType and ActionResponseMaxLength are plain integers with no range check. Zero is
        ''' also what the parameterless constructor leaves in them.
        ''' </summary>
        Private _ActionType As Integer
        Private _ActionCommands As String
        Private _ActionResponseValidCharacters As String
        Private _ActionResponseMaxLength As Integer
#Region " Constructor "
        Public Sub New()
            'Default constructor for COMiteration
        End Sub
        ''' <summary>
        ''' The valid characters come before the maximum length in this parameter list, while the
        ''' assignments and properties list them the other way round. Callers passing arguments by
        ''' position must follow the parameter list.
        ''' </summary>
        Public Sub New(ByVal InfoRow1 As String, ByVal InfoRow2 As String, ByVal InfoRow3 As String, ByVal InfoRow4 As String, ByVal ActionType As Integer, ByVal ActionCommands As String, ByVal ActionResponseValidCharacters As String, ByVal ActionResponseMaxLength As Integer)
            _InfoRow1 = InfoRow1
            _InfoRow2 = InfoRow2
            _InfoRow3 = InfoRow3
            _InfoRow4 = InfoRow4
            _ActionType = ActionType
            _ActionCommands = ActionCommands
            _ActionResponseMaxLength = ActionResponseMaxLength
            _ActionResponseValidCharacters = ActionResponseValidCharacters
        End Sub

#End Region

#Region " Properties "
        Public ReadOnly Property InfoRow1() As String Implements _InfoEventArgs.InfoRow1
            Get
                Return _InfoRow1
            End Get
        End Property

        Public ReadOnly Property InfoRow2() As String Implements _InfoEventArgs.InfoRow2
            Get
                Return _InfoRow2
            End Get
        End Property

        Public ReadOnly Property InfoRow3() As String Implements _InfoEventArgs.InfoRow3
            Get
                Return _InfoRow3
            End Get
        End Property

        Public ReadOnly Property InfoRow4() As String Implements _InfoEventArgs.InfoRow4
            Get
                Return _InfoRow4
            End Get
        End Property

        Public ReadOnly Property ActionType() As Integer Implements _InfoEventArgs.ActionType
            Get
                Return _ActionType
            End Get
        End Property

        Public ReadOnly Property ActionCommands() As String Implements _InfoEventArgs.ActionCommands
            Get
                Return _ActionCommands
            End Get
        End Property

        Public ReadOnly Property ActionResponseMaxLength() As Integer Implements _InfoEventArgs.ActionResponseMaxLength
            Get
                Return _ActionResponseMaxLength
            End Get
        End Property

        Public ReadOnly Property ActionResponseValidCharacters() As String Implements _InfoEventArgs.ActionResponseValidCharacters
            Get
                Return _ActionResponseValidCharacters
            End Get
        End Property
#End Region
    End Class
