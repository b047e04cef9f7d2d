' Parses hex-encoded tag-length-value strings. The first getStructure walks the string in order
' and appends one TLV per tag to a list, optionally after a leading header entry. The second
' searches the string for each key of a tag table and stores the HexToStr-converted value under
' that key. A length is two hex digits, or a byte starting with "8" whose second digit says how
' many length bytes follow.
Imports System
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

<Guid("BE990684-AC1F-422b-8C5D-E7442A1591F6")> _
<ComVisible(False)> _
<ClassInterface(ClassInterfaceType.None)> _
Friend Class splitter

    ''' <summary>
    ''' Tag, Length and Value keep the hex text exactly as found. notHeader marks the first entry
    ''' whose tag is outside the header tag list.
    ''' </summary>
    Public Structure TLV
        Public Tag As String
        Public Length As String
        Public Value As String
        Public notHeader As Boolean
    End Structure

    Function getStructure(ByVal inString As String, ByRef tlvInfo As ArrayList, Optional ByVal inLen As String = "") As Boolean
        Dim lastLen As String = String.Empty
        Dim sTlv As New TLV
        Dim notHeadFlag As Boolean = False
        Dim i, i2 As Integer

        ' With no inLen, the first six characters are an outer tag, and everything up to the first
        ' "DFF002" is its length. IndexOf is 0-based and Mid is 1-based, so the count stops just
        ' before "DFF002". For example, the length "8201A4" keeps "01A4".
        If inLen.Length = 0 Then
            lastLen = Mid(inString, 7, inString.IndexOf("DFF002") - 6)
            sTlv.Tag = Left(inString, 6)

            If Left(lastLen, 1) = "8" Then
                sTlv.Length = Right(lastLen, Mid(lastLen, 2, 1) * 2)
            Else
                sTlv.Length = lastLen
            End If

            sTlv.Value = ""

            sTlv.notHeader = False
            tlvInfo.Add(sTlv)
            ' Drops the outer tag and its length, so the loop starts at the first inner tag.
            inString = Right(inString, Len(inString) - (6 + lastLen.Length))
        Else

            ' When inLen is supplied, the string is parsed from its first character and no header
            ' entry is added.
            lastLen = inLen
        End If


        ' Each pass reads a 6-character tag, then its length and value. It leaves i on the value's
        ' last character so that Next lands on the next tag. For "DF8101" "03" "414243", the
        ' length is read at 7, the value at 9 for 6 characters, and i ends at 14. A tag starting
        ' with "00" ends the scan.
        For i = 1 To inString.Length
            sTlv = New TLV
            sTlv.Tag = Mid(inString, i, 6)
            If Left(sTlv.Tag, 2) = "00" Then Exit For
            i += 6
            sTlv.Length = Mid(inString, i, 2)

            ' In the long form, "82" means the next 4 hex characters hold the length, and i skips
            ' them before the usual 2.
            If Left(sTlv.Length, 1) = "8" Then
                lastLen = (Right(sTlv.Length, 1) * 2)
                sTlv.Length = Mid(inString, i + 2, lastLen)
                i += lastLen
            End If
            i += 2

            ' Non-hex length text makes CInt throw. Nothing here catches it, so the exception
            ' reaches the caller.
            i2 = CInt("&H" + sTlv.Length) * 2
            sTlv.Value = Mid(inString, i, i2)
            i += i2 - 1


            sTlv.notHeader = False

            ' Only the first entry whose tag is outside the header list gets notHeader True,
            ' because notHeadFlag stops any later ones.
            If notHeadFlag = False Then
                Select Case sTlv.Tag
                    Case "FFF10A", "DFF002", "DFF003", "DFF004", "DFF005"
                    Case Else
                        sTlv.notHeader = True
                        notHeadFlag = True
                End Select
            End If

            tlvInfo.Add(sTlv)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Finds each key of tagHT by plain text search, so a match can fall anywhere in inString.
    ''' Returns False if tagHT cannot be enumerated or if any step throws, for example on a key
    ''' already in valHT. Entries added before the failure stay in valHT.
    ''' </summary>
    Function getStructure(ByRef tagHT As Hashtable, ByRef valHT As Hashtable, ByVal inString As String) As Boolean
        Dim disEn As DictionaryEntry = Nothing
        Dim hex As New HexConverter

        Dim enumerator As IEnumerator
        Try
            enumerator = tagHT.GetEnumerator
            enumerator.MoveNext()
        Catch ex As Exception
            Return False
        End Try

        Dim i, loopC, lenOfTag, tagPos As Integer
        Dim lastLen As String = String.Empty
        Dim totLen As Long = 0
        Dim lenOfLen As Long = 0
        Try
            For i = 0 To tagHT.Count - 1
                disEn = enumerator.Current
                loopC = 0

                ' DFE104 is searched up to four times, each search starting after the previous
                ' hit. Its values are keyed by attempt number, such as "1DFE104" and "2DFE104",
                ' and misses also use up an attempt.
                If disEn.Key <> "DFE104" Then
                    lenOfTag = 1
                Else
                    lenOfTag = 4
                End If

                Dim startPos As Integer = 1
                Do Until loopC >= lenOfTag
                    tagPos = InStr(startPos, inString, disEn.Key)
                    If tagPos > 0 Then
                        startPos = tagPos + 6
                        lastLen = Mid(inString, tagPos + disEn.Key.ToString.Length, 2)
                        ' For "8201A4", lenOfLen is 6 and totLen is 0x01A4 = 420 bytes, so 840 hex
                        ' characters are read. The long-form offset tagPos + 8 assumes a
                        ' 6-character key.
                        If Left(lastLen, 1) = "8" Then
                            lenOfLen = (Convert.ToInt32(Right(lastLen, 1), 16) * 2) + 2
                            totLen = Convert.ToInt32(Mid(inString, tagPos + 8, lenOfLen - 2), 16)
                        Else
                            totLen = Convert.ToInt32(lastLen, 16)
                            lenOfLen = 2
                        End If
                        ' The value starts after the key and its length field, and it is run
                        ' through HexToStr before being stored.
                        lastLen = Mid(inString, (tagPos + disEn.Key.ToString.Length) + lenOfLen, totLen * 2)
                        lastLen = hex.HexToStr(lastLen)
                        If disEn.Key <> "DFE104" Then
                            valHT.Add(disEn.Key, lastLen)
                        Else
                            valHT.Add(loopC + 1 & disEn.Key, lastLen)

                        End If
                    End If
                    loopC += 1
                Loop
                enumerator.MoveNext()
            Next
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

End Class
