' Stand-in for the P2100 card terminal (a device that can't be had here). It listens on loopback TCP,
' where the pscom.dll stand-in carries each message as a 4-byte big-endian length and its bytes, and
' plays the terminal: answers the commands P2100 writes, keeps what it is told to show, and sends the
' customer's input (a swipe, a key press or a PIN) that its operator or a test gives it, when the
' terminal asks for that input.
' Keys: "0" and the key, with E for OK, C for cancel and 1, 2 for the left and right soft keys.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class Terminal
    Inherits LinkedDevice

    Private Const ESC As String = ChrW(27)
    Private Const US As String = ChrW(31)
    Private Const FS As String = ChrW(28)

    ''' <summary>The device attributes, answered to ESC "[0c" (K1200: HFT507 and an SW field, SW0 while the PED is locked, SW1 once unlocked).</summary>
    Public Property Identification As String = "HFT105;SEC1;SN0012345;77;V2"
    ''' <summary>When set, answered once to the next ESC "[0c" instead ("" is an empty answer, read as none).</summary>
    Public Property NextAttributes As String

    Private ReadOnly pending As New Queue(Of String)
    ''' <summary>The input the terminal asks for: "card", "key", "pin" or none.</summary>
    Private prompt As String = ""
    Private gnLoaded, ikLoaded As Boolean
    Private pinKey As Byte() = New Byte(15) {}
    Private keySerialNumber As String = New String("F"c, 20)

    Public Sub New(ByVal port As Integer)
        MyBase.New(port, "terminal")
    End Sub

    ''' <summary>The customer swipes a card: sent now if a card is requested, else when one is.</summary>
    Public Sub Swipe(ByVal track2 As String, Optional ByVal track3 As String = "")
        Customer("card", ";" & track2 & "?" & If(track3 = "", "", FS & track3))
    End Sub

    ''' <summary>The customer presses a key (E, C, 1, 2, ...) at any prompt.</summary>
    Public Sub PressKey(ByVal key As String)
        Customer("key", "0" & key)
    End Sub

    ''' <summary>The customer enters a PIN and presses OK; "" is OK with no PIN.</summary>
    Public Sub EnterPin(ByVal digits As String)
        Customer("pin", digits)
    End Sub

    Private Sub Customer(ByVal kind As String, ByVal input As String)
        SyncLock Me
            pending.Enqueue(kind & ":" & input)
            SendPending()
        End SyncLock
    End Sub

    Private Sub SendPending()
        If prompt = "" Then Return
        ' Input waiting ahead of another kind than asked for was typed at a prompt that has ended: it is lost.
        While pending.Count > 0 AndAlso Not pending.Peek().StartsWith("key:") AndAlso Not pending.Peek().StartsWith(prompt & ":")
            pending.Dequeue()
        End While
        If pending.Count = 0 Then Return
        Dim item As String() = pending.Dequeue().Split({":"c}, 2)
        ' A key press leaves the card reader waiting; any other input ends the prompt.
        If prompt <> "card" OrElse item(0) <> "key" Then prompt = ""
        If item(0) = "pin" Then
            For Each digit As Char In item(1)
                Send("*")
            Next
            Send(If(item(1) = "", ESC & "[0n", PinData(item(1))))
        Else
            Send(item(1))
        End If
    End Sub

    ''' <summary>The PIN block (format 0, encrypted with the loaded IK) and key serial number, in hex.</summary>
    Private Function PinData(ByVal digits As String) As String
        Dim block As String = ("0" & digits.Length & digits).PadRight(16, "F"c)
        Return Hex(Encrypt(pinKey, Encoding.ASCII.GetBytes(block))) & keySerialNumber
    End Function

    Private Shared Function Hex(ByVal data As Byte()) As String
        Return BitConverter.ToString(data).Replace("-", "")
    End Function

    ''' <summary>Shows the first screens of a prompt and waits for the customer's input of that kind.</summary>
    Private Sub ShowScreens(ByVal message As String, ByVal kind As String)
        For Each screen As String In message.Split({US & "1"}, StringSplitOptions.RemoveEmptyEntries)
            Dim text As String = screen.Split({US, ESC}, StringSplitOptions.None)(0).Trim()
            If text <> "" Then Record("screen: " & text)
        Next
        prompt = kind
        SendPending()
    End Sub

    ''' <summary>
    ''' A key load: GN is key(32) KCV(8) "00000000" ESC "[H", IK is IKSN(20) key KCV(8) ESC "#J". The link
    ''' sends "A" to "F" as ":" to "?", which is undone first. A key whose check value does not match is
    ''' refused with "72".
    ''' </summary>
    Private Sub LoadKey(ByVal message As String)
        Dim data As Byte() = Encoding.GetEncoding(28591).GetBytes(message.Substring(0, message.Length - 3))
        For i As Integer = 0 To data.Length - 1
            If data(i) >= &H3A AndAlso data(i) <= &H3F Then data(i) += 7
        Next
        Dim isGN As Boolean = message.EndsWith("[H")
        Dim keyStart As Integer = If(isGN, 0, 20)
        Dim keyLength As Integer = If(isGN, 32, data.Length - 28)
        Dim key As Byte() = data.Skip(keyStart).Take(keyLength).ToArray()
        Dim ok As Boolean = keyLength > 0 AndAlso CheckValue(key).SequenceEqual(data.Skip(keyStart + keyLength).Take(8))
        If isGN Then
            gnLoaded = ok
        Else
            ikLoaded = ok
            If ok Then
                pinKey = key
                keySerialNumber = Hex(data.Take(10).ToArray())
            End If
        End If
        Record(If(isGN, "GN", "IK") & " key " & If(ok, "loaded", "refused"))
        Send(If(ok, ESC & "[0n", "72"))
    End Sub

    ''' <summary>The key check value: the first 8 bytes of a zero block encrypted (AES) with the key.</summary>
    Public Shared Function CheckValue(ByVal key As Byte()) As Byte()
        Return Encrypt(key, New Byte(15) {})
    End Function

    ''' <summary>The first 8 bytes of a 16-byte block encrypted (AES) with key.</summary>
    Private Shared Function Encrypt(ByVal key As Byte(), ByVal block As Byte()) As Byte()
        Using aes As Aes = Aes.Create()
            aes.Mode = CipherMode.ECB
            aes.Padding = PaddingMode.None
            aes.Key = key
            Return aes.CreateEncryptor().TransformFinalBlock(block, 0, 16).Take(8).ToArray()
        End Using
    End Function

    ''' <summary>Acts on one message from P2100.</summary>
    Protected Overrides Sub Handle(ByVal message As String)
        If message = ESC & "[0c" Then
            Dim attributes As String = If(NextAttributes, ESC & "[" & Identification)
            NextAttributes = Nothing
            Send(attributes)
        ElseIf message = ESC & "n" Then
            Record("keys deleted")
            gnLoaded = False
            ikLoaded = False
            Send(ESC & "[0n")
        ElseIf message = ESC & "I" Then
            Send(ESC & "[" & Identification.Split(";"c)(1) & ";GN" & If(gnLoaded, 1, 0) & ";IK" & If(ikLoaded, 1, 0))
        ElseIf message.EndsWith(ESC & "[H") OrElse message.EndsWith(ESC & "#J") Then
            LoadKey(message)
        ElseIf message = ESC & "e" Then
            Identification = Identification.Replace(";SW0", ";SW1")
            Record("PED unlocked")
            Send("1")
        ElseIf message.Length = 4 AndAlso message.EndsWith(ESC & "#Q") Then
            Record("beep " & message.Substring(0, 1))
        ElseIf message.EndsWith("01R") AndAlso message.LastIndexOf(ESC & "[") = message.Length - 7 Then
            Record(message.Substring(0, message.Length - 7))
            ' A text where input is expected interrupts the prompt.
            prompt = ""
        ElseIf message.EndsWith(ESC & "[2A") OrElse message.EndsWith(ESC & "[1A") Then
            Send(Hex(Encrypt(pinKey, Encoding.GetEncoding(28591).GetBytes(message.PadRight(16).Substring(0, 16)))))
        ElseIf message.Contains(ESC & "[5S") OrElse message.Contains(ESC & "[ES") OrElse message.Contains(ESC & "[2S") Then
            ShowScreens(message, "card")
        ElseIf message.EndsWith(ESC & "#P") Then
            ShowScreens(message, "key")
        ElseIf Regex.IsMatch(message, Regex.Escape(ESC) & "\[\d+p$") Then
            ShowScreens(message, "pin")
        Else
            Record("unknown: " & message.Replace(ESC, "<ESC>"))
        End If
    End Sub
End Class
