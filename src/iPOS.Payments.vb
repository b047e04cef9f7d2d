Imports System.Net.Sockets

''' <summary>
''' The payment path: the purchase, refund and correction requests, the card the terminal read, the
''' relay of the terminal's bank messages to the host, and the receipt data.
''' </summary>
Partial Friend Class iPOS

    ''' <summary>
    ''' Asks the terminal for a purchase. The result comes later: the terminal reads the PIN, has its
    ''' bank message relayed (response_Send_host), sends the receipt data (response_Receive_Data) and
    ''' shows the result, which raises the Authorize event. Returns 1 once sent, -10 if it was not.
    ''' </summary>
    Public Function iPOS_Pay(ByVal amount As String, ByVal vat As String, ByVal currency As String, ByVal cashBack As String, ByVal cashier As String, ByVal invoiceID As String, ByVal extra As String) As Integer
        tInfo.cashBack = cashBack
        AuthCalled = True
        Return SendTransaction(cdoOP_PAY, CallingFunctionEnum.iPOS_Pay, "iPOS_Pay", 0, amount, vat, currency, cashier, invoiceID)
    End Function

    ''' <summary>
    ''' Asks the terminal for a refund, as iPOS_Pay, and waits as long as a transaction may take
    ''' (transactionTimeout: the customer's PIN and the host) for its answer: 1 when the host
    ''' approved it, -1 when not, -10 on a failed send, -40 on timeout.
    ''' </summary>
    Public Function iPOS_Refund(ByVal amount As String, ByVal vat As String, ByVal currency As String, ByVal cashier As String, ByVal invoiceID As String) As Integer
        tInfo.cashBack = ""
        AuthCalled = True
        Return SendTransaction(cdoOP_REFUND, CallingFunctionEnum.iPOS_Refund, "iPOS_Refund", transactionTimeout, amount, vat, currency, cashier, invoiceID)
    End Function

    ''' <summary>
    ''' Asks the terminal to correct (void) the transaction with authorisation code authNo, and waits:
    ''' 1 when the host accepted it, -1 when not, -10 on a failed send, -40 on timeout.
    ''' </summary>
    Public Function iPOS_Corr(ByVal authNo As String) As Integer
        Dim Hx As New HexConverter
        Return SendAndWait(TLVFactory(cdoOP_CORR, TLVFactory(pdoAuthorisationCode, Hx.StrToHex(authNo))), CallingFunctionEnum.iPOS_Corr, "iPOS_Corr", syncTimeout)
    End Function

    Private Function SendTransaction(ByVal command As String, ByVal calling As CallingFunctionEnum, ByVal echo As String, ByVal timeout As Integer, ByVal amount As String, ByVal vat As String, ByVal currency As String, ByVal cashier As String, ByVal invoiceID As String) As Integer
        Dim Hx As New HexConverter
        Dim SendVar As String

        tInfo.amount = amount
        tInfo.vat = vat
        tInfo.currency = currency
        tInfo.cashier = cashier
        tInfo.invoiceID = invoiceID
        SendVar = TLVFactory(pdoTransactionAmount, Hx.StrToHex(amount)) & TLVFactory(pdoTransactionVAT, Hx.StrToHex(vat)) & TLVFactory(pdoTransCurrencyCode, Hx.StrToHex(currency))
        If tInfo.cashBack <> "" Then SendVar += TLVFactory(pdoCashBackAmount, Hx.StrToHex(tInfo.cashBack))
        If cashier <> "" Then SendVar += TLVFactory(pdoCashierId, Hx.StrToHex(cashier))
        If invoiceID <> "" Then SendVar += TLVFactory(pdoOpenTransactionNumber, Hx.StrToHex(invoiceID))
        Return SendAndWait(TLVFactory(command, SendVar), calling, echo, timeout)
    End Function

    ''' <summary>Sends a command and waits up to timeout ms (0: not at all) for its reply as the other commands do.</summary>
    Private Function SendAndWait(ByVal command As String, ByVal calling As CallingFunctionEnum, ByVal echo As String, ByVal timeout As Integer) As Integer
        syncObj.callingFunction = calling
        syncObj.OK = False
        syncObj.sync.Reset()
        If Not send_iPOS(getHeader(sendType.CMDBeg, CStr(incNum), command, echo)) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If
        If timeout = 0 Then Return 1

        If syncObj.sync.WaitOne(timeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If
        Return If(syncObj.OK, 1, -1)
    End Function

    ''' <summary>The fields of the structure that is the last entry of a message, by tagHT.</summary>
    Private Function StructureValues(ByVal tlvStruct As Object) As Hashtable
        Dim values As New Hashtable
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        Dim last As splitter.TLV = CType(myArrayList(myArrayList.Count - 1), splitter.TLV)
        Call New splitter().getStructure(CType(P2100_EMV.tagHT(last.Tag), Hashtable), values, last.Value)
        Return values
    End Function

    ''' <summary>
    ''' The card the terminal read: fills the card fields, marks the card inserted (chip) or swiped,
    ''' and raises the Card event, which in an unmanaged transaction asks for the authorisation.
    ''' </summary>
    Private Sub response_Card_Read(ByVal tlvStruct As Object)
        Dim values As Hashtable = StructureValues(tlvStruct)
        Dim expiry As String = CStr(values(pdoExpirationDate))

        tInfo.cardtype = CStr(values(pdoCardType))
        tInfo.PAN = CStr(values(pdoPAN))
        tInfo.HolderName = CStr(values(pdoCardHolderName))
        tInfo.THash = ConvertFromIPosMessage(CStr(values(pdoHASH)))
        P2100_EMV.PAN = tInfo.PAN & "=" & expiry
        P2100_EMV.EXPDATE = expiry
        P2100_EMV.CARDHOLDERNAME = tInfo.HolderName
        P2100_EMV.TRACK2HASH = tInfo.THash
        isChipCard = (CStr(values(pdoPOSEntryMode)) = "05")
        If isChipCard Then
            myP2100.CardInserted(True)
        Else
            myP2100.CardSwiped(True)
        End If
        myP2100.FireEvent(P2100_EMV.FireEventETypes.Card, 0, myP2100.GetCardData(), "", True, False, False, False)
    End Sub

    ''' <summary>
    ''' Relays the terminal's bank message (DFC902) to the host at AuthHost over TCP, each way with a
    ''' 2-byte length, keeps the host's response code and authorisation code, and hands the answer
    ''' back to the terminal (type D, quoting its sequence number and echo). A network failure goes
    ''' into Auth and is answered NOK.
    ''' </summary>
    Private Sub response_Send_host(ByVal tlvStruct As Object)
        Dim Hx As New HexConverter
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        Dim seqNbr As String = Hx.HexToStr(CType(myArrayList(2), splitter.TLV).Value)
        Dim echo As String = Hx.HexToStr(CType(myArrayList(3), splitter.TLV).Value)
        Dim request As Byte() = System.Text.Encoding.GetEncoding(28591).GetBytes(CStr(StructureValues(tlvStruct)(pdoSPDH)))
        Dim answer As String = ""
        Dim ok As Boolean = True
        Dim hostValues As New Hashtable

        Auth = New AuthorizeEventArgs()
        Try
            Dim host As String() = AuthHost.Split(CChar(":"))
            Using client As New TcpClient(host(0), CInt(host(1)))
                Dim stream As NetworkStream = client.GetStream()
                stream.ReadTimeout = TRANSACTION_TIMEOUT_MS
                stream.Write({CByte(request.Length \ 256), CByte(request.Length Mod 256)}, 0, 2)
                stream.Write(request, 0, request.Length)
                Dim reply(1) As Byte
                Dim got As Integer = 0
                While got < 2
                    got += stream.Read(reply, got, 2 - got)
                End While
                ReDim reply(reply(0) * 256 + reply(1) - 1)
                got = 0
                While got < reply.Length
                    got += stream.Read(reply, got, reply.Length - got)
                End While
                answer = System.Text.Encoding.GetEncoding(28591).GetString(reply)
            End Using
            Call New SPDH().splitSPDH(answer, hostValues)
            tInfo.respCode = CStr(hostValues("RespCode"))
            tInfo.authNbr = CStr(hostValues("F"))
        Catch ex As SocketException
            Auth = New AuthorizeEventArgs(False, "", "", "", "", "", "", "", ex.ErrorCode, ex.Message)
            ok = False
        Catch ex As Exception
            Auth = New AuthorizeEventArgs(False, "", "", "", "", "", "", "", -1, ex.Message)
            ok = False
        End Try
        send_iPOS(getHeader(sendType.SERRsp, seqNbr, TLVFactory(cdoSR_SEND_HOST, TLVFactory(pdoSPDH, Hx.StrToHex(answer))), echo, ok))
    End Sub

    ''' <summary>
    ''' The receipt data (FFC302): the response code (the host's, mapped by getRespCode), the
    ''' authorisation code, card name, terminal, date, time and reference, joined with the
    ''' ReceiptDelimiterToken.
    ''' </summary>
    Private Sub response_Receive_Data(ByVal tlvStruct As Object)
        Dim values As Hashtable = StructureValues(tlvStruct)

        tInfo.respCode = CStr(values(pdoAuthorisationResponseCode))
        tInfo.authNbr = CStr(values(pdoAuthorisationCode))
        P2100_EMV.LatestResponseCode = getRespCode(tInfo.respCode)
        P2100_EMV.LatestAuthNumber = tInfo.authNbr
        P2100_EMV.LatestReceiptData = String.Join(ReceiptDelimiterToken, {P2100_EMV.LatestResponseCode, tInfo.authNbr, CStr(values(pdoCardProductName)), CStr(values(pdoTerminalIdentifier)), CStr(values(pdoTransactionDate)), CStr(values(pdoTransactionTime)), CStr(values(pdoRetrievalReferenceNumber))})
    End Sub
End Class
