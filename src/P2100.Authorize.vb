Imports System.Net
Imports System.Threading

Partial Public Class P2100

#Region "Solsator"
    ''' <summary>
    ''' Sends one authorisation request over HTTPS, built from card, amount and PIN fields already
    ''' stored on the object. If that fails, it falls back to /POS/StatusLast and then
    ''' /POS/ReversalLast queries. Nothing is returned: the outcome is reported through
    ''' AuthorizeEvent, raised on a new thread, and through the TransactionStatus flags, NetError
    ''' and the LatestResponseCode, LatestAuthNumber and LatestReceiptData values.
    ''' </summary>
    Private Sub HFT_Authorize(Optional ByVal startMessage As String = "")
        'This is asynchronous, AuthorizeEvent will be raised whenever completed
        'If startMessage is empty, we should show "contacting bank" message,
        'If startMessage is not empty, we should display it until the bank accept is displayed
        Dim URL As String
        Dim KC_TYPE As String
        Dim webRequest As System.Net.HttpWebRequest
        Dim auth_number As String
        Dim resp_code As String
        Dim bank_auth_number As String
        Dim bank_resp_code As String
        Dim circuit As String
        Dim card_type As String
        Dim ac_type As String
        Dim expiry As String
        Dim ans() As String
        Dim webResp As net.HttpWebResponse = Nothing
        Dim Total As String

        ' Deadline for the "PT" polling loop further down. It is fixed before any request is sent,
        ' so time spent on the first request and its retries counts against it. For example, with
        ' a 30000 ms web timeout, no new poll starts later than 30 s after this line.
        Dim wait_end As DateTime = Now.AddMilliseconds(GetWebTimeout())

        ' Authorizing is OR-ed in so other flags such as InProgress are kept. Each exit path below
        ' clears it again.
        TransactionStatus = TransactionStatus Or TransactionStatusConstants.Authorizing

        ' Cleared before the request so that a failed attempt leaves them empty instead of holding
        ' the previous transaction's values. Only a parsed host reply fills them again.
        LatestResponseCode = ""
        LatestAuthNumber = ""
        LatestReceiptData = ""
        ' Placeholder only. Split replaces the whole array with the reply's fields, so this size
        ' sets no limit on how many fields are read.
        ans = New String(6) {}

        ' The optional reply fields start empty, so a short reply still gives a full receipt
        ' string and full event arguments.
        auth_number = ""
        resp_code = ""
        bank_auth_number = ""
        bank_resp_code = ""
        circuit = ""
        card_type = ""
        ac_type = ""
        expiry = ""

        'Display starting message at once if not already set by calling function
        If startMessage <> "" Then
            ' A caller-supplied message stays on the terminal in place of the default text.
            ' Otherwise GetTerminalLanguage() = 0 picks the first text and any other value picks
            ' the English one.
            SetText(startMessage, 0)
        Else
            If GetTerminalLanguage() = 0 Then
                HFT_TextTD("", "Kontaktar bank..", "")
            Else
                HFT_TextTD("", "Acquiring bank..", "")
            End If
        End If

        If DIRECT_CAPTURE = True Then
            ' DIRECT_CAPTURE decides the TP01 value sent at the end of the query: "1" when set,
            ' "0" otherwise.
            KC_TYPE = "1"
        Else
            KC_TYPE = "0"
        End If
        If Cont_CashbackAmount <> String.Empty Then
            ' With cashback, the amount sent is the sum of both as integers: "10000" and "2500"
            ' give "12500". Both must parse as Int32 for Convert to succeed. Without cashback,
            ' Cont_Amount is sent unchanged.
            Total = Convert.ToInt32(Cont_Amount) + Convert.ToInt32(Cont_CashbackAmount)
        Else
            Total = Cont_Amount
        End If

        ' Every transaction field is sent as a TPnnn query parameter, appended as it stands with
        ' no URL encoding. The "%" followed by StrToHex("#") sits between "POS" and Cont_ID in the
        ' reference. The same query string is reused unchanged for every StatusLast and
        ' ReversalLast call below.
        URL = "/?TP700=" & GetTellusPayID() & "&TP350=" & PAN & "&TP410=" & GetTerminalID() & "&TP40=" & Total & "&TP5412=" & Cont_Moms & "&TP540=" & Cont_CashbackAmount & "&TP490=" & Cont_Curr & "&TP701=" & "POS" & "%" & StrToHex("#") & Cont_ID & "&TP8071=" & PersNo & "&TP30=" & PROCESS_CODE & "&TP9569=" & PINSTR & "&TP1649=" & Return_Password & "&TP520=" & StrToHex(PINBLOCK) & "&TP5201=" & PIN_MAC & "&TP01=" & KC_TYPE

        If BankAxeptCard And DoubleDUKPT Then
            ' Only a BankAxept card with DoubleDUKPT also sends BankAxept=1 and TRACK3 as TP360.
            ' The And evaluates both Booleans.
            URL = URL & "&BankAxept=1&TP360=" & TRACK3 & "&TP99998=D"
        Else
            If DoubleDUKPT Then
                ' TP99998 is "D" whenever DoubleDUKPT is set and "S" otherwise.
                URL = URL & "&TP99998=D"
            Else
                URL = URL & "&TP99998=S"
            End If
        End If

        URL = URL & "&VER=" & GetVersion()

        ' First attempt goes to /POS. Every request in this method uses GetWebTimeout() as its
        ' timeout.
        webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS" & URL)
        webRequest.Timeout = GetWebTimeout()

        ' NetError is reset before each request. Only the last attempt of a failed chain writes a
        ' nonzero value.
        NetError = 0

        ' Failure ladder. If /POS throws a WebException, /POS/StatusLast is tried twice and then
        ' /POS/ReversalLast three times, each step only after the previous one threw. The first
        ' call that returns a response ends the ladder. Its body is parsed below exactly like an
        ' authorisation reply.
        Try
            webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
        Catch webEx As WebException
            ' A WebException can carry the server's error response. It is closed to free the
            ' connection, and its body is not read.
            webResp = webEx.Response
            If webResp Is Nothing = False Then
                'So we did get a response back from the server (actually, the WebException gives us access to that)
                'Dispose off the response!
                Try
                    webResp.Close()
                Catch ex As Exception

                End Try

            End If

            ' Second attempt: status of the last transaction, using the same query string.
            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
            webRequest.Timeout = GetWebTimeout()

            NetError = 0

            Try
                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
            Catch webEx2 As WebException
                webResp = webEx2.Response

                If webResp Is Nothing = False Then
                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                    'Dispose off the response!
                    Try
                        webResp.Close()
                    Catch ex As Exception

                    End Try

                End If

                ' Third attempt repeats the status query.
                webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
                webRequest.Timeout = GetWebTimeout()

                NetError = 0

                Try
                    webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                Catch webEx3 As WebException
                    webResp = webEx3.Response

                    If webResp Is Nothing = False Then
                        'So we did get a response back from the server (actually, the WebException gives us access to that)
                        'Dispose off the response!
                        Try
                            webResp.Close()
                        Catch ex As Exception

                        End Try

                    End If

                    ' Fourth attempt switches to a reversal of the last transaction. Up to three
                    ' reversal requests follow.
                    webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                    webRequest.Timeout = GetWebTimeout()

                    NetError = 0

                    Try
                        webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                    Catch webEx4 As WebException
                        webResp = webEx4.Response

                        If webResp Is Nothing = False Then
                            'So we did get a response back from the server (actually, the WebException gives us access to that)
                            'Dispose off the response!
                            Try
                                webResp.Close()
                            Catch ex As Exception

                            End Try

                        End If

                        webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                        webRequest.Timeout = GetWebTimeout()

                        NetError = 0

                        Try
                            webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                        Catch webEx5 As WebException
                            webResp = webEx5.Response

                            If webResp Is Nothing = False Then
                                'So we did get a response back from the server (actually, the WebException gives us access to that)
                                'Dispose off the response!
                                Try
                                    webResp.Close()
                                Catch ex As Exception

                                End Try

                            End If

                            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                            webRequest.Timeout = GetWebTimeout()

                            NetError = 0

                            Try
                                ' Sixth and last attempt of this ladder. A WebException here ends
                                ' the method with a network-error event.
                                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                            Catch webEx6 As WebException
                                webResp = webEx6.Response

                                ' "No contact" is shown on the terminal only for unmanaged
                                ' transactions. Managed callers learn of the failure from the
                                ' event alone.
                                If ManagedTransaction = False Then
                                    If GetTerminalLanguage() = 0 Then
                                        HFT_TextTD("", "Ingen kontakt!", "")
                                    Else
                                        HFT_TextTD("", "No contact!", "")
                                    End If
                                End If

                                If webResp Is Nothing = False Then
                                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                                    'Dispose off the response!
                                    Try
                                        webResp.Close()
                                    Catch ex As Exception

                                    End Try

                                End If

                                ' NetError takes the WebExceptionStatus value of the final
                                ' failure. The same number goes into the event's error-code
                                ' argument.
                                NetError = webEx6.Status

                                ' NetworkError is set and both Authorizing and InProgress are
                                ' cleared, so the status no longer shows a transaction under way.
                                TransactionStatus = TransactionStatus Or TransactionStatusConstants.NetworkError
                                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing
                                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.InProgress
                                Log("Network error: " & CInt(webEx6.Status) & "," & webEx6.Message)

                                ' Failure event: not approved, all reply fields empty, plus the
                                ' status code and the exception message.
                                Dim authArgs2 As New AuthorizeEventArgs(False, "", "", "", "", "", "", "", CInt(webEx6.Status), webEx6.Message)
                                Dim AuthEventThread2 As New Thread(AddressOf RaiseAuthorizeEvent)
                                ' The event runs on its own thread so the handler cannot block
                                ' this method. It may therefore run after this method returns.
                                ' Exit Sub skips the flag clean-up at the end, which this branch
                                ' has already done.
                                AuthEventThread2.Start(authArgs2)
                                Exit Sub
                            End Try

                        End Try

                    End Try

                End Try

            End Try

        Catch ex6 As Exception

            ' Reached when /POS throws an exception other than WebException. The same ladder
            ' follows (StatusLast twice, then ReversalLast three times), but each step catches any
            ' Exception and takes no response from it.
            If webResp Is Nothing = False Then
                'So we did get a response back from the server (actually, the WebException gives us access to that)
                'Dispose off the response!
                Try
                    webResp.Close()
                Catch ex7 As Exception

                End Try

            End If

            ' First of two status queries on this path.
            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
            webRequest.Timeout = GetWebTimeout()

            NetError = 0

            Try
                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
            Catch ex8 As Exception

                If webResp Is Nothing = False Then
                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                    'Dispose off the response!
                    Try
                        webResp.Close()
                    Catch ex9 As Exception

                    End Try

                End If

                webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
                webRequest.Timeout = GetWebTimeout()

                NetError = 0

                Try
                    webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                Catch ex10 As Exception

                    If webResp Is Nothing = False Then
                        'So we did get a response back from the server (actually, the WebException gives us access to that)
                        'Dispose off the response!
                        Try
                            webResp.Close()
                        Catch ex11 As Exception

                        End Try

                    End If
                    ' First of three reversal requests on this path.
                    webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                    webRequest.Timeout = GetWebTimeout()

                    NetError = 0

                    Try
                        webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                    Catch ex12 As Exception

                        If webResp Is Nothing = False Then
                            'So we did get a response back from the server (actually, the WebException gives us access to that)
                            'Dispose off the response!
                            Try
                                webResp.Close()
                            Catch ex13 As Exception

                            End Try

                        End If

                        webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                        webRequest.Timeout = GetWebTimeout()

                        NetError = 0

                        Try
                            webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                        Catch ex14 As Exception

                            If webResp Is Nothing = False Then
                                'So we did get a response back from the server (actually, the WebException gives us access to that)
                                'Dispose off the response!
                                Try
                                    webResp.Close()
                                Catch ex15 As Exception

                                End Try

                            End If

                            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                            webRequest.Timeout = GetWebTimeout()

                            NetError = 0

                            Try
                                ' Last attempt on this path. Failing here ends the method with a
                                ' network-error event.
                                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                            Catch ex16 As Exception

                                If ManagedTransaction = False Then
                                    If GetTerminalLanguage() = 0 Then
                                        HFT_TextTD("", "Ingen kontakt!", "")
                                    Else
                                        HFT_TextTD("", "No contact!", "")
                                    End If
                                End If

                                If webResp Is Nothing = False Then
                                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                                    'Dispose off the response!
                                    Try
                                        webResp.Close()
                                    Catch ex17 As Exception

                                    End Try

                                End If

                                ' A general Exception carries no WebExceptionStatus, so NetError
                                ' and the event's error code are both -1.
                                NetError = -1

                                TransactionStatus = TransactionStatus Or TransactionStatusConstants.NetworkError
                                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing
                                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.InProgress
                                Log("Network error: " & ex16.Message)

                                ' The event carries the exception message as its error text.
                                Dim authArgs2 As New AuthorizeEventArgs(False, "", "", "", "", "", "", "", -1, ex16.Message)
                                Dim AuthEventThread2 As New Thread(AddressOf RaiseAuthorizeEvent)
                                AuthEventThread2.Start(authArgs2)
                                Exit Sub
                            End Try

                        End Try

                    End Try

                End Try

            End Try

        End Try

        ' The body is read as ASCII and split on commas. Field 0 is the response code and field 1
        ' the authorisation number; up to six optional fields may follow. For example, "00,123456"
        ' gives two fields.
        ans = Split(New System.IO.StreamReader(webResp.GetResponseStream(), System.Text.Encoding.ASCII).ReadToEnd(), ",")
        Try
            ' Closed as soon as it is read. A failure to close is ignored.
            webResp.Close()
        Catch ex As Exception

        End Try

        ' Fewer than two fields counts as an invalid reply. An empty body splits into one empty
        ' field and lands here. The StatusLast-then-ReversalLast ladder runs again, this time
        ' without a new /POS call.
        If ans.Length < 2 Then
            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
            webRequest.Timeout = GetWebTimeout()

            NetError = 0

            Try
                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
            Catch webEx2a As WebException
                webResp = webEx2a.Response

                If webResp Is Nothing = False Then
                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                    'Dispose off the response!
                    Try
                        webResp.Close()
                    Catch ex As Exception

                    End Try

                End If

                webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
                webRequest.Timeout = GetWebTimeout()

                NetError = 0

                Try
                    webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                Catch webEx3a As WebException
                    webResp = webEx3a.Response

                    If webResp Is Nothing = False Then
                        'So we did get a response back from the server (actually, the WebException gives us access to that)
                        'Dispose off the response!
                        Try
                            webResp.Close()
                        Catch ex As Exception

                        End Try

                    End If

                    webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                    webRequest.Timeout = GetWebTimeout()

                    NetError = 0

                    Try
                        webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                    Catch webEx4 As WebException
                        webResp = webEx4.Response

                        If webResp Is Nothing = False Then
                            'So we did get a response back from the server (actually, the WebException gives us access to that)
                            'Dispose off the response!
                            Try
                                webResp.Close()
                            Catch ex As Exception

                            End Try

                        End If

                        webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                        webRequest.Timeout = GetWebTimeout()

                        NetError = 0

                        Try
                            webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                        Catch webEx5 As WebException
                            webResp = webEx5.Response

                            If webResp Is Nothing = False Then
                                'So we did get a response back from the server (actually, the WebException gives us access to that)
                                'Dispose off the response!
                                Try
                                    webResp.Close()
                                Catch ex As Exception

                                End Try

                            End If

                            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                            webRequest.Timeout = GetWebTimeout()

                            NetError = 0

                            Try
                                ' Fifth and last attempt for an invalid reply.
                                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                            Catch webEx6 As WebException
                                webResp = webEx6.Response

                                If ManagedTransaction = False Then
                                    If GetTerminalLanguage() = 0 Then
                                        HFT_TextTD("", "Ingen kontakt!", "")
                                    Else
                                        HFT_TextTD("", "No contact!", "")
                                    End If
                                End If

                                If webResp Is Nothing = False Then
                                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                                    'Dispose off the response!
                                    Try
                                        webResp.Close()
                                    Catch ex As Exception

                                    End Try

                                End If

                                ' NetError and the event code come from the last WebException's
                                ' status.
                                NetError = CInt(webEx6.Status)

                                TransactionStatus = TransactionStatus Or TransactionStatusConstants.NetworkError
                                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing
                                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.InProgress
                                Log("Network error/Invalid response: " & CInt(webEx6.Status) & "," & webEx6.Message)

                                ' The error text is "Invalid response!" followed by the original
                                ' fields rejoined with commas, so the rejected reply can be seen
                                ' in the event.
                                Dim authArgs2 As New AuthorizeEventArgs(False, "", "", "", "", "", "", "", CInt(webEx6.Status), "Invalid response! " & Join(ans, ","))
                                Dim AuthEventThread2 As New Thread(AddressOf RaiseAuthorizeEvent)
                                AuthEventThread2.Start(authArgs2)
                                Exit Sub
                            End Try

                        End Try

                    End Try

                End Try

            End Try
            ' The reply of whichever retry succeeded replaces ans.
            ans = Split(New System.IO.StreamReader(webResp.GetResponseStream(), System.Text.Encoding.ASCII).ReadToEnd(), ",")
            Try
                webResp.Close()
            Catch ex As Exception

            End Try

        End If

        ' This code drives the polling loop, the reversal step and the Select below.
        resp_code = ans(0)
        Dim PPcount As Integer = 0

        'PT = LOOP, RETRY STATUS ENQUIRY
        Do While resp_code = "PT"    'Timeout, not responding
            ' While the code is "PT", StatusLast is polled once a second. Polling stops when the
            ' code changes, when the deadline set at the start has passed, or when more than five
            ' polls (so at most six) have been made.
            If wait_end.CompareTo(Now) <= 0 Then
                Exit Do
            End If

            ' One-second pause before each poll.
            Thread.Sleep(1000)
            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & URL)
            webRequest.Timeout = GetWebTimeout()

            NetError = 0

            Try
                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
            Catch webEx2a As WebException

                ' The empty Catch also absorbs the case where the exception carries no response.
                Try
                    webEx2a.Response.Close()
                Catch ex As Exception

                End Try
                ' A failed poll counts the same as an answered one, so six failed polls in a row
                ' also end the loop.
                PPcount = PPcount + 1
                If PPcount > 5 Then
                    Exit Do
                End If
                ' resp_code is unchanged and still "PT", so the loop's own test lets polling
                ' continue.
                Continue Do
            End Try
            ans = Split(New System.IO.StreamReader(webResp.GetResponseStream(), System.Text.Encoding.ASCII).ReadToEnd(), ",")
            Try
                webResp.Close()
            Catch ex As Exception

            End Try

            ' Any code other than "PT" ends the loop at the While test.
            resp_code = ans(0)
            ' Counts answered polls. Together with failed ones, the count caps the loop at six.
            PPcount = PPcount + 1
            If PPcount > 5 Then  'Assume timeout
                Exit Do
            End If
        Loop

        'PPBANK/REVERSAL REQUEST
        If resp_code = "PT" Then
            ' Still "PT" after polling, so a reversal is requested, with up to three tries. Its
            ' reply replaces ans and goes through the Select like any other reply. A reversal
            ' answered with "PT" lands in the "PT" case.
            webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
            webRequest.Timeout = GetWebTimeout()

            NetError = 0

            Try
                webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
            Catch webEx As WebException
                webResp = webEx.Response

                If webResp Is Nothing = False Then
                    'So we did get a response back from the server (actually, the WebException gives us access to that)
                    'Dispose off the response!
                    Try
                        webResp.Close()
                    Catch ex As Exception

                    End Try

                End If

                webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                webRequest.Timeout = GetWebTimeout()

                NetError = 0

                Try
                    webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                Catch webEx2 As WebException
                    webResp = webEx2.Response

                    If webResp Is Nothing = False Then
                        'So we did get a response back from the server (actually, the WebException gives us access to that)
                        'Dispose off the response!
                        Try
                            webResp.Close()
                        Catch ex As Exception

                        End Try

                    End If

                    webRequest = HttpWebRequest.Create("https://" & GetHost() & "/POS/ReversalLast" & URL)
                    webRequest.Timeout = GetWebTimeout()

                    NetError = 0

                    Try
                        ' Third and last reversal attempt. Failing here ends the method with a
                        ' network-error event.
                        webResp = CType(webRequest.GetResponse(), System.Net.HttpWebResponse)
                    Catch webEx3a As WebException
                        webResp = webEx3a.Response

                        If ManagedTransaction = False Then
                            If GetTerminalLanguage() = 0 Then
                                HFT_TextTD("", "Ingen kontakt!", "")
                            Else
                                HFT_TextTD("", "No contact!", "")
                            End If
                        End If

                        If webResp Is Nothing = False Then
                            'So we did get a response back from the server (actually, the WebException gives us access to that)
                            'Dispose off the response!
                            Try
                                webResp.Close()
                            Catch ex2 As Exception

                            End Try

                        End If

                        NetError = CInt(webEx3a.Status)

                        TransactionStatus = TransactionStatus Or TransactionStatusConstants.NetworkError
                        TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing
                        TransactionStatus = TransactionStatus And Not TransactionStatusConstants.InProgress
                        Log("Network error: " & CInt(webEx3a.Status) & "," & webEx3a.Message)

                        ' The status code and message of the final WebException go into the
                        ' failure event.
                        Dim authArgs3 As New AuthorizeEventArgs(False, "", "", "", "", "", "", "", CInt(webEx3a.Status), webEx3a.Message)
                        Dim AuthEventThread3 As New Thread(AddressOf RaiseAuthorizeEvent)
                        AuthEventThread3.Start(authArgs3)
                        Exit Sub
                    End Try

                End Try

            End Try

            ' The reversal reply becomes the answer that is parsed below.
            ans = Split(New System.IO.StreamReader(webResp.GetResponseStream(), System.Text.Encoding.ASCII).ReadToEnd(), ",")
            Try
                webResp.Close()
            Catch ex As Exception

            End Try

        End If

        ' At least two fields are needed at this point, since ans(1) is read without a check.
        resp_code = ans(0)
        auth_number = ans(1)

        ' Set only here, from a parsed reply, so failure paths leave them empty.
        LatestResponseCode = resp_code
        LatestAuthNumber = auth_number

        ' Fields 2 to 7 are filled only when present. Missing ones keep the empty value set at the
        ' start.
        If ans.Length > 2 Then
            bank_auth_number = ans(2)
        End If
        If ans.Length > 3 Then
            bank_resp_code = ans(3)
        End If
        If ans.Length > 4 Then
            circuit = ans(4)
        End If
        If ans.Length > 5 Then
            card_type = ans(5)
        End If
        If ans.Length > 6 Then
            ac_type = ans(6)
        End If
        If ans.Length > 7 Then
            expiry = ans(7)
        End If

        'Write Receipt data to log
        LatestReceiptData = LatestResponseCode & ReceiptDelimiterToken & LatestAuthNumber & ReceiptDelimiterToken & bank_auth_number & ReceiptDelimiterToken & bank_resp_code & ReceiptDelimiterToken & circuit & ReceiptDelimiterToken & card_type & ReceiptDelimiterToken & ac_type & ReceiptDelimiterToken & expiry
        ' LatestReceiptData always holds eight fields joined by ReceiptDelimiterToken, with empty
        ' ones kept in place, so a field's position identifies it. For example, "00,123456" gives
        ' "00", "123456" and six empty fields, with seven delimiters.
        Log(LatestReceiptData & vbCrLf)

        ' The response code is mapped to display text, status flags and one event. Only "00"
        ' raises the event with AuthorizeOK True. The PIN and no-PIN codes and "PT" exit early;
        ' the others fall through to the flag clean-up after the Select.
        Select Case ans(0)
            Case "00"
                'Clear declined status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Declined
                ' Approval: any earlier Declined is removed and Authorized is set.
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Authorized
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Kortk|p klart!", "")
                    Else
                        HFT_TextTD("", "Accepted!", "")
                    End If
                End If

                'Raise approved event
                Dim authArgs As New AuthorizeEventArgs(True, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                ' The event thread starts before Authorizing is cleared on the next line, so a
                ' handler that runs at once may still see Authorizing set.
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing

            ' Issuer decline: Authorized is removed and Declined set. Authorizing is cleared after
            ' the Select.
            Case "01", "02"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Medges ej!", "")
                    Else
                        HFT_TextTD("", "Declined by your", "issuer!")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise declined event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' Test transaction: Declined is cleared and TestTransaction set. Authorized is not
            ' set, and the event reports not approved.
            Case "T0"
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Declined
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.TestTransaction
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Kortk|p klart!", "TESTTRANSAKTION!")
                    Else
                        HFT_TextTD("", "Accepted!", "TEST TRANSACTION")
                    End If
                End If

                'Raise test transaction event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' Handled as a decline, shown as a restricted card.
            Case "36", "41", "43"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Sp{rrat kort!", "")
                    Else
                        HFT_TextTD("", "Restricted card!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' Handled as a decline, shown as an invalid card.
            Case "T3"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Ogiltigt kort!", "")
                    Else
                        HFT_TextTD("", "Invalid card!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' X1, X2, X3 and X5 are declines showing a technical error. Only the language-0 texts
            ' add a second line naming the item concerned.
            Case "X1"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Tekniskt fel!", "FEL: TellusPayID")
                    Else
                        HFT_TextTD("", "Technical error!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            Case "X2"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Tekniskt fel!", "FEL: POS NOTOK")
                    Else
                        HFT_TextTD("", "Technical error!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' The host asks for a PIN. For unmanaged transactions, PIN entry starts on the
            ' terminal with the second argument True. Authorizing and Authorized are cleared, but
            ' Declined is not set.
            Case "55", "C0"
                If ManagedTransaction = False Then
                    HFT_PIN_Request("", True, False, "", "", 45)
                End If

                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized

                'Raise online pin event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

                ' Exit Sub skips the block after the Select, so InProgress stays set while the PIN
                ' step follows.
                Exit Sub

            ' No-PIN codes: Authorized is removed and NoPINFlag set. The event starts before
            ' NoPin, so the handler and NoPin may run at the same time.
            Case "C9", "S9", "N0", "82"
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.NoPINFlag
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing

                'Raise Nopin event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

                If ManagedTransaction = False Then
                    NoPin("")
                End If
                ' Leaves InProgress set, since the block after the Select is skipped.
                Exit Sub

            Case "O5"
                ' Records that a PIN is required and sets OnlinePINRequest. The terminal request
                ' uses False as its second argument, unlike the "55"/"C0" case.
                PIN = True
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.OnlinePINRequest

                'RAISE event for Pinrequest

                If ManagedTransaction = False Then
                    HFT_PIN_Request("", False, False, "", "", 45)
                End If

                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing

                'Raise Online PIN event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

                ' As with the other PIN codes, InProgress stays set because the final block is
                ' skipped.
                Exit Sub

            ' Same decline handling and issuer message as "01" and "02".
            Case "38", "75"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Medges ej!", "")
                    Else
                        HFT_TextTD("", "Declined by your", "issuer!")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            Case "X3"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Tekniskt fel!", "FEL: TerminalID")
                    Else
                        HFT_TextTD("", "Technical error!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' X4 is a decline shown with the issuer message, not a technical error.
            Case "X4"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Medges ej!", "")
                    Else
                        HFT_TextTD("", "Declined by your", "issuer!")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            Case "X5"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Tekniskt fel!", "FEL: Valuta")
                    Else
                        HFT_TextTD("", "Technical error!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)
            ' TT and D2 count as declines, not network errors: NetError and NetworkError are left
            ' as they are. Only the language-0 text reports lost contact.
            Case "TT"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Ingen kontakt!", "")
                    Else
                        HFT_TextTD("", "Technical error!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            Case "D2"
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Ingen kontakt!", "")
                    Else
                        HFT_TextTD("", "Technical error!", "")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' The event passes only the response code and auth number; the bank fields are blank.
            ' No text is shown on the terminal.
            Case "V0", "V1", "V2"
                'ISO Encryption Errors
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, "", "", "", "", "", 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

            ' "PT" here means polling and the reversal left no final answer. It is reported as a
            ' network error with NetError -1, while the event's error code is 0 and it carries the
            ' reply fields.
            Case "PT" 'PPbank no response, 
                NetError = -1

                TransactionStatus = TransactionStatus Or TransactionStatusConstants.NetworkError
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.InProgress

                'Raise Timeout event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

                Exit Sub

            ' Any other code, including an empty field, is treated as an issuer decline.
            Case Else
                If ManagedTransaction = False Then
                    If GetTerminalLanguage() = 0 Then
                        HFT_TextTD("", "Medges ej!", "")
                    Else
                        HFT_TextTD("", "Declined by your", "issuer!")
                    End If
                End If

                'Remove Authorized Status
                TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorized
                TransactionStatus = TransactionStatus Or TransactionStatusConstants.Declined

                'Raise decline event
                Dim authArgs As New AuthorizeEventArgs(False, resp_code, auth_number, bank_auth_number, bank_resp_code, card_type, ac_type, circuit, 0, "")
                Dim AuthEventThread As New Thread(AddressOf RaiseAuthorizeEvent)
                AuthEventThread.Start(authArgs)

        End Select

        ' Only managed transactions have InProgress ended here once a reply is handled. For
        ' unmanaged ones this method leaves it set.
        If ManagedTransaction Then
            TransactionStatus = TransactionStatus And Not TransactionStatusConstants.InProgress
        End If
        ' Every path that reaches this point clears Authorizing.
        TransactionStatus = TransactionStatus And Not TransactionStatusConstants.Authorizing

    End Sub

#End Region

End Class
