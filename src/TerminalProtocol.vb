' Drives a payment terminal through Eps48Driver. EPS42_Init creates the working folders and the
' log file, then starts the driver protocol. Each request builder formats a fixed-width message
' and passes it to EPS42_SendMessage, which stamps a rolling request digit, logs the message and
' polls the driver until it reports the data as sent. EPS42_WaitForResponses polls the driver
' until Stop_EPS42 is set, receives replies, sorts them by their leading characters and fills
' display text, state and receipts through ByRef arguments. Shared fields link the sending side to
' that loop, so EPS42_Init must succeed first.
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread

Public Class TerminalProtocol

#Region "Dims"
    ''' <summary>
    ''' Values reported through the EPS42State argument of EPS42_WaitForResponses; that loop also
    ''' reports -1, which is outside this enum, when the driver status is -1.
    ''' </summary>
    Enum EPS42_States As Integer
        IDLE_MODE = 0
        TRANSACTION_IN_PROGRESS = 1
        TRANSACTION_ABORTED = 2
        TRANSACTION_SUCCESSFUL = 3
        TERMINAL_NOT_READY = 4
        TRANSACTION_TIMEOUT = 5
    End Enum

    ''' <summary>
    ''' Set by EPS42_SendMessage just before the driver send; no shown code reads it.
    ''' </summary>
    Private Shared SendRequestTime As DateTime
    ''' <summary>
    ''' Set only when the driver confirms a send; the 62-second in-progress timeout in
    ''' EPS42_WaitForResponses is measured from this moment.
    ''' </summary>
    Private Shared LastDataSent As DateTime
    ''' <summary>
    ''' Single-digit request counter that ChangeReqNumber writes into outgoing messages; it cycles 0
    ''' to 9 and then wraps to 0.
    ''' </summary>
    Public Shared Auto_ReqNumber As Integer = 0
    ''' <summary>
    ''' Gates only the [SND] and [RCV] entries; [CMNT] and [ERR] entries are written regardless.
    ''' </summary>
    Public Shared SaveLogEnabled As Boolean = True

    ' Response flags
    Private Const RESPONSE_STATE As Integer = 1
    ''' <summary>
    ''' Each flag is a separate bit, so several can be OR-ed into ChangedResponse at once, e.g.
    ''' RESPONSE_DISPLAY Or RESPONSE_RECEIPT gives 6.
    ''' </summary>
    Private Const RESPONSE_DISPLAY As Integer = 2
    Private Const RESPONSE_RECEIPT As Integer = 4
    Private Const RESPONSE_MESSAGE As Integer = 8

    Private Shared LogPath As String = ""
    Private Shared LogfileName As String = ""
    Private Shared LogfileCreated As Boolean = False
    Private Shared ReceiptPath As String = ""
    Private Shared JournalPath As String = ""

    ''' <summary>
    ''' Holds the last message starting with "V00K" so that later receipt building can use it; every
    ''' new send clears it, so it never carries over between requests.
    ''' </summary>
    Private Shared v_dcc_msg As String = ""
    Private Shared v_msg As String = ""
    Private Shared FirstResponse As Boolean = True
    ''' <summary>
    ''' Progress marker set by EPS42_Init: -1 before opening the port, -2 before starting the
    ''' protocol, -4 before setting status, 1 when done, so after a failure it shows which step was
    ''' reached.
    ''' </summary>
    Private Shared EPS48_State As Short = -1
    ''' <summary>
    ''' While True, EPS42_WaitForResponses returns on its next pass. It starts True and only a fully
    ''' successful EPS42_Init clears it.
    ''' </summary>
    Private Shared Stop_EPS42 As Boolean = True
    ''' <summary>
    ''' Set by each send and consumed by the wait loop, which then blanks both receipt outputs once
    ''' so a new request never shows the previous receipts.
    ''' </summary>
    Private Shared ClearReceipts As Boolean = True
    ''' <summary>
    ''' Raised when the driver confirms a send; the wait loop reports it once as
    ''' TRANSACTION_IN_PROGRESS and then clears it.
    ''' </summary>
    Private Shared TrxInProgress As Boolean = False

    ''' <summary>
    ''' Reversal data handed out by EPS42_GetReversalData. DeleteTrxData clears these fields and the
    ''' payment senders set Reversal_Amount.
    ''' </summary>
    Public Shared Reversal_TerminalID As String = ""
    Public Shared Reversal_Date As String = ""
    Public Shared Reversal_Time As String = ""
    Public Shared Reversal_ReceiptNr As String = ""
    Public Shared Reversal_Amount As String = ""

    ''' <summary>
    ''' Card data handed out by EPS42_GetCardData; DeleteTrxData clears it before each new request.
    ''' </summary>
    Public Shared CardType_CardType As String = ""
    Public Shared CardType_Text As String = ""
    Public Shared Card_Signature As Integer = 0

#End Region

#Region "Private functions"
    ''' <summary>
    ''' Called at the start of nearly every request builder so data from an earlier transaction
    ''' cannot be read back after a new request. EPS42_RepeatLastResult does not call it.
    ''' </summary>
    Private Shared Sub DeleteTrxData()
        Reversal_TerminalID = ""
        Reversal_Date = ""
        Reversal_Time = ""
        Reversal_ReceiptNr = ""
        Reversal_Amount = ""
        CardType_CardType = ""
        CardType_Text = ""
        Card_Signature = 0
    End Sub

    ''' <summary>
    ''' Overwrites one character of the request with the current Auto_ReqNumber and advances the
    ''' counter. The position depends on the first character, and messages that are too short or
    ''' have another first character come back unchanged.
    ''' </summary>
    Private Shared Function ChangeReqNumber(ByVal msg As String) As String

        Dim command As String
        command = Mid(msg, 1, 1)

        ' Example: with Auto_ReqNumber at 9, an "A" message of 26 characters gets "9" at position
        ' 13 and the counter wraps to 0.
        If command = "A" OrElse command = "E" OrElse command = "G" Then                             ' Payment, DCC, Authorisation
            If msg.Length >= 13 Then
                ' A "Y" at position 4 leaves both the message and the counter untouched.
                If Mid(msg, 4, 1) <> "Y" Then           ' No increment for Y
                    Mid(msg, 13, 1) = CStr(Auto_ReqNumber)
                    Auto_ReqNumber += 1
                    If Auto_ReqNumber = 10 Then
                        Auto_ReqNumber = 0
                    End If
                End If
            End If

        ElseIf command = "F" Then
            ' For "F" messages the digit sits at position 6 and needs at least 6 characters.
            If msg.Length >= 6 Then
                Mid(msg, 6, 1) = CStr(Auto_ReqNumber)
                Auto_ReqNumber += 1
                If Auto_ReqNumber = 10 Then
                    Auto_ReqNumber = 0
                End If
            End If

        ElseIf command = "K" OrElse command = "R" Then
            ' For "K" and "R" messages the digit sits at position 8. EPS42_Refund, EPS42_Referral
            ' and EPS42_EndOfDay_Credit all pass through here.
            If msg.Length >= 8 Then
                Mid(msg, 8, 1) = CStr(Auto_ReqNumber)
                Auto_ReqNumber += 1
                If Auto_ReqNumber = 10 Then
                    Auto_ReqNumber = 0
                End If
            End If
        End If

        Return msg
    End Function

    ''' <summary>
    ''' Appends one line per call to the dated log file set by EPS42_Init. Before Init the name is
    ''' empty and nothing is written, and any file error is swallowed so logging can never abort a
    ''' request.
    ''' </summary>
    Private Shared Sub SaveLog(ByVal direction As String, ByVal datebuf As DateTime, ByVal msg As String)
        Dim logfile As StreamWriter
        ' Chr(37) is "%". Carriage returns inside a message are replaced with it so each message
        ' stays on a single log line.
        Dim cr_replacement As String = Chr(37)

        If LogfileName = "" Then
            Exit Sub
        End If

        Try
            ' The file is opened and closed on every call; no handle is held between writes.
            logfile = File.AppendText(LogfileName)
            msg = Replace(msg, vbCr, cr_replacement)
            logfile.WriteLine(direction & " " & Format(datebuf, "yyyy.MM.dd HH:mm:ss,fff  ") & "  " & msg)
            logfile.Close()

        Catch
        End Try
    End Sub

#End Region

#Region "EPS42 functions"
    ''' <summary>
    ''' Returns 0 on success or the driver's error code. The order matters: folders and log file
    ''' come first so that driver failures can be logged, and Stop_EPS42 is cleared only after every
    ''' driver step has succeeded.
    ''' </summary>
    Public Shared Function EPS42_Init(ByVal Port As Integer, ByVal Baudrate As Integer, ByVal path As String) As Integer
        Dim ret_val As Short
        Dim fifo As String

        ' Raised first so that a wait loop that is still running stops during re-initialisation
        ' and also after a failed init.
        Stop_EPS42 = True

        If Not Directory.Exists(path) Then
            Directory.CreateDirectory(path)
        End If

        ' The sub-folder names are joined with or without an extra backslash, so "C:\Pos" and
        ' "C:\Pos\" give the same paths.
        If Right(path, 1) = "\" Then
            JournalPath = path & "EJournal\"
            LogPath = path & "EPS42Log\"
            ReceiptPath = path & "Receipts\"
            fifo = path & "FIFO"
        Else
            JournalPath = path & "\EJournal\"
            LogPath = path & "\EPS42Log\"
            ReceiptPath = path & "\Receipts\"
            fifo = path & "\FIFO"
        End If
        ' Mono maps no backslashes in folder calls, so the separators follow the platform.
        JournalPath = JournalPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
        LogPath = LogPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
        ReceiptPath = ReceiptPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
        fifo = fifo.Replace("\"c, IO.Path.DirectorySeparatorChar)

        If Not Directory.Exists(JournalPath) Then
            Directory.CreateDirectory(JournalPath)
        End If

        If Not Directory.Exists(LogPath) Then
            Directory.CreateDirectory(LogPath)
        End If

        If Not Directory.Exists(ReceiptPath) Then
            Directory.CreateDirectory(ReceiptPath)
        End If

        If Not Directory.Exists(fifo) Then
            Directory.CreateDirectory(fifo)
        End If

        ' The date is fixed here, so the log keeps writing to the same file across midnight until
        ' the next Init. Journal files, by contrast, are named on every write.
        LogfileName = LogPath & "Messages_" & Format$(Now, "yyyy_MM_dd") & ".txt"
        LogfileCreated = True

        SaveLog("[CMNT]", Now, "EPS42 protocol started: COM" & Port & ", baud rate: " & Baudrate)

        EPS48_State = -1
        ' The FIFO folder path and its length are handed to the driver together.
        ret_val = Eps48Driver.EPS48_InitProtEx(CShort(Port), CShort(Baudrate), fifo, CShort(fifo.Length))
        If ret_val <> 0 Then
            SaveLog("[ERR]", Now, "Error while opening port: " & Eps48Driver.ErrorState(ret_val))
            Return ret_val
        End If

        EPS48_State = -2
        ret_val = Eps48Driver.EPS48_StartProt()
        If ret_val <> 0 Then
            SaveLog("[ERR]", Now, "Error while starting protocol: " & Eps48Driver.ErrorState(ret_val))
            Return ret_val
        End If

        ' The 50 ms pause comes before EPS48_SetStatus(1) is called; the return value of that call
        ' is not checked.
        EPS48_State = -4
        Sleep(50)
        Eps48Driver.EPS48_SetStatus(1)
        EPS48_State = 1
        Stop_EPS42 = False
        Return 0
    End Function

    ''' <summary>
    ''' Raises Stop_EPS42 so the wait loop exits on its next check, then stops the driver protocol
    ''' and returns the driver's result.
    ''' </summary>
    Public Shared Function EPS42_Close() As Integer
        Dim ret_val As Integer

        SaveLog("[CMNT]", Now, "EPS42 closed")

        Stop_EPS42 = True
        Sleep(50)
        ret_val = Eps48Driver.EPS48_StopProt()
        Return ret_val
    End Function

    ''' <summary>
    ''' Returns 0 once the driver reports the data as sent, -1 on a driver error, or the failing
    ''' send code. If neither status appears within about 5 seconds, it returns the last
    ''' EPS48_GetStatus result.
    ''' </summary>
    Public Shared Function EPS42_SendMessage(ByVal request As String) As Integer
        Dim ret_val As Short = 0
        Dim req As String = request

        ' Both the receipt reset and the clearing of the stored V00K message happen before the
        ' send, so the wait loop cannot attach old data to the reply.
        ClearReceipts = True
        v_dcc_msg = ""
        ' The request digit is inserted before logging, so the [SND] entry shows the exact bytes
        ' sent.
        req = ChangeReqNumber(req)

        If SaveLogEnabled = True Then
            SaveLog("[SND]", Now, req)
        End If

        SendRequestTime = Now
        ret_val = Eps48Driver.EPS48_Send(req, CShort(req.Length))
        If ret_val = 0 Then
            Dim EPS48_status As Short = 0
            Dim status As Short = 0
            ' The counter starts at 1 and grows by 80 for each poll. It passes 5000 after 63 polls
            ' (1 + 63 × 80 = 5041), about 5 seconds of 80 ms sleeps.
            Dim time As Integer = 1

            Do
                Sleep(80)
                ret_val = Eps48Driver.EPS48_GetStatus(status, EPS48_status)
                If EPS48_status = 0 Then ' Data sent
                    LastDataSent = Now
                    TrxInProgress = True
                    Return 0
                ElseIf EPS48_status = -1 Then ' error
                    Return -1
                ElseIf EPS48_status = 1 Then
                    ' Data ready to send
                End If
                time += 80
            Loop Until time > 5000

        Else
            Return ret_val
        End If
        Return ret_val
    End Function

    ''' <summary>
    ''' Returns -9 for zero or negative amounts without sending. Otherwise the amount is zero-padded
    ''' to 8 digits, e.g. 1250 becomes "00001250", and kept as Reversal_Amount.
    ''' </summary>
    Public Shared Function EPS42_SendPayment(ByVal amount As Integer) As Integer
        DeleteTrxData()
        If amount <= 0 Then
            Return -9
        Else
            Reversal_Amount = Right("00000000" & amount, 8)
            Return EPS42_SendMessage("A11U" & Reversal_Amount & "00001099000000")
        End If
    End Function

    ''' <summary>
    ''' Same as EPS42_SendPayment, but with a two-digit account number placed in the message after
    ''' "000".
    ''' </summary>
    Public Shared Function EPS42_SendPayment_MFKZ(ByVal amount As Integer, ByVal account As Integer) As Integer
        Dim accountstr As String
        DeleteTrxData()

        If amount <= 0 Then
            Return -9
        Else
            Reversal_Amount = Right("00000000" & amount, 8)
            ' Out-of-range accounts fall back to "01". Valid ones are zero-padded, e.g. 7 gives
            ' "07" and 42 gives "42".
            If account < 0 Or account > 99 Then
                accountstr = "01"
            Else
                accountstr = Right("00" & account, 2)
            End If
            Return EPS42_SendMessage("A11U" & Reversal_Amount & "000" & accountstr & "099000000")
        End If
    End Function

    ''' <summary>
    ''' Appends a caller-supplied reference after the standard payment message. Nothing returns -9,
    ''' and more than 102 characters returns -8, so the message is at most 26 + 102 = 128
    ''' characters.
    ''' </summary>
    Public Shared Function EPS42_SendPayment_RefNr(ByVal amount As Integer, ByVal a_handel As String) As Integer
        DeleteTrxData()
        If amount <= 0 Then
            Return -9
        ElseIf a_handel Is Nothing Then
            Return -9
        ElseIf a_handel.Length > 102 Then
            Return -8
        Else
            Reversal_Amount = Right("00000000" & amount, 8)
            Return EPS42_SendMessage("A11U" & Reversal_Amount & "00001099000000" & a_handel)
        End If

    End Function

    ''' <summary>
    ''' The fixed end-of-day messages still pass through ChangeReqNumber, so their request digit
    ''' varies from call to call.
    ''' </summary>
    Public Shared Function EPS42_EndOfDay_Credit() As Integer
        DeleteTrxData()
        Return EPS42_SendMessage("R0006010990000000000000")
    End Function
    Public Shared Function EPS42_EndOfDay_Debit() As Integer
        DeleteTrxData()
        Return EPS42_SendMessage("A1150000000000001099000000")
    End Function

    ''' <summary>
    ''' True only if every character is an ASCII digit 0 to 9. An empty string has no characters to
    ''' reject and returns True, which is why the length checks in EPS42_Reversal are also needed.
    ''' </summary>
    Private Shared Function CheckNumeric(ByVal buf As String) As Boolean
        Dim x As Integer
        Dim z As Integer
        Dim l As Integer

        l = buf.Length
        For x = 1 To l
            z = Asc(Mid(buf, x, 1))
            If z < Asc("0") Then
                Return False
            ElseIf z > Asc("9") Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Takes every field as text and checks all of them before anything is sent. The checks do not
    ''' stop early, so a later failure overwrites an earlier one: a wrong length (-8) together with
    ''' a non-digit (-9) returns -9.
    ''' </summary>
    Public Shared Function EPS42_Reversal(ByVal tid As String, ByVal trxDate As String, ByVal trxTime As String, ByVal receipt_nr As String, ByVal amount As String) As Integer
        Dim ret_val As Integer = 0

        DeleteTrxData()
        ' Required lengths: terminal ID 8, date 8, time 6, receipt number 6, amount 8.
        If tid.Length <> 8 Or trxDate.Length <> 8 Or trxTime.Length <> 6 Or receipt_nr.Length <> 6 Then
            ret_val = -8
        End If
        If amount.Length <> 8 Then
            ret_val = -8
        End If
        If CheckNumeric(tid) = False Or CheckNumeric(trxDate) = False Or CheckNumeric(trxTime) = False Or CheckNumeric(receipt_nr) = False Then
            ret_val = -9
        End If
        If CheckNumeric(amount) = False Then
            ret_val = -9
        End If

        ' The date must begin with "20", e.g. "20240131" passes and "19991231" returns -9.
        If Mid(trxDate, 1, 2) <> "20" Then
            ret_val = -9
        End If

        If ret_val <> 0 Then
            SaveLog("[ERR]", Now, "Error in request: " & Eps48Driver.ErrorState(ret_val))
            Return ret_val
        End If

        ' The receipt number is stored on Receipt before the send, so it is set even if the send
        ' then fails.
        Receipt.orig_receipt_nr = receipt_nr
        Return EPS42_SendMessage("A11S" & amount & "00001099000000" & tid & " " & trxDate & " " & trxTime & " " & receipt_nr)
    End Function

    ''' <summary>
    ''' Rejects non-positive amounts with -9 and logs the error; otherwise it sends a "K" message
    ''' with the amount padded to 8 digits.
    ''' </summary>
    Public Shared Function EPS42_Refund(ByVal amount As Integer) As Integer
        Dim ret_val As Integer = 0
        Dim amountstr As String

        DeleteTrxData()
        If amount <= 0 Then
            ret_val = -9
            SaveLog("[ERR]", Now, "Error in request: " & Eps48Driver.ErrorState(ret_val))
            Return ret_val
        Else
            amountstr = Right("00000000" & amount, 8)
            Return EPS42_SendMessage("K1106080" & amountstr & "00000000010000000")
        End If
    End Function

    ''' <summary>
    ''' Both failures are logged and returned before anything is sent: -9 for a non-positive amount
    ''' and -8 for an authorisation number that is not exactly 6 characters. The content of auth_num
    ''' is not checked for digits.
    ''' </summary>
    Public Shared Function EPS42_Referral(ByVal amount As Integer, ByVal auth_num As String) As Integer
        Dim ret_val As Integer = 0
        Dim amountstr As String

        DeleteTrxData()

        If amount <= 0 Then
            ret_val = -9
            SaveLog("[ERR]", Now, "Error in request: " & Eps48Driver.ErrorState(ret_val))
            Return ret_val
        End If
        If auth_num.Length <> 6 Then
            ret_val = -8
            SaveLog("[ERR]", Now, "Error in request: " & Eps48Driver.ErrorState(ret_val))
            Return ret_val
        End If
        amountstr = Right("00000000" & amount, 8)
        Return EPS42_SendMessage("K1106050" & amountstr & "0000000001" & auth_num & "0")
    End Function

    Public Shared Function EPS42_DCCExchangeRates() As Integer
        DeleteTrxData()
        Return EPS42_SendMessage("A11Q0000000060000099000000")
    End Function

    Public Shared Function EPS42_LoyaltyQuery() As Integer
        DeleteTrxData()
        Return EPS42_SendMessage("A11T00000000600010992100")
    End Function

    Public Shared Function EPS42_Loyalty_ReturnCard() As Integer
        DeleteTrxData()
        Return EPS42_SendMessage("A11T00000000000010993100")
    End Function

    ''' <summary>
    ''' Does not call DeleteTrxData, so card and reversal data from the last transaction remain
    ''' readable. Replies to this request start with "P" and have "W" at position 4.
    ''' </summary>
    Public Shared Function EPS42_RepeatLastResult() As Integer
        Return EPS42_SendMessage("A10W0000000000000099000000")
    End Function

    ''' <summary>
    ''' Writes up to three 33-character slices of a journal message to the current day's journal
    ''' file, each on a new line.
    ''' </summary>
    Private Shared Sub AddJournal(ByVal jmessage As String)
        Dim jfile As FileStream = Nothing
        Dim writer As StreamWriter = Nothing
        Dim filename As String
        Dim buf As String

        ' The slices cover positions 5–37, 39–71 and 73–105, so the characters at positions 38 and
        ' 72 are skipped. A 100-character message gives three lines and a 50-character one gives
        ' two.
        buf = vbNewLine & Mid(jmessage, 5, 33)
        If jmessage.Length > 38 Then
            buf = buf & vbNewLine & Mid(jmessage, 39, 33)
            If jmessage.Length > 72 Then
                buf = buf & vbNewLine & Mid(jmessage, 73, 33)
            End If
        End If

        ' The file name is built on every call, so journal entries roll over to a new file each
        ' day.
        filename = JournalPath & "Journal " & Format$(Now, "yyyy_MM_dd") & ".txt"
        Try
            jfile = New FileStream(filename, FileMode.Append)
            writer = New StreamWriter(jfile)
            writer.Write(buf)
            writer.Close()
            jfile.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Both files share a name stamped to the second and are opened in append mode, so two calls
    ''' within the same second add to the same files. An empty receipt produces no file, and write
    ''' errors are swallowed.
    ''' </summary>
    Private Shared Sub SaveReceipts(ByVal merchant_receipt As String, ByVal customer_receipt As String)
        Dim rfile As FileStream = Nothing
        Dim writer As StreamWriter = Nothing
        Dim filename As String
        Dim path As String

        path = ReceiptPath & "Receipt_" & Format$(Now, "yyyyMMdd_HHmmss")

        If customer_receipt <> "" Then
            Try
                filename = path & "_customer.txt"
                rfile = New FileStream(filename, FileMode.Append)
                writer = New StreamWriter(rfile)
                writer.Write(customer_receipt)
                writer.Close()
                rfile.Close()

            Catch
            End Try
        End If

        If merchant_receipt <> "" Then
            Try
                filename = path & "_merchant.txt"
                rfile = New FileStream(filename, FileMode.Append)
                writer = New StreamWriter(rfile)
                writer.Write(merchant_receipt)
                writer.Close()
                rfile.Close()

            Catch
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Replaces the seven characters [ \ ] { | } ~ with Ä Ö Ü ä ö ü ß, e.g. "Gr}~e" becomes
    ''' "Grüße". All terminal text shown on the display passes through here.
    ''' </summary>
    Public Shared Function Umlaute(ByVal buf As String) As String

        buf = buf.Replace("[", "Ä")
        buf = buf.Replace("\", "Ö")
        buf = buf.Replace("]", "Ü")
        buf = buf.Replace("{", "ä")
        buf = buf.Replace("|", "ö")
        buf = buf.Replace("}", "ü")
        buf = buf.Replace("~", "ß")

        Return buf
    End Function

    ''' <summary>
    ''' Each ByRef argument must be non-Nothing on entry (an empty string will do), otherwise -10 is
    ''' returned and nothing is copied. On success all five shared values are copied out and 0 is
    ''' returned.
    ''' </summary>
    Public Shared Function EPS42_GetReversalData(ByRef terminalID As String, ByRef TrxDate As String, ByRef TrxTime As String, ByRef ReceiptNr As String, ByRef Amount As String) As Integer
        If terminalID Is Nothing Then
            Return -10
        ElseIf TrxDate Is Nothing Then
            Return -10
        ElseIf TrxTime Is Nothing Then
            Return -10
        ElseIf ReceiptNr Is Nothing Then
            Return -10
        ElseIf Amount Is Nothing Then
            Return -10
        Else
            terminalID = Reversal_TerminalID
            TrxDate = Reversal_Date
            TrxTime = Reversal_Time
            ReceiptNr = Reversal_ReceiptNr
            Amount = Reversal_Amount
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Maps a card type code to a display name. Codes not listed fall back by their first letter,
    ''' e.g. "D15" gives "Debitkarte", "C09" gives "Kreditkarte", and "X01" or an empty code gives
    ''' "".
    ''' </summary>
    Private Shared Function GetCardDescription(ByVal CardType As String) As String

        Select Case CardType
            ' Credit Cards
            Case "C01" ' Mastercard 
                Return "Mastercard"
            Case "C02" ' Mastercard_Cirrus()
                Return "Mastercard"
            Case "C03" ' Visa_Credit()
                Return "Visa Credit"
            Case "C04" ' American Express
                Return "American Express"
            Case "C05" ' Diners
                Return "Diners Club"
            Case "C06" ' JCB
                Return "JCB"
            Case "C07" ' UnionPay
                Return "UnionPay"

            ' Debit cards
            Case "D01" ' Maestro / E - Commerce
                Return "Maestro"
            Case "D02" ' Maestro / E - Commerce
                Return "Maestro"
            Case "D03" ' Lokale Karte
                Return "Lokale Karte"
            Case "D04" ' Flottenkarte
                Return "Flottenkarte"
            Case "D05" ' Mastercard_Maestro()
                Return "Mastercard"
            Case "D06" ' BL Quick()
                Return "Quick"
            Case "D07" ' BL VPAY()
                Return "VPay"
            Case "D08" ' Visa Electron, BL Visa
                Return "Visa"
            Case "D09" ' BL American Express
                Return "American Express"
            Case "D10" ' BL Diners
                Return "Diners Club"
            Case "D11" ' BL JCB
                Return "JCB"
            Case "D12" ' BL UnionPay
                Return "UnionPay"

                ' Voucher
            Case "V01"  ' Voucher card
                Return "Gutscheinkarte"
            Case "V02"  ' Voucher card
                Return "Rabattkarte"

            Case "P01"  ' Punktekarte
                Return "Punktekarte"

            Case Else
                If Mid(CardType, 1, 1) = "D" Then
                    Return "Debitkarte"
                ElseIf Mid(CardType, 1, 1) = "C" Then
                    Return "Kreditkarte"
                Else
                    Return ""

                End If
        End Select
    End Function

    ''' <summary>
    ''' Like EPS42_GetReversalData, it returns -10 if any string argument is Nothing. Signature is
    ''' an Integer and is always copied.
    ''' </summary>
    Public Shared Function EPS42_GetCardData(ByRef CardType As String, ByRef CardDescription As String, ByRef CardText As String, ByRef Signature As Integer) As Integer
        If CardType Is Nothing Then
            Return -10
        ElseIf CardDescription Is Nothing Then
            Return -10
        ElseIf CardText Is Nothing Then
            Return -10
        Else
            CardType = CardType_CardType
            CardDescription = GetCardDescription(CardType_CardType)
            ' When the stored card text is empty, the description derived from the card type is
            ' reported instead.
            If CardType_Text = "" Then
                CardText = CardDescription
            Else
                CardText = CardType_Text
            End If
            Signature = Card_Signature
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs until Stop_EPS42 is set and polls the driver every 150 ms. ChangedResponse is only ever
    ''' OR-ed with flags and never cleared here, so the caller must reset it after reading. The
    ''' other ByRef arguments keep their values between passes and are only changed when something
    ''' changes.
    ''' </summary>
    Public Shared Sub EPS42_WaitForResponses(ByRef ChangedResponse As Integer, ByRef EPS48State As Short, ByRef EPS42State As Integer, ByRef display_text As String, ByRef customer_receipt As String, ByRef merchant_receipt As String, ByRef origresponse As String)
        Dim embedded_msg As String
        Dim msg As String
        Dim state As Short
        Dim time As DateTime
        Dim EPS48_status As Short = 0
        Dim realLen As Integer
        ' new_state is declared outside the loop, so it keeps the last computed state from one
        ' pass to the next. Branches that do not assign it leave EPS42State unchanged when it is
        ' compared below.
        Dim new_state As Integer

        ' The variable time is set only when a message arrives, so the 10-second return to idle
        ' counts from the last reply that was received.
        While True
            If Stop_EPS42 = True Then
                Exit Sub
            End If

            If ClearReceipts = True Then
                ClearReceipts = False
                merchant_receipt = ""
                customer_receipt = ""
            End If

            Sleep(150)
            ' blocks/returns without autoupdate (only if cmd send)
            Dim ret_val As Short = Eps48Driver.EPS48_GetStatus(state, EPS48_status)

            ' ret_val is the driver's connection result. State changes are reported by comparing
            ' it with the caller's last EPS48State.
            If ret_val <> EPS48State Then
                EPS48State = ret_val
                ChangedResponse = ChangedResponse Or RESPONSE_STATE
            End If

            ' Any result other than 1 is treated as not connected: the state becomes
            ' TERMINAL_NOT_READY and the one-shot in-progress flag is dropped.
            If ret_val <> 1 Then
                Dim notConnected As String = "Terminal nicht angeschlossen"
                If notConnected <> display_text Then
                    display_text = notConnected
                    ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                End If
                If TrxInProgress = True Then
                    TrxInProgress = False
                End If
                new_state = EPS42_States.TERMINAL_NOT_READY
                If new_state <> EPS42State Then
                    EPS42State = new_state
                    ChangedResponse = ChangedResponse Or RESPONSE_STATE
                End If
            Else
                ' TrxInProgress is a one-shot flag. It is reported once and then cleared, and
                ' new_state keeps the in-progress state on later passes.
                If TrxInProgress Then
                    new_state = EPS42_States.TRANSACTION_IN_PROGRESS
                    display_text = "Transaktion läuft..."
                    ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                    TrxInProgress = False
                Else
                    ' Idle is restored only when coming back from the not-connected text, so
                    ' returning from a finished transaction is left to the timeout block below.
                    If display_text = "Terminal nicht angeschlossen" Then
                        display_text = "Betriebsbereit"
                        ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                        new_state = EPS42_States.IDLE_MODE
                    End If
                End If

                If new_state <> EPS42State Then
                    EPS42State = new_state
                    ChangedResponse = ChangedResponse Or RESPONSE_STATE
                End If

                ' A positive state means a reply is waiting. The buffer is pre-filled to 1021
                ' characters for the driver and then cut to the length the driver returns.
                If state > 0 Then ' data ready
                    time = Now
                    msg = New String("0"c, 1021)
                    realLen = Eps48Driver.EPS48_Receive(msg, 1021)
                    msg = Mid(msg, 1, realLen)

                    If SaveLogEnabled = True Then SaveLog("[RCV]", Now, msg)

                    ' Order matters: prefixes starting with "V00" are tested before the
                    ' first-letter dispatch, and the three "V00X" prefixes are received but
                    ' ignored.
                    If Mid(msg, 1, 1) = "J" Then ' Journal
                        AddJournal(msg)
                    ElseIf Mid(msg, 1, 4) = "V00K" Then  ' DCC V_message
                        v_dcc_msg = msg
                    ElseIf Mid(msg, 1, 5) = "V00X2" Then  ' T-Systems fuer Display-Anmeldedaten
                    ElseIf Mid(msg, 1, 5) = "V00X4" Then  ' T-Systems fuer Display-Anmeldedaten
                    ElseIf Mid(msg, 1, 5) = "V00X8" Then  ' T-Systems fuer Display-Anmeldedaten
                    ElseIf Mid(msg, 1, 4) = "V00A" Then  ' V_Message for user instructions
                        ' If the display already contains "Bedienung", the text from that point on
                        ' is replaced, so repeated instructions overwrite each other. Otherwise
                        ' the block is appended after a blank line.
                        realLen = InStr(display_text, "Bedienung", vbBinaryCompare)
                        If realLen = 0 Then
                            display_text = display_text & vbNewLine & vbNewLine & "Bedienung durch Kunde:" & vbNewLine & Umlaute(Mid(msg, 6))
                        Else
                            display_text = Mid(display_text, 1, realLen - 1) & "Bedienung durch Kunde:" & vbNewLine & Umlaute(Mid(msg, 6))
                        End If

                        ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                    ElseIf Mid(msg, 1, 4) = "V00Q" Then  ' V_Message for DCC handling
                        ' The exchange-rate receipt is finished only when Receipt.DCC_AddReceipt
                        ' returns True; until then the reply changes nothing here.
                        If Receipt.DCC_AddReceipt(msg, merchant_receipt) = True Then
                            merchant_receipt = Receipt.DCC_CreateReceipt()
                            If merchant_receipt <> "" Then
                                SaveReceipts(merchant_receipt, "")
                            End If

                            time = Now
                            new_state = EPS42_States.TRANSACTION_SUCCESSFUL
                            display_text = "KURSABFRAGE" & vbNewLine & "ABGESCHLOSSEN"
                            If merchant_receipt = "" Then
                                ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                            Else
                                ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY Or RESPONSE_RECEIPT
                            End If
                        End If
                    Else
                        ' For "M" replies the display text comes from positions 131–146, and both
                        ' receipts are built from the same message with the stored V00K message.
                        If Mid(msg, 1, 1) = "M" Then  ' successful response
                            new_state = EPS42_States.TRANSACTION_SUCCESSFUL
                            origresponse = msg
                            display_text = "TRANSAKTION ERFOLGREICH" & vbNewLine & Umlaute(Mid(msg, 131, 16))

                            Receipt.ReceiptType = Receipt.ReceiptTypes.Haendler
                            Receipt.SetReceipt(msg, v_dcc_msg, merchant_receipt)

                            Receipt.ReceiptType = Receipt.ReceiptTypes.Kunde
                            Receipt.SetReceipt(msg, v_dcc_msg, customer_receipt)

                            SaveReceipts(merchant_receipt, customer_receipt)

                            ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY Or RESPONSE_RECEIPT
                        ElseIf Mid(msg, 1, 1) = "P" Then
                            ' A "P" reply with "Q" at position 4 is an intermediate step. It
                            ' builds a merchant receipt and shows a waiting text but leaves
                            ' new_state unchanged.
                            If Mid(msg, 4, 1) = "Q" Then  ' DCC exchangerates
                                display_text = "KURSABFRAGE" & vbNewLine & "Bitte warten"
                                Receipt.ReceiptType = Receipt.ReceiptTypes.Haendler
                                Receipt.SetReceipt(msg, v_dcc_msg, merchant_receipt)
                                ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                            Else  'P-Message
                                new_state = EPS42_States.TRANSACTION_SUCCESSFUL
                                origresponse = msg
                                ' For "W" replies, the result being repeated starts at position
                                ' 64. Its first letter chooses the negative or positive text, and
                                ' the offset of its text field differs per letter, as in the
                                ' direct handlers below.
                                If Mid(msg, 4, 1) = "W" Then                                    ' RepeatQuery()
                                    embedded_msg = Mid(msg, 64)
                                    Select Case Mid(embedded_msg, 1, 1)
                                        Case "N", "L", "S"
                                            Dim errtext As String
                                            If Mid(embedded_msg, 1, 1) = "N" Then
                                                errtext = Mid(embedded_msg, 5, 16)
                                            Else
                                                errtext = Mid(embedded_msg, 6, 16)
                                            End If
                                            If errtext <> "" Then
                                                display_text = "ERGEBNISABFRAGE:" & vbNewLine & "Letztes Ergebnis negativ!" & vbNewLine & "(" & Trim(Umlaute(errtext)) & ")"
                                            Else
                                                display_text = "ERGEBNISABFRAGE:" & vbNewLine & "Letztes Ergebnis negativ!"
                                            End If
                                        ' Each letter has its own offset: P uses 45–60, M 131–146,
                                        ' T 16–31 and U 8–27. Any other letter gives an empty text
                                        ' and only the generic positive line.
                                        Case Else
                                            Dim restext As String = ""
                                            If Mid(embedded_msg, 1, 1) = "P" Then
                                                restext = Mid(embedded_msg, 45, 16)                                       'P MESSAGE
                                            ElseIf Mid(embedded_msg, 1, 1) = "M" Then
                                                restext = Mid(embedded_msg, 131, 16)                                       'M MESSAGE
                                            ElseIf Mid(embedded_msg, 1, 1) = "T" Then
                                                restext = Mid(embedded_msg, 16, 16)                                       'T MESSAGE
                                            ElseIf Mid(embedded_msg, 1, 1) = "U" Then
                                                restext = Mid(embedded_msg, 8, 20)                                       'U MESSAGE
                                            End If
                                            If restext <> "" Then
                                                display_text = "ERGEBNISABFRAGE:" & vbNewLine & "Letztes Ergebnis positiv!" & vbNewLine & "(" & Trim(Umlaute(restext)) & ")"
                                            Else
                                                display_text = "ERGEBNISABFRAGE:" & vbNewLine & "Letztes Ergebnis positiv!"
                                            End If
                                    End Select
                                Else
                                    display_text = "TRANSAKTION ERFOLGREICH" & vbNewLine & Umlaute(Mid(msg, 45, 16))
                                End If

                                ' A "T" at position 4 produces no receipts. A "2" at position 4
                                ' gives a merchant receipt only, and the customer output is
                                ' cleared.
                                If Mid(msg, 4, 1) <> "T" Then
                                    Receipt.ReceiptType = Receipt.ReceiptTypes.Haendler
                                    Receipt.SetReceipt(msg, v_dcc_msg, merchant_receipt)
                                    If Mid(msg, 4, 1) <> "2" Then ' Kunden info
                                        Receipt.ReceiptType = Receipt.ReceiptTypes.Kunde
                                        Receipt.SetReceipt(msg, v_dcc_msg, customer_receipt)
                                    Else
                                        customer_receipt = ""
                                    End If
                                    SaveReceipts(merchant_receipt, customer_receipt)
                                    ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY Or RESPONSE_RECEIPT

                                Else 'P-Message and after command is T
                                    ' For "T" at position 4, origresponse is replaced by a
                                    ' 16-character field from position 64 only when positions
                                    ' 62–63 are "21" or "11". At least 79 characters (64 + 16 − 1)
                                    ' are needed for that; in every other case origresponse is
                                    ' cleared.
                                    If Mid(msg, 62, 2) = "30" Then
                                        origresponse = ""
                                    Else
                                        If msg.Length >= 79 AndAlso (Mid(msg, 62, 2) = "21" OrElse Mid(msg, 62, 2) = "11") Then
                                            origresponse = Mid(msg, 64, 16)
                                        Else
                                            origresponse = ""
                                        End If
                                    End If
                                    ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                                End If
                            End If

                        ElseIf Mid(msg, 1, 1) = "N" Then
                            new_state = EPS42_States.TRANSACTION_ABORTED
                            origresponse = msg
                            display_text = "TRANSAKTION FEHLERHAFT" & vbNewLine & Umlaute(Mid(msg, 5, 16))
                            ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                            merchant_receipt = ""
                            customer_receipt = ""

                        ElseIf Mid(msg, 1, 1) = "L" Then
                            new_state = EPS42_States.TRANSACTION_ABORTED
                            origresponse = msg
                            ' If position 22 is "1", the rest of the message from position 23 is
                            ' shown as the receipt number.
                            If Mid(msg, 22, 1) = "1" Then
                                display_text = "TRANSAKTION FEHLERHAFT" & vbNewLine & Umlaute(Mid(msg, 6, 16)) & vbNewLine & "Beleg-Nr.: " & Mid(msg, 23)
                            Else
                                display_text = "TRANSAKTION FEHLERHAFT" & vbNewLine & Umlaute(Mid(msg, 6, 16))
                            End If
                            ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                            merchant_receipt = ""
                            customer_receipt = ""

                        ElseIf Mid(msg, 1, 1) = "S" Then
                            new_state = EPS42_States.TRANSACTION_ABORTED
                            origresponse = msg
                            display_text = "TRANSAKTION FEHLERHAFT" & vbNewLine & Umlaute(Mid(msg, 6, 16))
                            ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                            merchant_receipt = ""
                            customer_receipt = ""

                        ElseIf Mid(msg, 1, 1) = "T" Then
                            new_state = EPS42_States.TRANSACTION_SUCCESSFUL
                            origresponse = msg
                            display_text = "TRANSAKTION ERFOLGREICH" & vbNewLine & Umlaute(Mid(msg, 16, 16))
                            customer_receipt = ""
                            Receipt.ReceiptType = Receipt.ReceiptTypes.Haendler
                            Receipt.SetReceipt(msg, v_msg, merchant_receipt)
                            SaveReceipts(merchant_receipt, customer_receipt)
                            ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY Or RESPONSE_RECEIPT

                        ElseIf Mid(msg, 1, 1) = "U" Then
                            new_state = EPS42_States.TRANSACTION_SUCCESSFUL
                            customer_receipt = ""
                            Receipt.ReceiptType = Receipt.ReceiptTypes.Haendler
                            Receipt.SetReceipt(msg, v_msg, merchant_receipt)
                            SaveReceipts(merchant_receipt, customer_receipt)
                            ChangedResponse = ChangedResponse Or RESPONSE_RECEIPT
                        End If
                        If new_state <> EPS42State Then
                            EPS42State = new_state
                            ChangedResponse = ChangedResponse Or RESPONSE_STATE
                        End If
                    End If
                End If

                ' A driver error sets state -1, which the block below treats like a finished
                ' transaction and returns to idle after 10 seconds.
                If EPS48_status = -1 Then ' ERROR
                    new_state = -1
                    If new_state <> EPS42State Then
                        EPS42State = new_state
                        ChangedResponse = ChangedResponse Or RESPONSE_STATE
                    End If
                End If

                ' Any finished state falls back to IDLE_MODE once more than 10 seconds have passed
                ' since the last reply. CInt rounds, so 10.6 s counts as 11 and triggers it.
                If EPS42State = EPS42_States.TRANSACTION_SUCCESSFUL OrElse
                    EPS42State = EPS42_States.TRANSACTION_ABORTED OrElse
                    EPS42State = EPS42_States.TRANSACTION_TIMEOUT OrElse EPS42State = -1 Then  ' General timeout

                    Dim timediff As TimeSpan = Now - time
                    Dim timeout_counter As Integer = CInt(timediff.TotalSeconds)

                    If timeout_counter > 10 Then
                        display_text = "BETRIEBSBEREIT"
                        new_state = EPS42_States.IDLE_MODE
                        If new_state <> EPS42State Then
                            EPS42State = new_state
                            ChangedResponse = ChangedResponse Or RESPONSE_STATE Or RESPONSE_DISPLAY
                        Else
                            ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                        End If
                    End If
                ElseIf EPS42State = EPS42_States.TRANSACTION_IN_PROGRESS Then
                    ' While a transaction is in progress, more than 62 seconds after the confirmed
                    ' send switch it to TRANSACTION_TIMEOUT. That state then falls under the
                    ' 10-second idle rule above.
                    Dim timediff As TimeSpan = Now - LastDataSent
                    Dim timeout_counter As Integer = CInt(timediff.TotalSeconds)

                    If timeout_counter > 62 Then
                        new_state = EPS42_States.TRANSACTION_TIMEOUT
                        display_text = "B-KASSE??"
                        ChangedResponse = ChangedResponse Or RESPONSE_DISPLAY
                    End If
                End If
                ' Final comparison, so a new_state set by the timeout checks is also reported in
                ' the same pass.
                If new_state <> EPS42State Then
                    EPS42State = new_state
                    ChangedResponse = ChangedResponse Or RESPONSE_STATE
                End If
            End If
        End While

    End Sub

#End Region

End Class
