' Wraps a card payment terminal on a serial port behind a COM class. The constructor unpacks the
' native pscom.dll that the Declare imports call into, and the Get/Set pairs keep their settings
' in the per-user VB settings store. FindTerminal and Connect probe ports by writing an escape
' query and looking for HFT in the reply, first under protocol 1 and then under protocol 0.
' GetTerminalSerial and Beep borrow a connection through CheckConnectedAndConnect and close it
' again only if they opened it. Every field declared here that is not a constant is Shared, so all
' instances see and change the same connection flags, receipt ID and transaction data.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Reflection

<Guid("41307671-3DFE-4c34-9005-E0D1645851A5"), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces(GetType(_P2100Events))>
Partial Public Class P2100
    Implements _P2100

#Region "Public Variables"
    ''' <summary>
    ''' These serial settings are passed to PS101ComSetupAndOpen on every open in FindTerminal and
    ''' Connect. DATA_BITS and PARITY are narrowed to Byte when passed.
    ''' </summary>
    Protected Const BAUD_RATE As Integer = 19200

    Protected Const PARITY As Integer = 2

    Protected Const DATA_BITS As Integer = 8

    ''' <summary>
    ''' These are result codes for the native calls. The methods below test only OK by name, and a
    ''' read counts as successful when it returns any positive count.
    ''' </summary>
    Protected Const READ_ERROR As Integer = -100 'Communication errors	 	 
    Protected Const WRITE_ERROR As Integer = -101
    Protected Const PORT_ERROR As Integer = -104
    Protected Const NO_DATA_RECEIVED As Integer = -107

    Protected Const OK As Integer = 1            ' Communication success	 	 

    ''' <summary>
    ''' The patterns use 24-hour hours (HH) and two-digit months (MM), with minutes (mm) as the last
    ''' field.
    ''' </summary>
    Protected Const DATE_TIME_FORMAT_STRING As String = "yyyy-MM-dd HH:mm"
    Protected Const DATE_FORMAT_STRING As String = "yyyy-MM-dd"
    Protected Const TIME_FORMAT_STRING As String = "HH:mm"

    Protected Const CHAR_CAPITAL_Å As Char = "]"
    Protected Const CHAR_CAPITAL_Ä As Char = "["
    Protected Const CHAR_CAPITAL_Ö As Char = "\"
    Protected Const CHAR_Å As Char = "}"
    Protected Const CHAR_Ä As Char = "{"
    Protected Const CHAR_Ö As Char = "|"
    Protected Const CHAR_EURO As Char = ChrW(127)
    ''' <summary>
    ''' The events are declared per instance, unlike the Shared fields, so a handler attaches to one
    ''' object only.
    ''' </summary>
    Public Event CardDrawnEvent As CardDrawnEventHandler

    Public Event PinEnteredEvent As PinEnteredEventHandler

    Public Event CardChoiceEvent As CardChoiceEventHandler

    Public Event AmountConfirmedEvent As AmountConfirmedEventHandler

    Public Event AuthorizeEvent As AuthorizeEventHandler

    Public Event AmountRequiredEvent As AmountRequiredEventHandler

    Public Event PersonnummerRequiredEvent As PersonnummerRequiredEventHandler

    Public Event PinKeyPressedEvent As PinKeyPressedEventHandler

#End Region

#Region "FUNCTION DECLARATIONS POSiTION"

    ''' <summary>
    ''' Makes the assembly's folder the current directory and writes the embedded pscom.dll there, a
    ''' folder Windows searches when the Declare imports first load the library. This must happen
    ''' before any PS101 call. If anything in the path lookup fails, the library is written by bare
    ''' file name instead, which places it in whatever directory is current.
    ''' </summary>
    Public Sub New()
        Try
            Dim fi As FileInfo
            ' CodeBase is a URI. Its local path turns "%20" back into a space and keeps the
            ' leading "/" of a Unix path, so FileInfo gets a usable local path.
            Dim codeBaseUri As Uri = New Uri(Assembly.GetExecutingAssembly.GetName.CodeBase)
            fi = New FileInfo(codeBaseUri.LocalPath)
            Directory.SetCurrentDirectory(fi.DirectoryName)
            ' The target path is the same folder made current on the previous line, so the library
            ' sits beside the assembly.
            ResourceExtractor.ExtractResourceToFile("Talnedor.Position.pscom.dll", fi.DirectoryName & "\" & PSCOM_FILENAME)
        Catch ex As Exception
            ResourceExtractor.ExtractResourceToFile("Talnedor.Position.pscom.dll", PSCOM_FILENAME)
        End Try

        ' THROW_EXCEPTION is Shared, so creating any new instance turns exceptions off again for
        ' every object already in use.
        THROW_EXCEPTION = False
    End Sub

    Public Function GetPorts() As String Implements _P2100.GetPorts
        Dim portNames As String() = System.IO.Ports.SerialPort.GetPortNames()
        Dim portsString As String = ""
        For Each s As String In portNames
            portsString = portsString & "," & s
        Next
        ' Each name gets a comma in front and the first character is then dropped. For example,
        ' COM1 and COM3 give ",COM1,COM3" and then "COM1,COM3". An empty port list leaves the
        ' string empty.
        If Len(portsString) > 0 Then
            portsString = Strings.Right(portsString, Len(portsString) - 1)
        End If
        Return portsString
    End Function

    Public Function GetPortsAsArray() As String() Implements _P2100.GetPortsAsArray
        Return System.IO.Ports.SerialPort.GetPortNames()
    End Function

    ''' <summary>
    ''' Every setting below goes through GetSetting/SaveSetting under one application name and the
    ''' Settings section, the same key that RegistryPath spells out. An unset ID reads back as "-1".
    ''' </summary>
    Public Function GetTellusPayID() As String Implements _P2100.GetTellusPayID
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "TellusPayID", "-1")
    End Function
    Public Sub SetTellusPayID(ByVal tellusPayID As String) Implements _P2100.SetTellusPayID
        SaveSetting("Talnedor POSiTION P2100", "Settings", "TellusPayID", tellusPayID)
    End Sub
    Public Function GetTerminalID() As String Implements _P2100.GetTerminalID
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "TerminalID", "-1")
    End Function
    Public Sub SetTerminalID(ByVal terminalID As String) Implements _P2100.SetTerminalID
        ' An ID longer than two characters that does not already start with 14 gets 14 in front
        ' and loses its last character. For example, 123456 is stored as 1412345. IDs of two
        ' characters or fewer, and those already starting with 14, are stored unchanged.
        If Left(terminalID, 2) <> "14" AndAlso terminalID.Length > 2 Then
            terminalID = "14" + Left(terminalID, terminalID.Length - 1)
        End If
        SaveSetting("Talnedor POSiTION P2100", "Settings", "TerminalID", terminalID)
    End Sub
    Public Function GetTerminalComPort() As Integer Implements _P2100.GetTerminalComPort
        Return GetTERM_PORT()
    End Function
    Public Sub SetTerminalComPort(ByVal newPort As Integer) Implements _P2100.SetTerminalComPort
        SetTERM_PORT(newPort)
    End Sub
    Public Function GetTerminalLanguage() As String Implements _P2100.GetTerminalLanguage
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "TerminalLanguage", "0")
    End Function
    Public Sub SetTerminalLanguage(ByVal index As Integer) Implements _P2100.SetTerminalLanguage
        ' A negative index is ignored and the stored value is kept. The value is saved as text,
        ' and GetTerminalLanguage returns it as a string, or "0" when unset.
        If index >= 0 Then
            SaveSetting("Talnedor POSiTION P2100", "Settings", "TerminalLanguage", index)
        End If
    End Sub
    Public Sub SetLogFilePath(ByVal FileName As String) Implements _P2100.SetLogFilePath
        ' An empty name stores the same default that GetLogFilePath returns when nothing is
        ' stored, so both paths agree.
        If FileName = String.Empty Then FileName = "C:\Talnedor.log"
        SaveSetting("Talnedor POSiTION P2100", "Settings", "LogFile", FileName)
    End Sub
    Public Function GetLogFilePath() As String Implements _P2100.GetLogFilePath
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "LogFile", "C:\Talnedor.log")
    End Function
    Public Sub SetHost(ByVal Host As String) Implements _P2100.SetHost
        ' An empty host is replaced by the same default that GetHost returns when nothing is
        ' stored.
        If Host = String.Empty Then Host = "secure.gateway.example"
        SaveSetting("Talnedor POSiTION P2100", "Settings", "Host", Host)
    End Sub
    Public Function GetHost() As String Implements _P2100.GetHost
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "Host", "secure.gateway.example")
    End Function
    Public Sub SetWebTimeout(ByVal timeoutMS As Integer) Implements _P2100.SetWebTimeout
        ' Any value under 1000, including zero and negatives, becomes the 30000 default, so a
        ' stored timeout written here is never below 1000.
        If timeoutMS < 1000 Then timeoutMS = WebResponseTimeout
        SaveSetting("Talnedor POSiTION P2100", "Settings", "WebTimeout", timeoutMS)
    End Sub
    Public Function GetWebTimeout() As Integer Implements _P2100.GetWebTimeout
        ' The stored text is converted back to Integer on return. WebResponseTimeout is used when
        ' nothing has been stored.
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "WebTimeout", WebResponseTimeout)
    End Function
    Public Function GetSecurityLevelKey() As String Implements _P2100.GetSecurityLevelKey
        ' An unset key reads back as empty, which makes CheckSecurityLevel return False.
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "SecurityLevelKey", "")
    End Function
    Public Sub SetSecurityLevelKey(ByVal SecurityLevelKey As String) Implements _P2100.SetSecurityLevelKey
        SaveSetting("Talnedor POSiTION P2100", "Settings", "SecurityLevelKey", SecurityLevelKey)
    End Sub

    Public Function GetVersion() As String Implements _P2100.GetVersion
        ' The result is the assembly version, a comma, then the fixed tag SWE.
        Dim VersionName As String = "SWE"
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString() & "," & VersionName
    End Function

    Public Function GetLocationOnDisk() As String Implements _P2100.GetLocationOnDisk
        Dim locationOnDisk As String
        Try
            ' Returns the CodeBase URI as it stands, not the local path that the constructor
            ' derives from it. A failure comes back as text starting with "ERROR: " instead of
            ' being thrown.
            locationOnDisk = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
        Catch ex As Exception
            locationOnDisk = "ERROR: " + ex.Message
        End Try
        Return locationOnDisk
    End Function

#Region "read and write"

    ''' <summary>
    ''' Returns True only when both the stored key and the stored ID are non-empty and the key
    ''' equals the trimmed Base64 SHA-1 of the text built below. Every other case returns False.
    ''' </summary>
    Private Function CheckSecurityLevel(ByVal Level As String) As Boolean
        Dim SAF As String = GetSecurityLevelKey()
        If SAF <> String.Empty Then
            Dim AppId As String = GetTellusPayID()
            If AppId <> String.Empty Then
                Dim SHA1 As Security.Cryptography.SHA1 = Security.Cryptography.SHA1.Create()
                ' The hash input is ID, level, ID, then the fixed suffix, e.g. ID "123" and
                ' level "2" give "1232123TALNEDOR".
                Dim Text As String = AppId & Level & AppId & "TALNEDOR"
                ' Encoding.Default turns the text into bytes, and Text.Length is passed as the
                ' byte count to hash.
                Dim bytes As Byte() = SHA1.ComputeHash(System.Text.Encoding.Default.GetBytes(Text), 0, Text.Length)
                Dim str As String = ""
                For Each b As Byte In bytes
                    If b < 16 Then str &= 0
                    str &= Convert.ToString(b, 16).ToUpper
                Next
                ' A SHA-1 hash is 20 bytes, which Base64 writes as 28 characters ending in one "="
                ' pad. The next line drops that last character, so a matching stored key is the 27
                ' characters before it.
                str = Convert.ToBase64String(bytes)
                str = Left(str, str.Length - 1)
                If str = SAF Then Return True
            End If
        End If

        Return False
    End Function

#End Region

#Region "Receipt"
    ''' <summary>
    ''' Cont_ID is Shared, so a receipt ID set through one instance is what every instance returns.
    ''' </summary>
    Public Sub SetReceiptID(ByVal ID As String) Implements _P2100.SetReceiptID
        Cont_ID = ID
    End Sub

    Public Function GetReceiptID() As String Implements _P2100.GetReceiptID
        Return Cont_ID
    End Function
#End Region

    ''' <summary>
    ''' Probes every serial port, last listed first, and returns the zero-based number of the first
    ''' port whose reply contains HFT, or -1. All ports are tried with protocol 1 before any is
    ''' tried with protocol 0. A connection open on entry is closed first and is not reopened when
    ''' nothing answers. On success the port stays open if stayConnected is True or a connection was
    ''' open on entry; otherwise it is closed before returning.
    ''' </summary>
    Public Function FindTerminal(ByVal stayConnected As Boolean) As Integer Implements _P2100.FindTerminal
        Dim TerminalString, TerminalOutString As String
        Dim i As Integer
        Dim foundPort As Integer = -1
        ' This is a pre-filled receive buffer. Its length is passed as the capacity, and a
        ' positive read result says how many leading characters now hold the reply.
        TerminalString = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
        Dim ports As String()
        Dim wasConnected As Boolean
        If IsConnected() Then
            wasConnected = True
            Disconnect()
        End If
        ' The same query, ESC followed by [0c, is sent in every probe of both passes.
        TerminalOutString = Chr(27) & "[0c"
        ports = GetPortsAsArray()
        If ports.Length = 0 Then
            ' With THROW_EXCEPTION off, as the constructor leaves it, an empty port list simply
            ' returns -1.
            If THROW_EXCEPTION Then
                Throw New Exception("No COM-ports available!")
            End If
            Return foundPort
        End If

        Dim Return_Val, portNbr As Integer
        Dim portName As String

        'Try XML protocol first
        If ports.Length = 1 Then
            portName = ports(0)
            ' Only the number at the end of the name is read and made zero-based, e.g. "COM3"
            ' gives 2 and "COM10" gives 9.
            portNbr = CInt(Val(RegularExpressions.Regex.Match(portName, "\d+$").Value) - 1)
            ' A port name with no trailing digits gives Val("") = 0, so the port number becomes
            ' -1, and that value goes to the open call unchecked. The protocol call's result is
            ' overwritten without being tested.
            Return_Val = PS101SetProtocol(1)
            Return_Val = PS101ComSetupAndOpen(portNbr, BAUD_RATE, DATA_BITS, PARITY, 0)
            If Return_Val = OK Then
                Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))
                If Return_Val = OK Then
                    Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 200)
                    If Return_Val > 0 Then
                        ' Left keeps only the characters actually read, so the ';' filler never
                        ' reaches StripNulAndEsc. A reply that also contains HFT507 sets isK1200,
                        ' which nothing here clears.
                        Dim Return_Val_Str As String = StripNulAndEsc(Left(TerminalString, Return_Val))
                        If InStr(Return_Val_Str, "HFT") > 0 Then
                            foundPort = portNbr
                            If InStr(Return_Val_Str, "HFT507") > 0 Then
                                isK1200 = True
                            End If
                            Call SetTERM_PORT(-1)
                            ' Not and And are evaluated fully here. The port is closed only when
                            ' both stayConnected and wasConnected are False.
                            If Not stayConnected And Not wasConnected Then
                                Return_Val = PS101ComClose()
                            End If
                            Return foundPort
                        End If
                        foundPort = -1
                    Else
                        foundPort = -1
                    End If
                End If
                ' This is reached when the write or read failed or the reply lacked HFT. The port
                ' is closed before the next attempt so the next open starts clean.
                Return_Val = PS101ComClose()
            End If
        Else
            ' Ports are tried from the end of the list. For example, if COM1 and COM3 both answer,
            ' COM3 is found first and 2 is returned.
            For i = ports.Length - 1 To 0 Step -1
                portName = ports(i)
                portNbr = CInt(Val(RegularExpressions.Regex.Match(portName, "\d+$").Value) - 1)
                Return_Val = PS101SetProtocol(1)
                Return_Val = PS101ComSetupAndOpen(portNbr, BAUD_RATE, DATA_BITS, PARITY, 0)
                If Return_Val = OK Then
                    Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))
                    If Return_Val = OK Then
                        Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 200)
                        If Return_Val > 0 Then
                            Dim Return_Val_Str As String = StripNulAndEsc(Left(TerminalString, Return_Val))
                            If InStr(Return_Val_Str, "HFT") > 0 Then
                                foundPort = portNbr
                                If InStr(Return_Val_Str, "HFT507") > 0 Then
                                    isK1200 = True
                                End If
                                Call SetTERM_PORT(-1)
                                If Not stayConnected And Not wasConnected Then
                                    Return_Val = PS101ComClose()
                                End If
                                Return foundPort
                            End If
                            foundPort = -1
                        Else
                            foundPort = -1
                        End If
                    End If
                    Return_Val = PS101ComClose()
                End If
            Next
        End If

        'Then try STX-ASCII
        If ports.Length = 1 Then
            ' The second pass repeats the same probe under protocol 0 and is reached only when no
            ' port answered under protocol 1.
            portName = ports(0)
            portNbr = CInt(Val(RegularExpressions.Regex.Match(portName, "\d+$").Value) - 1)
            Return_Val = PS101SetProtocol(0)
            Return_Val = PS101ComSetupAndOpen(portNbr, BAUD_RATE, DATA_BITS, PARITY, 0)
            If Return_Val = OK Then
                Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))
                If Return_Val = OK Then
                    Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 200)
                    If Return_Val > 0 Then
                        Dim Return_Val_Str As String = StripNulAndEsc(Left(TerminalString, Return_Val))
                        If InStr(Return_Val_Str, "HFT") > 0 Then
                            foundPort = portNbr
                            If InStr(Return_Val_Str, "HFT507") > 0 Then
                                isK1200 = True
                            End If
                            Call SetTERM_PORT(-1)
                            If Not stayConnected And Not wasConnected Then
                                Return_Val = PS101ComClose()
                            End If
                            Return foundPort
                        End If
                        foundPort = -1
                    Else
                        foundPort = -1
                    End If
                End If
                Return_Val = PS101ComClose()
            End If
        Else
            For i = ports.Length - 1 To 0 Step -1
                portName = ports(i)
                portNbr = CInt(Val(RegularExpressions.Regex.Match(portName, "\d+$").Value) - 1)
                Return_Val = PS101SetProtocol(0)
                Return_Val = PS101ComSetupAndOpen(portNbr, BAUD_RATE, DATA_BITS, PARITY, 0)
                If Return_Val = OK Then
                    Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))
                    If Return_Val = OK Then
                        Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 200)
                        If Return_Val > 0 Then
                            Dim Return_Val_Str As String = StripNulAndEsc(Left(TerminalString, Return_Val))
                            If InStr(Return_Val_Str, "HFT") > 0 Then
                                foundPort = portNbr
                                If InStr(Return_Val_Str, "HFT507") > 0 Then
                                    isK1200 = True
                                End If
                                Call SetTERM_PORT(-1)
                                If Not stayConnected And Not wasConnected Then
                                    Return_Val = PS101ComClose()
                                End If
                                Return foundPort
                            End If
                            foundPort = -1
                        Else
                            foundPort = -1
                        End If
                    End If
                    Return_Val = PS101ComClose()
                End If
            Next
        End If

        ' Returns -1 when no port replied with HFT under either protocol.
        Return foundPort
    End Function

#End Region

#Region "FUNCTION DECLARATIONS POSiTION"

#Region "Public Variables"
    'Declare General Values to Classmodul


    Protected Shared isK1200 As Boolean = False
    'PIN handling
    Protected Shared PIN_MAC As String = ""

    Protected Const TransactionStatusDefault As Integer = 0
    ''' <summary>
    ''' This value is both the default and the substitute for too-small values in the web timeout
    ''' setters and getters above.
    ''' </summary>
    Protected Const WebResponseTimeout As Integer = 30000
    Protected Const SleepTime As Integer = 70
    ''' <summary>
    ''' This is the same key that GetSetting and SaveSetting use under HKEY_CURRENT_USER for the
    ''' application and section names above.
    ''' </summary>
    Protected Const RegistryPath As String = "\Software\VB and VBA Program Settings\Talnedor POSiTION P2100\Settings"
    Protected Const DisplayTextFormatError As String = "DisplayFormatErr"
    ''' <summary>
    ''' The constructor extracts the embedded library to this file name, which matches the Lib name
    ''' in the Declare imports.
    ''' </summary>
    Protected Const PSCOM_FILENAME As String = "pscom.dll"

    Protected Shared TransactionStatus As Integer = TransactionStatusDefault

    Protected Shared CCTimerRunning As Boolean = False
    Protected Shared PINTimerRunning As Boolean = False

    Protected Shared Cont As Object
    Protected Shared Tim As Integer
    Protected Shared Cont_Type As String
    Protected Shared Cont_Amount As String
    Protected Shared Cont_CashbackAmount As String

    Protected Shared Cont_Moms As String
    Protected Shared Cont_AmountX As String
    Protected Shared Cont_Curr As String
    Protected Shared Cont_ID As String
    Protected Shared TermActive As Boolean
    Protected Shared PersNo As String
    Protected Shared Return_Password As String
    Protected Shared PIN As Boolean
    Protected Shared PAN As String
    Protected Shared TRACK3 As String
    Protected Shared PROCESS_CODE As String
    Protected Shared DIRECT_CAPTURE As Boolean
    Protected Shared PINKEY As String = ""
    Protected Shared PINBLOCK As String = ""
    Protected Shared PINSTR As String = ""
    Protected Shared RawPinData As String

    ''' <summary>
    ''' Every constructor call sets this to False. FindTerminal throws on an empty port list only
    ''' when it is True.
    ''' </summary>
    Protected Shared THROW_EXCEPTION As Boolean 'Should an error throw an exception?
    Protected Shared TransactionActive As Boolean

    Protected Shared CCTimer As Thread
    Protected Shared PINTimer As Thread
    Protected Shared TransactionHandlerThread As Thread
    Protected Shared AMTtimer As Thread
    Protected Shared AMTtimerRunning As Boolean
    Protected Shared FSBtimer As Thread
    Protected Shared FSBtimerRunning As Boolean
    Protected Shared AmountThread As Thread
    Protected Shared AmountThreadRunning As Boolean
    Protected Shared PersNoThread As Thread
    Protected Shared PersNoThreadRunning As Boolean

    Protected Shared NetError As Integer
    Friend Shared LatestResponseCode As String
    Friend Shared LatestAuthNumber As String
    Friend Shared LatestReceiptData As String

    Protected Shared ManagedTransaction As Boolean
    Protected Shared BankAxeptCard As Boolean
    Protected Shared DoubleDUKPT As Boolean

#End Region

#Region "PS101 DLL Imports"
    ''' <summary>
    ''' Each import is resolved from pscom.dll on first call, so the constructor's extraction must
    ''' already have happened. Strings go out as ANSI, the Declare default. Read calls get a
    ''' pre-filled string and its length as the buffer size, and callers take the reply from that
    ''' string using the returned count as its length.
    ''' </summary>
    Friend Declare Function PS101ComOpen Lib "pscom.dll" (ByVal iPort As Integer) As Integer
    Friend Declare Function PS101ComClose Lib "pscom.dll" () As Integer
    Friend Declare Function PS101ComSetupAndOpen Lib "pscom.dll" (ByVal iPort As Integer, ByVal dwBaudRate As Integer, ByVal bByteSize As Byte, ByVal bParityType As Byte, ByVal bEtxInLrc As Byte) As Integer
    Friend Declare Function PS101SetProtocol Lib "pscom.dll" (ByVal iProtocol As Integer) As Integer
    Friend Declare Function PS101GetVersion Lib "pscom.dll" () As Integer
    Friend Declare Function PS101WriteString Lib "pscom.dll" (ByVal lpOutBuffer As String, ByVal dwOutBufferSize As Integer) As Integer
    Friend Declare Function PS101ReadString Lib "pscom.dll" (ByVal lpInBuffer As String, ByVal lpInBufferSize As Integer, ByVal dwWaitTime As Integer) As Integer
    Friend Declare Function PS101WriteReadString Lib "pscom.dll" (ByVal lpOutBuffer As String, ByVal dwOutBufferSize As Integer, ByVal lpInBuffer As String, ByVal lpInBufferSize As Integer, ByVal dwWaitTime As Integer) As Integer
    Friend Declare Function PS101ClearInBuffer Lib "pscom.dll" () As Integer
    Friend Declare Function PS101IsComOpen Lib "pscom.dll" () As Integer

#End Region

#Region "Connect/Disconnect"

    Public Function IsConnected() As Boolean Implements _P2100.IsConnected
        ' The native result is an Integer. Zero converts to False and any other value to True.
        Return PS101IsComOpen()
    End Function

    ' METHOD: Open port for comanication without any expectance of control from terminal. 
    '      - Open Port
    '      - Check Communication protocol
    '      - Set Port accordingly  	
    ' RETURN PARAM: -1 := Error Opening Com Port
    '                Else return OK when the terminal answers.
    Public Function Connect(ByVal portNbr As Integer) As Integer Implements _P2100.Connect
        ' The results are: OK when either protocol gets a reply containing HFT; -1 when a port
        ' opened but no such reply came; the open call's own code when the second open fails; and
        ' 0, the untouched default, when already connected or portNbr is negative.
        Dim Return_Val As Integer
        Dim TerminalOutString As String
        Dim TerminalString As String

        If Not IsConnected() And portNbr > -1 Then
            Return_Val = PS101SetProtocol(1) ' XML protocol
            Return_Val = PS101ComSetupAndOpen(portNbr, BAUD_RATE, DATA_BITS, PARITY, 0)

            TerminalString = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
            TerminalOutString = Chr(27) & "[0c"
            If Return_Val = OK Then ' If Port opend
                Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))
                If Return_Val = OK Then ' If write succeeds
                    Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 200)

                    If Return_Val > 0 Then ' If read succeeds
                        Dim Return_Val_Str As String = StripNulAndEsc(Left(TerminalString, Return_Val))


                        ' HFT507 itself contains HFT, so setting the flag first does not stop the
                        ' next test from succeeding.
                        If InStr(Return_Val_Str, "HFT507") > 0 Then
                            isK1200 = True
                        End If

                        If InStr(Return_Val_Str, "HFT") > 0 Then
                            Call SetTERM_PORT(-1)
                            Return OK
                        End If
                    End If
                End If

                Return_Val = PS101ComClose()
                Return_Val = -1
            End If

            ' Return_Val is never OK on reaching this test, because the OK cases returned above,
            ' so protocol 0 is always tried once protocol 1 has failed.
            If Return_Val <> OK Then 'If not connected in XML-elaf, try STX-ASCII
                Return_Val = PS101SetProtocol(0)
                Return_Val = PS101ComSetupAndOpen(portNbr, BAUD_RATE, DATA_BITS, PARITY, 0)

                If Return_Val = OK Then ' If Port opend
                    Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))
                    If Return_Val = OK Then ' If write succeeds
                        Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 200)

                        If Return_Val > 0 Then ' If read succeeds
                            Dim Return_Val_Str As String = StripNulAndEsc(Left(TerminalString, Return_Val))

                            If InStr(Return_Val_Str, "HFT507") > 0 Then
                                isK1200 = True
                            End If

                            If InStr(Return_Val_Str, "HFT") > 0 Then
                                Call SetTERM_PORT(-1)
                                Return OK
                            End If
                        End If
                    End If

                    Return_Val = PS101ComClose()
                    Return_Val = -1
                End If
            End If
        Else
            'Illegal port to connect to 
            'or already connected 
        End If

        Return Return_Val
    End Function

    'Public, Connect with No args. Open as used (Xml or ascii)
    Public Function Connect() As Integer Implements _P2100.Connect
        ' This overload leaves port choice to CheckConnectedAndConnect. GetTerminalSerial and Beep
        ' treat its result 2 as meaning a connection was already open.
        Return CheckConnectedAndConnect()
    End Function

    ''' <summary>
    ''' Returns OK whether or not a port was open.
    ''' </summary>
    Public Function Disconnect() As Integer Implements _P2100.Disconnect
        If IsConnected() Then
            Call PS101ComClose()
        End If

        Return OK
    End Function


#End Region

#Region "Commands"

    ''' <summary>
    ''' Sends the same query as FindTerminal and returns part of the reply: the third ';'-separated
    ''' field minus its first two characters. For example, a reply "a;b;XY1234;c" gives "1234". A
    ''' failed connection returns its negative code as text, such as "-104".
    ''' </summary>
    Public Function GetTerminalSerial() As String Implements _P2100.GetTerminalSerial
        Dim cmdValue As String = ""

        Dim Return_Val As Integer
        Dim wasConnectedAtStart As Boolean = False
        Dim TerminalString As String = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
        Return_Val = CheckConnectedAndConnect()

        If Return_Val < 0 Then ' If connection fails
            Return Return_Val
        ElseIf Return_Val = 2 Then
            wasConnectedAtStart = True
        End If

        Dim TerminalOutString As String
        TerminalOutString = Chr(27) & "[0c"
        Return_Val = PS101WriteString(TerminalOutString, Len(TerminalOutString))

        If Return_Val = OK Then
            ' This read waits 3 * 600, i.e. 1800, instead of the 200 used by the probes.
            Return_Val = PS101ReadString(TerminalString, Len(TerminalString), 3 * 600)

            If Return_Val > 0 Then ' If read succeeds
                TerminalString = Left(TerminalString, Return_Val)
                ' Left has already removed the ';' filler, so it cannot add empty fields to the
                ' split. A reply with fewer than three fields leaves cmdValue empty.
                Dim TerminalCollection As String() = Strings.Split(TerminalString, ";")
                If TerminalCollection.Length > 2 Then cmdValue = TerminalCollection(2)
            End If
        Else
            ' Mid("42", 3) is empty, so a failed write also ends with an empty string being
            ' returned.
            cmdValue = "42" 'just something random
        End If
        ' A connection made inside this call is closed again; one that was open when the call
        ' started is left open.
        If Not wasConnectedAtStart Then
            Call Disconnect()
        End If
        ' Drops the first two characters of the chosen field; a shorter field gives "".
        Return Mid(cmdValue, 3)
    End Function

    ''' <summary>
    ''' Clamps the duration to one digit from 0 to 9 and sends it followed by ESC #Q. For example, 4
    ''' sends "4", 12 sends "9" and -3 sends "0". Returns the write result, or the negative
    ''' connection result without writing anything.
    ''' </summary>
    Public Function Beep(ByVal time100ms As Integer) As Integer Implements _P2100.Beep

        Dim cmd As String
        Dim wasConnectedAtStart As Boolean = False
        Dim Return_Val As Integer = -1

        'check port and connect
        Return_Val = CheckConnectedAndConnect()
        If Return_Val < 0 Then ' If connection fails
            Return Return_Val
        ElseIf Return_Val = 2 Then
            wasConnectedAtStart = True
        End If

        'check input param 
        If time100ms < 0 Then
            time100ms = 0
        End If

        ' After the clamp above, time100ms is at least 0, so this branch is taken on every call
        ' that gets this far.
        If time100ms >= 0 Then ' All legal values    
            Select Case time100ms
                Case 0
                    cmd = "0"
                Case 1
                    cmd = "1"
                Case 2
                    cmd = "2"
                Case 3
                    cmd = "3"
                Case 4
                    cmd = "4"
                Case 5
                    cmd = "5"
                Case 6
                    cmd = "6"
                Case 7
                    cmd = "7"
                Case 8
                    cmd = "8"
                Case Else
                    cmd = "9"
            End Select
            cmd = cmd & Chr(27) & "#Q"

            Return_Val = PS101WriteString(cmd, Strings.Len(cmd))
        End If

        ' Only a connection that CheckConnectedAndConnect opened during this call is closed here;
        ' an existing one stays open for the caller.
        If Not wasConnectedAtStart Then
            Call Disconnect()
        End If

        Return Return_Val
    End Function

#End Region

#End Region


End Class
