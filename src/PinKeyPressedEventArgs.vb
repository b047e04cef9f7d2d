' Passes one pressed key to handlers as a string fixed at construction. Unlike the other argument
' classes here, it has no parameterless constructor.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)> _
        <Guid("28042558-375D-4339-8CA8-7171FBA37BC7")> _
        Public Class PinKeyPressedEventArgs
        Inherits EventArgs
        Implements _PinKeyPressedEventArgs
        Private _key As String
        Public Sub New(ByVal key As String)
            _key = key
        End Sub
        Public ReadOnly Property Key() As String Implements _PinKeyPressedEventArgs.Key
            Get
                Return _key
            End Get
        End Property
    End Class
