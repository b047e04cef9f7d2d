' Converts text to and from strings of hexadecimal digits, and parses hex digit pairs into a byte
' array the caller supplies. The three methods share no state. Each one catches its own exceptions
' and reports failure as an empty string or zero instead of throwing.
Imports System.Runtime.InteropServices

<Guid("32C3B3D6-5F16-40c5-9315-099DBA53C55E")> _
<ComVisible(False)> _
<ClassInterface(ClassInterfaceType.None)> _
Friend Class HexConverter

    ' =============================================
    ' === Convert string to hex and hex to string ===
    ' =============================================

  
    Public Function StrToHex(ByVal str As String) As String

        Dim S As String = String.Empty
        Dim a As Integer = 1
        Dim c As String
        Dim r As String

        Try

            ' Each character's Asc code goes through Hex, and a zero is added in front when only
            ' one digit comes back. So "A" (65) gives "41", and a character with code 10 gives
            ' "0A".
            For a = 1 To Len(str)
                c = Mid(str, a, 1)
                r = Hex(Asc(c))
                If Len(r) = 1 Then
                    S = S & "0" + r
                Else
                    S = S & r
                End If

            Next a
            StrToHex = S
        Catch ex As Exception
            StrToHex = ""
        End Try

    End Function

    Public Function HexToStr(ByVal str As String) As String

        Dim S As String = String.Empty
        Dim a As Integer = 1
        Dim c As String
        Dim r As String

        Try

            ' Two digits are read per step while at least one digit remains, so a trailing odd
            ' digit is skipped: "414" yields only the character for &H41.
            While a < Len(str)
                c = "&H" & Mid(str, a, 2)
                r = Chr(CInt(c))
                S = S & r
                a = a + 2
            End While

            HexToStr = S
        Catch ex As Exception
            ' A single pair that cannot be parsed throws away the whole partial result, not just
            ' that pair.
            HexToStr = ""
        End Try

    End Function

    Public Function HexToArr(ByRef inArr() As Byte, ByVal Data As String) As Integer

        Dim i As Integer = 0
        Try
            If Data.Length = 0 Then
                Return 0
            End If

            'convert and store in byte[]
            i = Data.Length / 2
            For k As Integer = 0 To i - 1
                ' A pair of two spaces is stored as a space byte (&H20) instead of being parsed as
                ' hex.
                If Not Data.Substring(0, 2) = "  " Then
                    inArr(k) = Convert.ToByte(Data.Substring(0, 2), 16)
                    Data = Data.Substring(2, Data.Length - 2)
                Else
                    inArr(k) = &H20
                    Data = Data.Substring(2, Data.Length - 2)
                End If
            Next k
        Catch ex As Exception
            Return 0
        End Try
        Return i
    End Function

End Class
