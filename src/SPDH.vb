' Parses delimited text responses into caller-supplied Hashtables of named fields. splitSPDH reads
' a fixed-width header followed by separator-delimited records. getEMVTags reads a fixed-width
' block that has one semicolon-terminated variable field. ISOtoSPDH maps two-character codes to
' three-digit codes. Both parsers use Hashtable.Add, so the target table must not already hold
' their keys.
Imports System
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

<Guid("419DB3EE-01CA-481e-985E-B329E9090F1C")> _
<ComVisible(False)> _
<ClassInterface(ClassInterfaceType.None)> _
Friend Class SPDH

    ''' <summary>
    ''' The header fields take the first 48 characters at fixed 1-based positions, and i tracks the
    ''' next start. On a short input, Mid returns a shorter or empty string instead of failing.
    ''' </summary>
    Sub splitSPDH(ByVal inString As String, ByRef valHT As Hashtable)
        Dim hex As New HexConverter
        Dim i As Integer = 1

        valHT.Add("DeviceType", Mid(inString, i, 2)) : i += 2
        valHT.Add("TransNbr", Mid(inString, i, 2)) : i += 2
        valHT.Add("TerminalID", Mid(inString, i, 16)) : i += 16
        valHT.Add("EmployeeID", Mid(inString, i, 6)) : i += 6
        valHT.Add("Date", Mid(inString, i, 6)) : i += 6
        valHT.Add("Time", Mid(inString, i, 6)) : i += 6
        valHT.Add("MessType", Mid(inString, i, 1)) : i += 1
        valHT.Add("MessSubType", Mid(inString, i, 1)) : i += 1
        valHT.Add("TransCode", Mid(inString, i, 2)) : i += 2
        valHT.Add("ProcFlag1", Mid(inString, i, 1)) : i += 1
        valHT.Add("ProcFlag2", Mid(inString, i, 1)) : i += 1
        valHT.Add("ProcFlag3", Mid(inString, i, 1)) : i += 1
        valHT.Add("RespCode", Mid(inString, i, 3)) : i += 3

        ' Splits on the character that HexToStr returns for "1C". Element 0 holds the header and
        ' is skipped.
        Dim allRecs As String() = Split(inString, hex.HexToStr("1C"))
        Dim i3, i2 As Integer
        Dim recSpl() As String
        For i3 = 1 To allRecs.GetLength(0) - 1
            ' A record starting with a digit holds sub-fields. The text before the first "1E"
            ' separator is a prefix, and each later piece is keyed by that prefix plus its first
            ' character. For example, "6", then a separator, then "Aabc" gives key "6A" with value
            ' "abc".
            If IsNumeric(Left(allRecs(i3), 1)) Then
                recSpl = Split(allRecs(i3), hex.HexToStr("1E"))
                For i2 = 1 To recSpl.GetLength(0) - 1
                    valHT.Add(recSpl(0) + Left(recSpl(i2), 1), Right(recSpl(i2), recSpl(i2).Length - 1))
                Next
            Else
                ' Any other record uses its first character as the key and the rest of the record
                ' as the value.
                valHT.Add(Left(allRecs(i3), 1), Right(allRecs(i3), allRecs(i3).Length - 1))
            End If
        Next
    End Sub

    Sub getEMVTags(ByRef emvHT As Hashtable, ByVal inStrValue As String)
        Dim pos As Integer = 1
        Try
            emvHT.Add("CardScheme", Mid(inStrValue, pos, 2)) : pos += 2
            emvHT.Add("9F27", Mid(inStrValue, pos, 2)) : pos += 2
            emvHT.Add("9F1A", Mid(inStrValue, pos, 3)) : pos += 3
            emvHT.Add("9A", Mid(inStrValue, pos, 6)) : pos += 6
            emvHT.Add("9F26", Mid(inStrValue, pos, 16)) : pos += 16
            emvHT.Add("82", Mid(inStrValue, pos, 4)) : pos += 4
            emvHT.Add("9F36", Mid(inStrValue, pos, 4)) : pos += 4
            emvHT.Add("9F37", Mid(inStrValue, pos, 8)) : pos += 8
            emvHT.Add("95", Mid(inStrValue, pos, 10)) : pos += 10
            emvHT.Add("9C", Mid(inStrValue, pos, 2)) : pos += 2
            emvHT.Add("5F2A", Mid(inStrValue, pos, 3)) : pos += 3
            emvHT.Add("9F02", Mid(inStrValue, pos, 12)) : pos += 12
            ' 9F10 starts at position 73 and runs up to the first ";" in the whole string. If the
            ' ";" is at 80, 9F10 takes 7 characters and pos moves to 81, past the semicolon. If
            ' there is no ";", lenVal is 0 and Mid gets a negative length.
            Dim lenVal As Integer = InStr(inStrValue, ";") : emvHT.Add("9F10", Mid(inStrValue, pos, lenVal - pos)) : pos += lenVal - pos + 1
            emvHT.Add("CardScheme2", Mid(inStrValue, pos, 2)) : pos += 2
            emvHT.Add("5F34", Mid(inStrValue, pos, 2)) : pos += 2
            emvHT.Add("9F35", Mid(inStrValue, pos, 2)) : pos += 2
            emvHT.Add("9F34", Mid(inStrValue, pos, 6)) : pos += 6
            emvHT.Add("9F09", Mid(inStrValue, pos, 4)) : pos += 4
            emvHT.Add("84", Mid(inStrValue, pos, 32)) : pos += 32
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlisted codes fall into Case Else and return "777". For example, "05" returns "050" and
    ''' "T3" returns "105".
    ''' </summary>
    Private Function ISOtoSPDH(ByVal inStr As String) As String
        Dim RetStr As String = "777"

        Select Case inStr

            Case "00", "08", "11", "76", "77", "78", "79", "80", "81"
                RetStr = "000"
            Case "01", "02", "06", "68", "90", "91", "96", "T4", "T6", "N8", "O2", "O9", "P0", "P1", "P4", "P6", "P7", "P9", "Q1"
                RetStr = "101"
            Case "04", "07", "33", "34", "35", "36", "37", "38", "41", "43"
                RetStr = "909"
            Case "75", "C9", "S9"
                RetStr = "052"
            Case "T3"
                RetStr = "105"
            Case "05", "14", "31", "39", "51", "54", "56", "57", "61", "62", "65", "83", "84", "87", "T1", "T5", "N0", "N3", "N4", "N5", "N6", "N7", "N9", "O3", "O4", "O5", "O6", "R8"
                RetStr = "050"
            Case "55", "C0"
                RetStr = "201"
            Case Else
                RetStr = "777"
        End Select
        Return RetStr
    End Function

End Class
