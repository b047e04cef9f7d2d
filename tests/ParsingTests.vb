Imports Xunit

Public Class ParsingTests

    <Fact>
    Public Sub SplitterReadsOuterTagAndChildTLVs()
        Dim tlvs As New ArrayList
        ' The outer tag FFF10A has length 0C (12 bytes), which covers both children: "DFF0020141"
        ' is 5 bytes and "DFC310023030" is 7 bytes.
        Assert.True(New splitter().getStructure("FFF10A0C" & "DFF0020141" & "DFC310023030", tlvs))
        Assert.Equal(3, tlvs.Count)
        Dim outer As splitter.TLV = tlvs(0), header As splitter.TLV = tlvs(1), first As splitter.TLV = tlvs(2)
        Assert.Equal("FFF10A", outer.Tag) : Assert.Equal("0C", outer.Length)
        ' The DFF002 child is marked as the header, so its notHeader flag is False.
        Assert.Equal("41", header.Value) : Assert.False(header.notHeader)
        Assert.Equal("DFC310", first.Tag) : Assert.Equal("3030", first.Value) : Assert.True(first.notHeader)
    End Sub

    <Fact>
    Public Sub SplitterReadsLongFormLength()
        Dim tlvs As New ArrayList
        ' Length byte 81 is the long form: one further byte (03) gives the length, so three value
        ' bytes "414243" follow.
        Call New splitter().getStructure("DFC31E" & "8103" & "414243", tlvs, "x")
        Dim tlv As splitter.TLV = tlvs(0)
        Assert.Equal("03", tlv.Length) : Assert.Equal("414243", tlv.Value)
    End Sub

    <Fact>
    Public Sub SplitterLooksUpTagsAndDecodesHex()
        Dim tags As New Hashtable From {{"DFC310", ""}, {"DFC329", ""}, {"DFC31E", ""}}
        Dim values As New Hashtable
        ' This overload fills values only for tags listed in tags and decodes each value from hex
        ' to text, so "3030" becomes "00" and "313233" becomes "123".
        Assert.True(New splitter().getStructure(tags, values, "FFC3020ADFC31002" & "3030" & "DFC32903" & "313233"))
        Assert.Equal("00", values("DFC310")) : Assert.Equal("123", values("DFC329"))
        ' A requested tag that is absent from the input gets no entry.
        Assert.False(values.ContainsKey("DFC31E"))
    End Sub

    <Fact>
    Public Sub SplitterLooksUpATagWithALongFormLength()
        Dim tags As New Hashtable From {{"DFC31E", ""}, {"DFC310", ""}}
        Dim values As New Hashtable
        ' The long-form length is handled in lookup mode as well; the tag after it still parses.
        Assert.True(New splitter().getStructure(tags, values, "DFC31E8103" & "414243" & "DFC31002" & "3030"))
        Assert.Equal("ABC", values("DFC31E")) : Assert.Equal("00", values("DFC310"))
    End Sub

    <Fact>
    Public Sub SplitSPDHReadsHeaderAndRecords()
        Dim header As String = "01" & "07" & "TERM000000000001" & "000042" & "261216" & "120000" & "1" & "1" & "00" & "0" & "0" & "0" & "000"
        Dim values As New Hashtable
        ' Records after the fixed header are split at 0x1C, and subfields at 0x1E; a subfield key
        ' joins the record's first character with its own, as in "6O" and "6P".
        Call New SPDH().splitSPDH(header & Chr(&H1C) & "F123456" & Chr(&H1C) & "6" & Chr(&H1E) & "Oabc" & Chr(&H1E) & "Pxy", values)
        Assert.Equal("TERM000000000001", values("TerminalID"))
        Assert.Equal("000", values("RespCode"))
        Assert.Equal("123456", values("F"))
        Assert.Equal("abc", values("6O")) : Assert.Equal("xy", values("6P"))
    End Sub
End Class
