''' <summary>
''' Turns fixed-position terminal messages into 33-character text receipts in either the Haendler or
''' the Kunde layout, selected by ReceiptType. SetReceipt stores its inputs and calls ShowReceipt,
''' which branches on the first character of the message (M, P, T or U) and on its status character.
''' It writes the result to new_receipt and to the ByRef argument, and copies selected fields into
''' TerminalProtocol. Credit end-of-day text builds up across a T001 record and following U records
''' in module fields, and is released only once the expected record arrives. Exchange-rate printouts
''' use three steps: a P/Q message builds the header, DCC_AddReceipt collects header and rate
''' records, and DCC_CreateReceipt formats everything stored.
''' </summary>
Module Receipt
    ''' <summary>
    ''' Kunde has no explicit value, so it follows Haendler as 1. ShowReceipt checks this choice on
    ''' almost every branch, and the two copies of one message differ in lines, amounts and
    ''' signature handling.
    ''' </summary>
    Public Enum ReceiptTypes
        Haendler = 0
        Kunde
    End Enum

    ''' <summary>
    ''' This field is read by ShowReceipt, not passed to it, so it must be set before SetReceipt is
    ''' called for each copy.
    ''' </summary>
    Public ReceiptType As ReceiptTypes = ReceiptTypes.Haendler
    ''' <summary>
    ''' These hold the inputs of the most recent SetReceipt call. ShowReceipt receives them as
    ''' arguments and does not read these fields.
    ''' </summary>
    Public ReceiptMessage As String = ""
    Public DCC_V As String = ""

    ''' <summary>
    ''' ShowReceipt clears this at the start of every call. It stays empty for messages that produce
    ''' no printout, for example a P status Q message or a U record that is not the last one.
    ''' </summary>
    Public new_receipt As String = ""

    ''' <summary>
    ''' This is set to True when a P/Q message on the Haendler copy builds the exchange-rate header.
    ''' </summary>
    Dim dcc_ka As Boolean = False
    ''' <summary>
    ''' These per-header arrays are indexed by the header number from DCC_AddReceipt. That number is
    ''' limited to 0..10 by the bound of dccka_anzahl_kurse, even though this array is larger.
    ''' </summary>
    Dim dccka_brandname(20) As String
    Dim dccka_kursdatum(10) As String
    Dim dccka_kursbankname(10) As String
    Dim dccka_markuprate(10) As String
    Dim dccka_anzahl_kurs_vsätze(10) As String


    ''' <summary>
    ''' This is the two-character header count taken from the P/Q message. It is compared as text
    ''' with the header number, so both must use the same zero padding, for example "02" and "02".
    ''' </summary>
    Dim dccka_numcs As String
    ''' <summary>
    ''' DCC_CreateReceipt returns empty text until a P/Q message has filled this field.
    ''' </summary>
    Dim dccka_header As String

    ''' <summary>
    ''' This is the number of the latest header record as raw text, used only in the completion test
    ''' of DCC_AddReceipt.
    ''' </summary>
    Dim dccka_kurs_vsatznr As String
    ''' <summary>
    ''' This counts the rates stored for each header. The three arrays below hold the rate entries
    ''' as [header, entry], with entries starting at 1.
    ''' </summary>
    Dim dccka_anzahl_kurse(10) As Integer
    Dim dccka_kursXX_curtext(10, 100) As String
    Dim dccka_curcode(10, 100) As String
    Dim dccka_exrate(10, 100) As String

    ''' <summary>
    ''' This is the latest header number received. DCC_CreateReceipt prints headers 1 through this
    ''' value, so headers have to arrive in ascending order for all of them to appear.
    ''' </summary>
    Dim dccka_idx As Integer = 0
    Dim dccka_rate_idx As Integer = 0

    ''' <summary>
    ''' This holds the end-of-day text while it is being built. A non-empty value means a T001
    ''' record started a run that is not finished yet, and U records are ignored while it is empty.
    ''' </summary>
    Public credit_eod_receipt As String = ""
    ''' <summary>
    ''' The record count and the three row labels come from T001 and are reused for every following
    ''' U012/U013 record.
    ''' </summary>
    Public t_kauf As String = ""
    Public t_storno As String = ""
    Public t_gutschr As String = ""
    Public t_u_anz As String = ""

    ''' <summary>
    ''' This is printed as the reference number on the Haendler M copy once status 9 marks it as a
    ''' duplicate. It is replaced by "000000" only when it is still empty at that point.
    ''' </summary>
    Public orig_receipt_nr As String = ""

    ''' <summary>
    ''' Replaces leading "0" characters with spaces and leaves the length unchanged, so fixed
    ''' columns stay aligned. For example, "001234" becomes "  1234". An all-zero value such as
    ''' "000000" becomes six spaces, because Mid past the end returns empty text and stops the loop.
    ''' Input of length 0 or 1 is returned as is.
    ''' </summary>
    Public Function Trim0(ByVal buf As String) As String
        Dim workbuf As String
        Dim bufidx As Integer

        workbuf = buf
        bufidx = 1
        While workbuf.Length > 1
            If (Mid(workbuf, bufidx, 1) = "0") Then
                Mid(workbuf, bufidx, 1) = " "
                bufidx = bufidx + 1
            Else
                Return workbuf
            End If
        End While

        Return workbuf
    End Function

    ''' <summary>
    ''' Formats a whole number of hundredths with a comma as the decimal separator. Empty input
    ''' returns empty text.
    ''' </summary>
    Private Function detailed_amount(ByVal dezbuf As String) As String
        Dim intAmount As UInteger

        If dezbuf = "" Then
            Return ""
        End If

        Try
            ' The implicit conversion to UInteger fails for non-numeric or negative text. Such
            ' input is then treated as 0 and comes out as "0,00".
            intAmount = dezbuf
        Catch
            intAmount = 0
        End Try

        ' Examples: 5 gives "0,05", 42 gives "0,42", and 12345 gives "123,45" (12345 \ 100 = 123,
        ' and 12345 Mod 100 = 45, left-padded to two digits).
        If (intAmount < 10) Then
            Return "0,0" + CStr(intAmount)
        ElseIf (intAmount < 100) Then
            Return "0," + CStr(intAmount)
        Else
            Return CStr(intAmount \ 100) + "," + Right("0" + CStr(intAmount Mod 100), 2)
        End If
    End Function

    ''' <summary>
    ''' Builds the receipt text for one message. An optional DCC block is prepared first in
    ''' card_common, and then the Select on the first character of msg lays out the receipt and
    ''' inserts that block. The Do loop runs once unless a P/W message holds an embedded message, in
    ''' which case it runs again on that message with duplicate_receipt set.
    ''' </summary>
    Private Sub ShowReceipt(ByVal msg As String, ByVal v_dcc_msg As String, ByRef resulting_receipt As String)
        Dim card_common(100) As String
        Dim card_common_idx, card_common_idx2, numFields As Integer

        Dim FieldsArray() As String
        Dim fld As String
        Dim new_fld As String
        Dim dcc_amount As String = ""
        Dim duplicate_receipt As Boolean

        Dim r_need_duplicate As Boolean = False

        Dim status As String
        Dim embedded_msg As String

        duplicate_receipt = False

        card_common_idx = 0

        ' The shared field is reset here, so a message that matches no branch returns empty text
        ' rather than the previous receipt.
        new_receipt = ""


        ' The DCC lines go into card_common from index 1 up to card_common_idx. They are built
        ' before the loop from the outer message, even when a P/W message is later swapped for its
        ' embedded message.
        If (v_dcc_msg <> "") Then
            card_common(1) = ""
            ' Leading zeros are removed from the 13-character amount, but a zero directly before
            ' the comma is kept. For example, "0000000012,50" becomes "12,50" and "0000000000,50"
            ' becomes "0,50".
            dcc_amount = Mid(v_dcc_msg, 8, 13)
            While dcc_amount.Length > 1
                If ((Mid(dcc_amount, 1, 1) = "0") AndAlso (Mid(dcc_amount, 2, 1) <> ",")) Then
                    dcc_amount = Mid(dcc_amount, 2)
                Else
                    Exit While
                End If
            End While
            ' On the Kunde copy, slots 1 to 3 are a blank line, the payment amount in the DCC
            ' currency, and another blank line. On the Haendler copy only the blank slot 1 is
            ' used, because the DCC amount is printed elsewhere in the receipt body.
            If (ReceiptType = ReceiptTypes.Kunde) Then

                card_common(2) = "Payment Amount: " + Microsoft.VisualBasic.Right("                   " + Mid(v_dcc_msg, 5, 3) + " " + dcc_amount, 17)
                card_common(3) = ""
                card_common_idx = 3
            Else
                card_common_idx = 1
            End If
            ' The local amount is read from a different position depending on the outer message
            ' type. For an M message it is six digits passed through Trim0, then a comma and two
            ' more digits, right-aligned in 19 characters.
            If (Mid(msg, 1, 1) = "M") Then
                card_common_idx = card_common_idx + 1
                card_common(card_common_idx) = "Local Amount: " + Microsoft.VisualBasic.Right("                     EUR " + Trim0(Mid(msg, 109, 6)) + "," + Mid(msg, 115, 2), 19)
            ElseIf (Mid(msg, 1, 1) = "P") Then
                card_common_idx = card_common_idx + 1
                card_common(card_common_idx) = "Local Amount:         " + Mid(msg, 50, 11)
            End If
            card_common_idx = card_common_idx + 1
            card_common(card_common_idx) = "Exch. rate: 1 EUR = " + Mid(v_dcc_msg, 21, 9) + " " + Mid(v_dcc_msg, 5, 3)
            ' When the markup field begins with "0", that first zero and a second zero after it
            ' become spaces and "%" is appended. A field that does not begin with "0" is printed
            ' unchanged, without the sign.
            Dim markupbuf As String = Mid(v_dcc_msg, 69, 6)
            If (Mid(markupbuf, 1, 1) = "0") Then
                Mid(markupbuf, 1, 1) = " "
                If (Mid(markupbuf, 2, 1) = "0") Then
                    Mid(markupbuf, 2, 1) = " "
                End If
                markupbuf += "%"
            End If
            card_common_idx = card_common_idx + 1
            card_common(card_common_idx) = "Markup included:          " + markupbuf
            ' A trimmed name of more than 15 characters goes on its own line, right-aligned to 33
            ' characters. A shorter name fits on the label line, right-aligned in 16 characters.
            If (Trim(Mid(v_dcc_msg, 37, 32)).Length > 15) Then
                card_common_idx = card_common_idx + 1
                card_common(card_common_idx) = "Rate provided by:"
                card_common_idx = card_common_idx + 1
                card_common(card_common_idx) = Microsoft.VisualBasic.Right("                    " + Trim(Mid(v_dcc_msg, 37, 32)), 33)
            Else
                card_common_idx = card_common_idx + 1
                card_common(card_common_idx) = "Rate provided by:" + Microsoft.VisualBasic.Right("               " + Trim(Mid(v_dcc_msg, 37, 32)), 16)
            End If
            card_common_idx = card_common_idx + 1
            card_common(card_common_idx) = ""
            ' Everything from position 101 on is free text. It is split at single spaces and
            ' word-wrapped into lines of at most 32 characters, starting in a new slot after a
            ' blank one.
            fld = Mid(v_dcc_msg, 101)
            If (fld <> "") Then
                FieldsArray = fld.Split(" "c)

                card_common_idx = card_common_idx + 1
                card_common(card_common_idx) = ""
                card_common_idx2 = card_common_idx
                For Each new_fld In FieldsArray
                    ' A word that would push the current line past 32 characters starts a new
                    ' slot. A single word longer than 32 characters still gets a slot of its own,
                    ' unbroken.
                    If ((card_common(card_common_idx2) + " " + new_fld).Length > 32) Then
                        card_common_idx2 = card_common_idx2 + 1
                        card_common(card_common_idx2) = new_fld
                    Else
                        If (card_common(card_common_idx2) = "") Then
                            card_common(card_common_idx2) = new_fld
                        Else
                            card_common(card_common_idx2) += " " + new_fld
                        End If
                    End If
                Next
                card_common_idx = card_common_idx2
            End If
        End If

        Do
            ' The fourth character is the status for every message type, and the first character
            ' chooses the layout.
            status = Mid(msg, 4, 1)
            Select Case Mid(msg, 1, 1)
                Case "M"
                    ' Status 9 marks the M message as a duplicate. On the Kunde copy this shows
                    ' the date and signature block, and on the Haendler copy it shows the
                    ' reference number and hides the date block.
                    If (status = "9") Then
                        r_need_duplicate = True
                        If (orig_receipt_nr = "") Then
                            orig_receipt_nr = "000000"
                        End If
                    End If
                    ' Kunde layout: the DUPLIKAT marker, the DCC lines, and then fixed fields of
                    ' the message. The date and signature appear only for duplicates or status 8,
                    ' which is the opposite of the Haendler condition.
                    If (ReceiptType = ReceiptTypes.Kunde) Then
                        If (duplicate_receipt) Then
                            new_receipt += "            DUPLIKAT             " + Chr(13) + Chr(10)
                        End If
                        If (card_common_idx > 0) Then
                            For card_common_idx2 = 1 To card_common_idx
                                new_receipt += card_common(card_common_idx2) + Chr(13) + Chr(10)
                            Next
                        End If
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        new_receipt = new_receipt + Mid(msg, 89, 20) + "     " + Mid(msg, 69, 8) + Chr(13) + Chr(10)
                        new_receipt = new_receipt + Mid(msg, 6, 20) + "       " + Mid(msg, 83, 6) + Chr(13) + Chr(10)
                        TerminalProtocol.CardType_Text = Mid(msg, 6, 20)
                        new_receipt = new_receipt + Mid(msg, 26, 21) + "-(" + Mid(msg, 52, 1) + ")   " + Mid(msg, 47, 5) + Chr(13) + Chr(10)
                        new_receipt = new_receipt + Mid(msg, 53, 16) + " Beleg-Nr.:" + Mid(msg, 77, 6) + Chr(13) + Chr(10)
                        ' The character at position 152 gives the number of 33-character text
                        ' blocks, which start at position 153. Block n begins at 153 + (n - 1) *
                        ' 33, so block 2 begins at 186, the same place the date is read from.
                        If (msg.Length > 152) Then
                            numFields = CInt(Mid(msg, 152, 1))
                            If (numFields > 0) Then
                                For card_common_idx = 1 To numFields
                                    new_receipt = new_receipt + Mid(msg, 153 + (card_common_idx - 1) * 33, 33) + Chr(13) + Chr(10)
                                    If (card_common_idx = 1) Then
                                        ' Positions 183 to 185 are the last three characters of
                                        ' the first block.
                                        TerminalProtocol.CardType_CardType = Mid(msg, 183, 3)
                                    End If
                                Next
                            End If
                        End If
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        If (r_need_duplicate OrElse (status = "8")) Then
                            ' The date is read only when the year field starts with "20". It is
                            ' printed as day.month.year hour:minute from positions 192, 190, 186,
                            ' 195 and 197; otherwise the placeholder line is printed.
                            If (Mid(msg, 186, 2) = "20") Then
                                new_receipt = new_receipt + Mid(msg, 192, 2) + "." + Mid(msg, 190, 2) + "." + Mid(msg, 186, 4) + " " + Mid(msg, 195, 2) + ":" + Mid(msg, 197, 2) + "                 " + Chr(13) + Chr(10)
                            Else
                                new_receipt += "tt.mm.jjjj hh:mm                 " + Chr(13) + Chr(10)
                            End If
                            new_receipt += "                                 " + Chr(13) + Chr(10)
                            If (Mid(msg, 151, 1) = "1") Then
                                ' The signature value is 2 on the Kunde copy and 1 on the Haendler
                                ' copy, set only when position 151 is "1".
                                TerminalProtocol.Card_Signature = 2
                                new_receipt += "Unterschrift:                    " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                            End If
                        End If
                    Else
                        ' Haendler layout: the card and fixed fields first, then the reference and
                        ' authorisation lines, then the amount with the DCC lines, then the text
                        ' blocks.
                        If (duplicate_receipt) Then
                            new_receipt += "            DUPLIKAT             " + Chr(13) + Chr(10)
                            new_receipt += "                                 " + Chr(13) + Chr(10)
                        End If
                        new_receipt = new_receipt + Mid(msg, 6, 20) + "             " + Chr(13) + Chr(10)
                        TerminalProtocol.CardType_Text = Mid(msg, 6, 20)
                        new_receipt = new_receipt + Mid(msg, 26, 21) + "-(" + Mid(msg, 52, 1) + ")   " + Mid(msg, 47, 5) + Chr(13) + Chr(10)
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        new_receipt = new_receipt + Mid(msg, 53, 16) + "         " + Mid(msg, 69, 8) + Chr(13) + Chr(10)
                        ' The terminal ID and receipt number are copied to TerminalProtocol as
                        ' well as printed.
                        TerminalProtocol.Reversal_TerminalID = Mid(msg, 69, 8)
                        If (r_need_duplicate) Then
                            new_receipt = new_receipt + "         Referenzbeleg Nr.:" + orig_receipt_nr + Chr(13) + Chr(10)
                        End If
                        new_receipt = new_receipt + "        Genehmigungsnummer:" + Mid(msg, 83, 6) + Chr(13) + Chr(10)
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        new_receipt = new_receipt + "                 Beleg-Nr.:" + Mid(msg, 77, 6) + Chr(13) + Chr(10)
                        TerminalProtocol.Reversal_ReceiptNr = Mid(msg, 77, 6)
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        ' With DCC, the amount is the currency code from the DCC message plus the
                        ' stripped DCC amount, right-aligned in 13 characters. Without DCC, it is
                        ' EUR with the local amount read the same way as in the M Local Amount
                        ' line.
                        If (v_dcc_msg <> "") Then
                            new_receipt = new_receipt + Mid(msg, 89, 20) + Microsoft.VisualBasic.Right("               " + Mid(v_dcc_msg, 5, 3) + " " + dcc_amount, 13) + Chr(13) + Chr(10)
                        Else
                            new_receipt = new_receipt + Mid(msg, 89, 20) + " EUR" + Trim0(Mid(msg, 109, 6)) + "," + Mid(msg, 115, 2) + Chr(13) + Chr(10)
                        End If
                        If (card_common_idx > 0) Then
                            For card_common_idx2 = 1 To card_common_idx
                                new_receipt = new_receipt + card_common(card_common_idx2) + Chr(13) + Chr(10)
                            Next
                        End If
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        If (msg.Length > 153) Then
                            numFields = CInt(Mid(msg, 152, 1))
                            If (numFields > 0) Then
                                For card_common_idx = 1 To numFields
                                    new_receipt = new_receipt + Mid(msg, 153 + (card_common_idx - 1) * 33, 33) + Chr(13) + Chr(10)
                                    If (card_common_idx = 1) Then
                                        TerminalProtocol.CardType_CardType = Mid(msg, 183, 3)
                                    End If
                                Next
                            End If
                        End If
                        ' Reversal date and time are taken only for status 2 with more than one
                        ' block. numFields stays 0 when the message is too short to hold blocks.
                        If ((status = "2") AndAlso (numFields > 1)) Then
                            If (Mid(msg, 186, 2) = "20") Then
                                TerminalProtocol.Reversal_Date = Mid(msg, 186, 8)
                                TerminalProtocol.Reversal_Time = Mid(msg, 195, 6)
                            End If
                        End If
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        ' The Haendler copy shows the date and signature only when the message is
                        ' neither a status 9 duplicate nor status 8.
                        If Not (r_need_duplicate) Then
                            If (status <> "8") Then
                                If (Mid(msg, 186, 2) = "20") Then
                                    new_receipt = new_receipt + Mid(msg, 192, 2) + "." + Mid(msg, 190, 2) + "." + Mid(msg, 186, 4) + " " + Mid(msg, 195, 2) + ":" + Mid(msg, 197, 2) + "                 " + Chr(13) + Chr(10)
                                Else
                                    new_receipt += "tt.mm.jjjj hh:mm                 " + Chr(13) + Chr(10)
                                End If
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                If (Mid(msg, 151, 1) = "1") Then
                                    TerminalProtocol.Card_Signature = 1
                                    new_receipt += "Unterschrift:                    " + Chr(13) + Chr(10)
                                    new_receipt += "                                 " + Chr(13) + Chr(10)
                                    new_receipt += "                                 " + Chr(13) + Chr(10)
                                    new_receipt += "                                 " + Chr(13) + Chr(10)
                                End If
                            End If
                        End If
                    End If
                Case "P"
                    ' payment processing
                    If (status = "W") Then
                        embedded_msg = Mid(msg, 64)
                        If ((Mid(embedded_msg, 1, 1) = "P") Or (Mid(embedded_msg, 1, 1) = "M")) Then
                            msg = embedded_msg
                            duplicate_receipt = True
                            Continue Do
                        End If
                    Else
                        If (status = "S") Then
                            r_need_duplicate = True
                        End If
                    End If

                    ' Each of these statuses prints a payment receipt. Status 2 gives the
                    ' cash-closing printout, status Q builds the rate header, and any other status
                    ' produces nothing.
                    If ((status = "0") Or (status = "F") Or (status = "N") Or (status = "S") Or (status = "7") Or (status = "D")) Then
                        Dim pay_method_code As String = Mid(msg, 45, 3)

                        Dim card_type As Integer = 0
                        Dim card_type_text As String = ""
                        Dim pay_method_text As String = ""


                        ' The three-character code at position 45 selects the printed label, and
                        ' an unknown code is printed as it stands. Every case sets card_type to 2,
                        ' so both the label and the status line always appear.
                        Select Case (pay_method_code)
                            Case "B-K"
                                If (status = "7") Then
                                    card_type_text = "Flottenkarte"
                                Else
                                    card_type_text = "Maestro"
                                End If
                                card_type = 2
                            Case "BKN"
                                card_type_text = "Maestro NGV"
                                card_type = 2
                            Case "QCK"
                                card_type_text = "Quick"
                                card_type = 2
                            Case "KMC"
                                card_type_text = "MasterCard"
                                card_type = 2
                            Case "KVP"
                                card_type_text = "VPay"
                                card_type = 2
                            Case "VPN"
                                card_type_text = "VPay NGV"
                                card_type = 2
                            Case "GSK"
                                card_type_text = "Gutscheinkarte"
                                card_type = 2
                            Case "PKT"
                                card_type_text = "Punktekarte"
                                card_type = 2
                            Case Else
                                card_type_text = pay_method_code
                                card_type = 2
                        End Select


                        ' Statuses S and D print the S T O R N O line, and all other printing
                        ' statuses print B E Z A H L T.
                        If ((status = "S") Or (status = "D")) Then
                            pay_method_text = "S T O R N O"
                        Else
                            pay_method_text = "B E Z A H L T"
                        End If


                        ' The amount is padded into a 33-character line. Without DCC, "B E Z A H L
                        ' T" (13 characters) gets 9 spaces and is followed by the 11-character
                        ' amount at position 50. On the Haendler DCC copy the padding goes to
                        ' column 25 before the currency and amount. The Kunde DCC copy has no
                        ' amount here, because the Payment Amount line carries it.
                        If (v_dcc_msg <> "") Then
                            If (ReceiptType = ReceiptTypes.Kunde) Then
                            Else
                                Dim buf As String
                                buf = Mid(v_dcc_msg, 5, 3) + " " + dcc_amount
                                pay_method_text = pay_method_text + Microsoft.VisualBasic.Space(25 - pay_method_text.Length) + buf
                            End If
                        Else
                            Dim buf As String
                            buf = Mid(msg, 50, 11)
                            pay_method_text = pay_method_text + Microsoft.VisualBasic.Space(22 - pay_method_text.Length) + buf
                        End If


                        If (duplicate_receipt) Then
                            new_receipt += "            DUPLIKAT             " + Chr(13) + Chr(10)
                            new_receipt += "                                 " + Chr(13) + Chr(10)
                        End If

                        If (card_type > 0) Then
                            new_receipt = new_receipt + card_type_text + Chr(13) + Chr(10)
                            If (card_type > 1) Then
                                new_receipt = new_receipt + pay_method_text + Chr(13) + Chr(10)
                            End If
                        End If
                        If (card_common_idx > 0) Then
                            For card_common_idx2 = 1 To card_common_idx
                                new_receipt = new_receipt + card_common(card_common_idx2) + Chr(13) + Chr(10)
                            Next
                        End If
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        new_receipt = new_receipt + Mid(msg, 5, 22) + Chr(13) + Chr(10)
                        new_receipt = new_receipt + Mid(msg, 28, 17) + Chr(13) + Chr(10)
                        ' The reversal fields are read from the same P message positions as the
                        ' two lines printed just above.
                        TerminalProtocol.Reversal_TerminalID = Mid(msg, 5, 8)
                        TerminalProtocol.Reversal_ReceiptNr = Mid(msg, 14, 6)
                        TerminalProtocol.Reversal_Date = Mid(msg, 28, 8)
                        TerminalProtocol.Reversal_Time = Mid(msg, 37, 6)
                        ' For P messages, the block count is at position 63 and the blocks start
                        ' at 64, so positions 94 to 96 are the last three characters of block 1.
                        If (msg.Length > 62) Then
                            numFields = CInt(Mid(msg, 63, 1))
                            If (numFields > 0) Then
                                For card_common_idx = 1 To numFields
                                    new_receipt = new_receipt + Mid(msg, 64 + (card_common_idx - 1) * 33, 33) + Chr(13) + Chr(10)
                                    If (card_common_idx = 1) Then
                                        TerminalProtocol.CardType_CardType = Mid(msg, 94, 3)
                                    End If
                                Next
                            End If
                        End If
                        new_receipt += "                                 " + Chr(13) + Chr(10)
                        ' Status N asks for a signature only on the Haendler copy (value 1), and
                        ' status S only on the Kunde copy (value 2).
                        If (status = "N") Then
                            If (ReceiptType = ReceiptTypes.Haendler) Then
                                TerminalProtocol.Card_Signature = 1
                                new_receipt += "Unterschrift:                    " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                            End If
                        ElseIf (status = "S") Then
                            If (ReceiptType = ReceiptTypes.Kunde) Then
                                TerminalProtocol.Card_Signature = 2
                                new_receipt += "Unterschrift:                    " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                                new_receipt += "                                 " + Chr(13) + Chr(10)
                            End If
                        End If
                    ElseIf (status = "2") Then
                        ' Only the Haendler copy gets the cash-closing text, and the Kunde copy is
                        ' left empty. The printed time is the local clock at formatting time, not
                        ' a time taken from the message.
                        If (ReceiptType = ReceiptTypes.Haendler) Then
                            new_receipt = new_receipt + "KASSENABSCHLUSS" + Chr(13) + Chr(10) + Chr(13) + Chr(10)
                            new_receipt = new_receipt + Mid(msg, 5, 33) + Chr(13) + Chr(10)
                            If (Mid(msg, 38, 7) <> "       ") Then
                                new_receipt = new_receipt + Mid(msg, 38, 7) + Chr(13) + Chr(10) + Chr(13) + Chr(10)
                            End If
                            new_receipt = new_receipt + Format(Now, "dd.MM.yyyy HH:mm") + Chr(13) + Chr(10) + Chr(13) + Chr(10) + Mid(msg, 45, 16) + Chr(13) + Chr(10)
                        Else
                        End If
                    ElseIf (status = "Q") Then
                        ' Status Q prints nothing. On the Haendler copy it stores the expected
                        ' header count and builds the header for DCC_CreateReceipt; the rate
                        ' records then arrive through DCC_AddReceipt.
                        If (ReceiptType = ReceiptTypes.Haendler) Then
                            Try
                                dccka_numcs = Mid(msg, 62, 2)
                            Catch
                                dccka_numcs = "01"
                            End Try
                            dccka_header = "        UMRECHNUNGSKURSE         " + Chr(13) + Chr(10) + _
                                           "         EXCHANGE RATES          " + Chr(13) + Chr(10) + _
                                           "                                 " + Chr(13) + Chr(10)
                            ' This uses the same "20" year test as the payment dates, but here the
                            ' day, month and year sit at positions 34, 32 and 28, with hh:mm:ss at
                            ' positions 37, 39 and 41.
                            If (Mid(msg, 28, 2) = "20") Then
                                dccka_header = dccka_header + Mid(msg, 34, 2) + "." + Mid(msg, 32, 2) + "." + Mid(msg, 28, 4) + "               " + Mid(msg, 37, 2) + ":" + Mid(msg, 39, 2) + ":" + Mid(msg, 41, 2) + Chr(13) + Chr(10)
                            Else
                                dccka_header = dccka_header + "tt.mm.jjjj               hh:mm:ss" + Chr(13) + Chr(10)
                            End If
                            dccka_header = dccka_header + "                    Tid: " + Mid(msg, 5, 8) + Chr(13) + Chr(10) + _
                                           "            Belegnummer:   " + Mid(msg, 14, 6) + Chr(13) + Chr(10) + _
                                           "                                 " + Chr(13) + Chr(10)
                            dcc_ka = True
                        Else
                        End If
                    End If
                Case "T"
                    ' T001 starts a credit end-of-day run. It stores the expected record count and
                    ' the three row labels, and builds the header, whose last line is padded to 33
                    ' characters with no line break.
                    If (Mid(msg, 1, 4) = "T001") Then
                        credit_eod_receipt = "KASSENABSCHLUSS                  " + Chr(13) + Chr(10) + "                                 " + Chr(13) + Chr(10) + "                         " + Mid(msg, 6, 8) + Chr(13) + Chr(10) + Microsoft.VisualBasic.Left(Format(Now, "dd.MM.yyyy HH:mm") + "                       ", 33)
                        t_u_anz = Mid(msg, 32, 2)
                        t_kauf = Mid(msg, 34, 20)
                        t_storno = Mid(msg, 54, 20)
                        t_gutschr = Mid(msg, 74, 20)
                        ' With a count of "00" no U records will follow, so the header alone
                        ' becomes the receipt and the run ends.
                        If (t_u_anz = "00") Then
                            new_receipt = credit_eod_receipt
                            credit_eod_receipt = ""
                        End If
                    End If
                Case "U"
                    ' U records are used only while a run is open, and only U012, U013 and U014
                    ' add to the text. Each adds a title, a detail line and an optional text line
                    ' passed through TerminalProtocol.Umlaute.
                    If (credit_eod_receipt <> "") Then
                        If ((Mid(msg, 1, 4) = "U012") OrElse (Mid(msg, 1, 4) = "U013") OrElse (Mid(msg, 1, 4) = "U014")) Then
                            credit_eod_receipt += "                                 " + Chr(13) + Chr(10)
                            credit_eod_receipt = credit_eod_receipt + Mid(msg, 8, 20) + "             " + Chr(13) + Chr(10)
                            credit_eod_receipt = credit_eod_receipt + Mid(msg, 28, 16) + "    " + Mid(msg, 64, 6) + " " + Mid(msg, 70, 6) + Chr(13) + Chr(10)
                            If (Mid(msg, 44, 20) <> "                    ") Then
                                credit_eod_receipt = credit_eod_receipt + TerminalProtocol.Umlaute(Mid(msg, 44, 20)) + "             " + Chr(13) + Chr(10)
                            End If
                            credit_eod_receipt += "                                 " + Chr(13) + Chr(10)
                            ' U014 records leave out the totals section.
                            If (Mid(msg, 1, 4) <> "U014") Then
                                credit_eod_receipt = credit_eod_receipt + t_kauf + "             " + Chr(13) + Chr(10)
                                ' Each row shows a four-character count and an amount in
                                ' hundredths from detailed_amount. The shortest such result,
                                ' "0,05", plus seven spaces is exactly 11 characters, so these
                                ' rows are always 11 wide.
                                Dim buffer As String = Microsoft.VisualBasic.Right("       " + detailed_amount(Mid(msg, 87, 10)), 11)
                                credit_eod_receipt = credit_eod_receipt + Mid(msg, 97, 4) + "              EUR " + buffer + Chr(13) + Chr(10)
                                credit_eod_receipt = credit_eod_receipt + t_storno + "             " + Chr(13) + Chr(10)
                                buffer = Microsoft.VisualBasic.Right("       " + detailed_amount(Mid(msg, 101, 10)), 11)
                                credit_eod_receipt = credit_eod_receipt + Mid(msg, 111, 4) + "              EUR " + buffer + Chr(13) + Chr(10)
                                credit_eod_receipt = credit_eod_receipt + t_gutschr + "             " + Chr(13) + Chr(10)
                                buffer = Microsoft.VisualBasic.Right("       " + detailed_amount(Mid(msg, 115, 10)), 11)
                                credit_eod_receipt = credit_eod_receipt + Mid(msg, 125, 4) + "              EUR " + buffer + Chr(13) + Chr(10)
                                credit_eod_receipt += "---------------------------------" + Chr(13) + Chr(10)
                                ' The total shows a sign character from position 76 and then the
                                ' amount. Right only shortens, so totals under 100,00 stay under
                                ' 13 characters; for example, "12,34" plus seven spaces is 12.
                                buffer = Microsoft.VisualBasic.Right("       " + detailed_amount(Mid(msg, 77, 10)), 13)
                                credit_eod_receipt = credit_eod_receipt + "                 EUR " + Mid(msg, 76, 1) + buffer + Chr(13) + Chr(10)
                            End If
                            ' The run ends when the record number at position 6 equals the count
                            ' from T001, compared as two-character text. That record releases the
                            ' whole text and clears the buffer.
                            If (Mid(msg, 6, 2) = t_u_anz) Then
                                new_receipt = credit_eod_receipt
                                credit_eod_receipt = ""
                            End If
                        End If
                    End If
            End Select
            ' This leaves the loop after one pass. Only the Continue Do in the P/W branch repeats
            ' it.
            Exit Do
        Loop

        ' The caller gets the same text that stays in new_receipt.
        resulting_receipt = new_receipt
    End Sub

    ''' <summary>
    ''' Records the inputs in ReceiptMessage and DCC_V, then builds the receipt using the current
    ''' ReceiptType.
    ''' </summary>
    Public Sub SetReceipt(ByVal msg As String, ByVal dcc_msg As String, ByRef resulting_receipt As String)
        ReceiptMessage = msg
        DCC_V = dcc_msg
        ShowReceipt(ReceiptMessage, DCC_V, resulting_receipt)
    End Sub

    ''' <summary>
    ''' Stores one exchange-rate record. Returns True only for the last rate record of the last
    ''' header, which tells the caller that DCC_CreateReceipt can now be called.
    ''' </summary>
    Public Function DCC_AddReceipt(ByVal msg As String, ByRef receipt As String) As Boolean
        Dim zeichenidx As Integer = 10

        ' Position 5 selects the record kind: "0" is a header and "1" carries rate entries. Any
        ' other value is ignored and returns False.
        If (Mid(msg, 5, 1) = "0") Then
            ' The header number comes from positions 6 and 7. Text that is not numeric makes CInt
            ' throw, and that is not caught here. Numbers outside 0..10 are rejected.
            Dim satz_idx As Integer = CInt(Mid(msg, 6, 2))
            If ((satz_idx < 0) OrElse (satz_idx > dccka_anzahl_kurse.GetUpperBound(0))) Then
                Return False
            End If
            dccka_kurs_vsatznr = Mid(msg, 6, 2)
            dccka_idx = satz_idx
            dccka_brandname(dccka_idx) = Mid(msg, 10, 15)
            dccka_kursdatum(dccka_idx) = Mid(msg, 25, 8)
            dccka_kursbankname(dccka_idx) = Mid(msg, 33, 32)
            dccka_markuprate(dccka_idx) = Mid(msg, 65, 6)
            ' This is the expected number of rate records for this header, compared later with the
            ' record number at position 8 of each rate record.
            dccka_anzahl_kurs_vsätze(dccka_idx) = Mid(msg, 71, 2)
            ' A header resets its own rate count and the entry counter, so rates from an earlier
            ' run under the same number are overwritten from entry 1.
            dccka_rate_idx = 0
            dccka_anzahl_kurse(dccka_idx) = 0
        ElseIf (Mid(msg, 5, 1) = "1") Then
            ' Each entry is 31 chars: 20 of text, a 3-char currency code and an 8-char rate.
            ' Entries add up across rate records for the same header, because dccka_rate_idx is
            ' reset only by a header record. They are stored from index 1, as DCC_CreateReceipt
            ' reads them. At most 100 entries are kept per header.
            While ((zeichenidx < (msg.Length)) AndAlso (dccka_rate_idx < dccka_exrate.GetUpperBound(1)))
                dccka_rate_idx += 1
                dccka_kursXX_curtext(dccka_idx, dccka_rate_idx) = Mid(msg, zeichenidx, 20)
                dccka_curcode(dccka_idx, dccka_rate_idx) = Mid(msg, zeichenidx + 20, 3)
                dccka_exrate(dccka_idx, dccka_rate_idx) = Mid(msg, zeichenidx + 23, 8)
                dccka_anzahl_kurse(dccka_idx) += 1
                zeichenidx += 31
            End While

            ' Completion requires the current header to be the last one announced by the P/Q
            ' message, and this rate record's number to equal the header's expected count. Both
            ' tests compare two-character text.
            If (dccka_kurs_vsatznr = dccka_numcs) Then
                If (dccka_anzahl_kurs_vsätze(dccka_idx) = Mid(msg, 8, 2)) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Centres trimmed text in a 33-character line. The text is inserted at 16 - length \ 2 and
    ''' then cut to 33 characters. For example, a 5-character text goes in at 14 and ends with 14
    ''' spaces on each side. Trimmed text longer than 33 characters gives a negative position, which
    ''' String.Insert rejects with an exception.
    ''' </summary>
    Private Function Center33(ByVal buf As String) As String
        Dim new_buf As New String(" ", 33)

        buf = Trim(buf)

        new_buf = Left(new_buf.Insert(16 - (buf.Length \ 2), buf), 33)

        Return new_buf
    End Function

    ''' <summary>
    ''' Formats the stored header and rate entries into the exchange-rate printout. It reads only
    ''' what DCC_AddReceipt and the P/Q message stored, and nothing is cleared afterwards.
    ''' </summary>
    Public Function DCC_CreateReceipt() As String
        Dim dcc_beleg As String
        Dim k_idx, kr_idx As Integer
        Dim same_rates As Boolean

        ' Without a header from a P/Q message, nothing is printed.
        If (dccka_header = "") Then
            Return ""
        End If

        dcc_beleg = dccka_header

        ' With no header number above 0, the printout is just the header, because index 0 is never
        ' read here.
        If (dccka_idx > 0) Then
            ' check same rates
            same_rates = True
            ' All headers from 2 on are compared with header 1, first by entry count and then by
            ' text and rate per entry. Currency codes are not part of the comparison. With a
            ' single header, the rates count as the same.
            If (dccka_idx > 1) Then
                For k_idx = 2 To dccka_idx
                    If (dccka_anzahl_kurse(k_idx) <> dccka_anzahl_kurse(1)) Then
                        same_rates = False
                        Exit For
                    End If
                Next
                For kr_idx = 1 To dccka_anzahl_kurse(1)
                    For k_idx = 2 To dccka_idx
                        If (dccka_kursXX_curtext(k_idx, kr_idx) <> dccka_kursXX_curtext(1, kr_idx)) Then
                            same_rates = False
                            Exit For
                        End If
                        If (dccka_exrate(k_idx, kr_idx) <> dccka_exrate(1, kr_idx)) Then
                            same_rates = False
                            Exit For
                        End If
                    Next
                Next
            End If
            ' Shared rates are printed once under a list of all centred names. Otherwise each name
            ' is followed by its own table.
            If (same_rates) Then
                For k_idx = 1 To dccka_idx
                    dcc_beleg = dcc_beleg + Center33(dccka_brandname(k_idx)) + Chr(13) + Chr(10)
                Next
                dcc_beleg = dcc_beleg + "                                 " & Chr(13) & Chr(10) & _
                                        "             1 EUR =             " + Chr(13) + Chr(10) & _
                                        "                                 " + Chr(13) + Chr(10)
                If (dccka_anzahl_kurse(1) > 0) Then
                    For kr_idx = 1 To dccka_anzahl_kurse(1)
                        ' Each row is 33 characters: the text padded or cut to 21, a
                        ' three-character currency code, a space and the eight-character rate.
                        dcc_beleg = dcc_beleg + Microsoft.VisualBasic.Left(dccka_kursXX_curtext(1, kr_idx) + "                      ", 21) + _
                                    dccka_curcode(1, kr_idx) + " " + _
                                    dccka_exrate(1, kr_idx) + Chr(13) + Chr(10)
                    Next
                End If
            Else
                For k_idx = 1 To dccka_idx
                    dcc_beleg = dcc_beleg + Center33(dccka_brandname(k_idx)) + Chr(13) + Chr(10) + _
                                "                                 " + Chr(13) + Chr(10) + _
                                "             1 EUR =             " + Chr(13) + Chr(10) + _
                                "                                 " + Chr(13) + Chr(10)
                    If (dccka_anzahl_kurse(k_idx) > 0) Then
                        For kr_idx = 1 To dccka_anzahl_kurse(k_idx)
                            dcc_beleg = dcc_beleg + Microsoft.VisualBasic.Left(dccka_kursXX_curtext(k_idx, kr_idx) + "                      ", 21) + _
                                        dccka_curcode(k_idx, kr_idx) + " " + _
                                        dccka_exrate(k_idx, kr_idx) + Chr(13) + Chr(10)
                        Next
                    End If
                Next
            End If

            Return dcc_beleg
        End If

        Return dcc_beleg
    End Function

End Module
