''' <summary>
''' Callback signature with two unsigned integer parameters and an integer result.
''' </summary>
Friend Delegate Function CallBack(ByVal wParam As UInteger, ByVal lParam As UInteger) As Integer
