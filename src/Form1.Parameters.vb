' Moves the device's parameter block and event log between the form's grids and the USB serial
' link. The read handler sends up to three 6-byte request headers through TransmitSerial. Each
' request goes out only if the previous reply arrived with the expected length. The 128-byte
' result goes to ReadReceiveString, and the 45 + 2 = 47-character result goes to
' ReadReceiveString1, which stores the fields in shared g_ variables and version labels before
' FillListView refreshes the view. The write handler prefixes a 128-byte block from
' AssembleTransmitString and a 43-byte block from AssembleTransmitString2 with headers, sends the
' 43 bytes as 31 then 12, and stops at the first reply other than Chr(1). Before every
' TransmitSerial call RxdNumBytes is set to the expected reply length plus six, and FillEventLog
' separately decodes hex-text event records into lstEventLog.
Imports System.IO.Ports
Imports SimpleIO
Imports Microsoft
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Splits the 47-character reply by fixed offsets into a layout that mirrors
    ''' AssembleTransmitString2's 43 bytes: 0-1 a 16-bit value, 2-9 per-input bytes, 10 a
    ''' bit-per-input level byte, 11-18 per-input masks, 19-26 per-input bytes, 27-30 nibble pairs,
    ''' 31-38 per-input bytes, 39-42 raw bytes, then firmware at 43-44 and hardware at 45-46.
    ''' </summary>
    Public Sub ReadReceiveString1(ByVal strRxData As String)
        'this input data string should be 47 characters long and receive data
        Dim i As Integer
        Dim strWork As String = ""
        Dim byt1 As Byte
        Dim byt2 As Byte
        ' Any exception, for example Substring failing on a reply shorter than 47 characters, ends
        ' parsing silently; fields assigned before the failing offset keep their new values.
        Try
            byt1 = Asc(strRxData.Substring(0, 1))
            byt2 = Asc(strRxData.Substring(1, 1))
            ' Big-endian pair, matching the ActionAll bytes written by AssembleTransmitString2:
            ' characters 0x00 and 0x83 give 0 * 256 + 131 = 131.
            g_intInputFunction = byt1 * 256 + byt2

            strWork = strRxData.Substring(2, 8)
            For i = 0 To 7
                g_bytRepeateMessageDelay(i) = Asc(strWork.Substring(i, 1))
            Next i

            ' One bit per input, bit i set for input row i, as packed from the "High" cells on
            ' write.
            g_bytActiveLevel = Asc(strRxData.Substring(10, 1))


            strWork = strRxData.Substring(11, 8)
            For i = 0 To 7
                g_bytOutputDisable(i) = Asc(strWork.Substring(i, 1))
            Next i

            strWork = strRxData.Substring(19, 8)
            For i = 0 To 7
                g_strErrorMessage(i) = Asc(strWork.Substring(i, 1))
            Next i

            strWork = strRxData.Substring(27, 4)
            For i = 0 To 3
                byt1 = Asc(strWork.Substring(i, 1))
                ' Each byte carries two 4-bit values, high nibble to the even index: a byte of
                ' 0x35 gives 3 at index 0 and 5 at index 1.
                g_bytWaitForInput(i * 2) = ((byt1 >> 4) And 15)
                g_bytWaitForInput((i * 2) + 1) = byt1 And 15
            Next i

            strWork = strRxData.Substring(31, 8)
            For i = 0 To 7
                g_bytWaitForInputDelay(i) = Asc(strWork.Substring(i, 1))
            Next i

            strWork = strRxData.Substring(39, 4)
            For i = 0 To 3
                g_bytInputErrorMessage(i) = Asc(strWork.Substring(i, 1))
            Next i

            'read the firmware string
            strWork = strRxData.Substring(43, 2)
            byt1 = Asc(strWork.Substring(0, 1))
            byt2 = Asc(strWork.Substring(1, 1))
            ' Both parts are printed in decimal, so bytes 2 and 10 show as "2.10".
            lblFirmwareVersion.Text = byt1.ToString() + "." + byt2.ToString()

            'read the hardware string
            strWork = strRxData.Substring(45, 2)
            byt1 = Asc(strWork.Substring(0, 1))
            byt2 = Asc(strWork.Substring(1, 1))
            lblHardwareVersion.Text = byt1.ToString() + "." + byt2.ToString()


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the 128-byte block, then the 45-byte block, then a 2-byte block, each only after the
    ''' previous reply was accepted, and finally repopulates the list views.
    ''' </summary>
    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click
        Dim strTxData As String
        Dim strRxData As String = ""
        Dim ByteArray(8) As Byte
        Dim blnDone As Boolean = False
        ' Reset before the connection check so FillListView's counter always starts from zero.
        g_bytNumberSelected = 0
        If MyUSBDeviceConnected = False Then
            MessageBox.Show("Not connected to USB Device", "Read Error", MessageBoxButtons.OK)
            Exit Sub
        End If

        Try

            tss_UserPrompt.Text = " Reading Parameters.. "
            ByteArray(0) = &H99
            ByteArray(1) = &H3
            ByteArray(2) = &H0
            ByteArray(3) = &H0
            ByteArray(4) = &H0
            ByteArray(5) = &H80
            ' Byte 5 equals the number of data bytes requested (0x80 = 128), and the reply is
            ' accepted below only at exactly that length.
            strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 6))
            ' 0x86 = 134 = 128 expected data characters + 6.
            RxdNumBytes = &H86
            ' A threshold of 1 makes the port's DataReceived event fire as soon as any byte is
            ' available.
            srlPort.ReceivedBytesThreshold = 1
            strRxData = TransmitSerial(strTxData)
            If g_blnReceived = True And strRxData.Length = 128 Then
                ReadReceiveString(strRxData)
                ByteArray(0) = &H99
                ByteArray(1) = &H3
                ByteArray(2) = &H0
                ' 0x00E1 here matches the first write of the 43-byte block; the second write uses
                ' 0x0100 = 0x00E1 + 31. Asking for 45 bytes returns the 43 parameter bytes plus
                ' two more, which ReadReceiveString1 shows as the firmware version.
                ByteArray(3) = &HE1
                ByteArray(4) = &H0
                ByteArray(5) = 45
                strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 6))
                RxdNumBytes = 51
                strRxData = TransmitSerial(strTxData)
                If g_blnReceived = True And strRxData.Length = 45 Then

                    'read the firmware and hardware versions
                    ByteArray(0) = &H99
                    ' This request uses 0x04 in byte 1 instead of 0x03 and asks for 2 bytes
                    ' (RxdNumBytes 8 = 2 + 6).
                    ByteArray(1) = &H4
                    ByteArray(2) = &H0
                    ByteArray(3) = &H81
                    ByteArray(4) = &H0
                    ByteArray(5) = 2
                    strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 6))
                    RxdNumBytes = 8
                    ' The reply lands in strTxData and its length is not checked; appending it
                    ' makes the 47-character string whose characters 45-46 become the hardware
                    ' version.
                    strTxData = TransmitSerial(strTxData)
                    strRxData += strTxData
                    ReadReceiveString1(strRxData)
                End If
            End If

            ' The success prompt is set first and replaced just below when the last exchange
            ' failed.
            tss_UserPrompt.Text = " Read Complete "
            If g_blnReceived = False Then
                MessageBox.Show("Read Operation Unsuccessful", "Read Error", MessageBoxButtons.OK)
                tss_UserPrompt.Text = " Read Failed.. "
            Else
                Try
                    g_bytNumberSelected = 0
                    ' Calls FillListView with g_bytNumberSelected from 0 through 8, nine calls at
                    ' most, and leaves the handler as soon as blnDone is True after a call;
                    ' DoEvents lets the form repaint between calls.
                    Do
                        FillListView(blnDone)
                        If blnDone = True Then
                            Exit Sub
                        End If
                        System.Windows.Forms.Application.DoEvents()
                        g_bytNumberSelected += 1
                    Loop Until g_bytNumberSelected > 8
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Any exception from the serial exchange or parsing setup is shown in full to the
            ' user.
            MessageBox.Show(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Returns the single digit at position 4 of an output row's column-4 text, or 0 when the cell
    ''' is empty or "none".
    ''' </summary>
    Public Function WaitForInput(ByVal intindex As Integer) As Byte
        Dim bytAction As Byte
        Dim strAction As String = ""
        bytAction = 0

        ' VB string comparison treats Nothing as equal to "", so an unset cell also yields 0.
        strAction = DataGridViewOutput.Rows(intindex).Cells(4).Value
        If strAction <> "" And strAction <> "none" Then
            ' The fifth character converts implicitly to Byte, e.g. "TB2-3" gives 3; a non-digit
            ' there raises InvalidCastException to the caller. AssembleTransmitString2 packs the
            ' result into a 4-bit nibble.
            bytAction = strAction.Substring(4, 1)
        End If

        Return bytAction
    End Function

    ''' <summary>
    ''' Builds the 43-byte input/output parameter block: 2 action bytes, 8 repeat counts, 1
    ''' active-level byte, 8 mask bytes, 8 repeat delays, 4 nibble-packed bytes, 8 startup delays
    ''' and 4 more nibble-packed bytes. btnWrite_Click sends it as 31 + 12 bytes.
    ''' </summary>
    Public Function AssembleTransmitString2() As String
        Dim strTxData As String
        Dim intWaitForInputDelay As Integer = 0
        Dim bytPacked As Byte = 0
        Dim ByteArray(134) As Byte
        Dim strInput As String = ""
        Dim i, j As Integer
        Dim ActionAll As Integer
        Dim bytCount As Byte = 0

        Try
            'read data from the output datagridview and assemble the input checkbox values

            For i = 0 To 7
                ' Two bits per input at bits 2i and 2i+1: 1 disable, 2 repeat, 3 both. Input 0
                ' "Both" and input 3 "Repeat Announce" give 3 Or (2 << 6) = 131.
                strInput = DataGridViewInput.Rows(i).Cells(1).Value
                Select Case strInput
                    Case "Disable Outputs"
                        ActionAll = ActionAll Or (1 << (i * 2))
                    Case "Repeat Announce"
                        ActionAll = ActionAll Or (2 << (i * 2))
                    Case "Both"
                        ActionAll = ActionAll Or (3 << (i * 2))

                End Select
            Next i
            ' High byte first, so 131 is stored as 0x00, 0x83.
            ByteArray(bytCount) = (ActionAll And 65280) >> 8
            ByteArray(bytCount + 1) = (ActionAll And 255)
            bytCount = bytCount + 2

            'get the input message repeate times 
            For i = 0 To 7
                ByteArray(bytCount) = 1
                ' The default is 1 when the cell is blank; the text converts implicitly, so
                ' non-numeric text or values above 255 throw and are rethrown to btnWrite_Click.
                strInput = DataGridViewInput.Rows(i).Cells(12).Value
                If strInput <> "" Then
                    ByteArray(bytCount) = strInput
                End If
                bytCount += 1
            Next i

            'get the active level of the input
            bytPacked = 0
            For i = 0 To 7
                ' Bit i is set when input row i is "High"; any other value leaves it 0.
                If DataGridViewInput.Rows(i).Cells(2).Value = "High" Then
                    bytPacked = bytPacked Or (1 << i)
                End If
            Next i
            ByteArray(bytCount) = bytPacked
            bytCount += 1

            For i = 0 To 7
                bytPacked = 0
                For j = 0 To 7
                    ' One mask byte per input row, with bit j taken from checkbox column 3 + j,
                    ' covering columns 3 to 10.
                    If DataGridViewInput.Rows(i).Cells(3 + j).Value = True Then
                        bytPacked = bytPacked Or (1 << j)
                    End If
                Next
                ByteArray(bytCount) = bytPacked
                bytCount += 1

            Next

            'now get the individual repeat/delay messages
            For i = 0 To 7   'message repeate delay
                ByteArray(bytCount) = 0
                ' "none" and blank both give 0 here.
                strInput = DataGridViewInput.Rows(i).Cells(11).Value
                If strInput = "none" Then
                    strInput = "0"
                End If
                If strInput <> "" Then
                    ByteArray(bytCount) = strInput
                End If
                bytCount += 1
            Next i

            'now get the wait for return error delays
            For i = 0 To 7 Step 2
                bytPacked = WaitForInput(i)
                ByteArray(bytCount) = bytPacked * 16
                bytPacked = WaitForInput(i + 1)
                ByteArray(bytCount) += bytPacked
                bytCount += 1
            Next i

            'now get the on startup delays
            For i = 0 To 7
                ' Milliseconds divided by 100: "1500" gives 15. VB rounds the Double to even on
                ' conversion, so "250" gives 2.
                strInput = DataGridViewOutput.Rows(i).Cells(5).Value
                ByteArray(bytCount) = 0
                If strInput <> "" Then
                    intWaitForInputDelay = strInput
                    ByteArray(bytCount) = intWaitForInputDelay / 100
                End If
                bytCount += 1
            Next i

            ' Same even-high, odd-low nibble packing from output column 6, with "none" or blank as
            ' 0: "2" and "7" give 0x27 = 39.
            For i = 0 To 7 Step 2
                strInput = DataGridViewOutput.Rows(i).Cells(6).Value
                bytPacked = 0
                If strInput = "none" Then
                    strInput = "0"
                End If
                If strInput <> "" Then
                    bytPacked = strInput
                    bytPacked = bytPacked * 16
                End If
                strInput = DataGridViewOutput.Rows(i + 1).Cells(6).Value
                If strInput = "none" Then
                    strInput = "0"
                End If
                If strInput <> "" Then
                    bytPacked += CByte(strInput)
                End If
                ByteArray(bytCount) = bytPacked
                bytCount += 1
            Next i
            ' Only the first 43 of the 135 array elements are encoded.
            strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 43))

            Return strTxData
        Catch ex As Exception
            ' Throw rethrows the original exception, so conversion failures reach btnWrite_Click's
            ' Catch.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the 128-byte block: nine 12-byte digit fields (108), eight 2-byte time-outs (16), an
    ''' initial-state byte, an output-function byte and a 2-byte inter-digit time.
    ''' </summary>
    Public Function AssembleTransmitString() As String

        Dim strTxData As String
        Dim intInterDigit As Integer = 0
        Dim ByteArray(134) As Byte
        Dim bytInitState As Byte
        Dim bytOutputFunction As Byte

        Dim strAction As String = ""
        Dim i, j, k As Integer
        Dim bytCount As Byte = 0
        Dim strTime As String

        Try
            'read data from the output datagridview 

            For i = 0 To 8
                j = 0
                strAction = DataGridViewOutput.Rows(i).Cells(7).Value
                If strAction <> vbNullString Then
                    If strAction.Length > 0 Then
                        For j = 0 To strAction.Length - 1  'get the non blank text entries

                            Dim MessageAsciiBytes() As Byte
                            ' Each character is reduced to the low nibble of its ASCII code, so
                            ' '1' through '9' become 1 to 9.
                            MessageAsciiBytes = Encoding.ASCII.GetBytes(strAction.Substring(j, 1))
                            'filter out the square block hash characters
                            If MessageAsciiBytes(0) = &H2A Then    ' * change to square box
                                ' '*' becomes 0x0B = 11 and, below, '0' becomes 0x0A = 10, so
                                ' neither encodes as 0. FillEventLog prints these digits in
                                ' decimal as 11 and 10.
                                MessageAsciiBytes(0) = &HB
                            End If
                            If MessageAsciiBytes(0) = &H30 Then
                                MessageAsciiBytes(0) = &HA
                            End If
                            ByteArray(bytCount) = MessageAsciiBytes(0) And &HF
                            bytCount += 1


                        Next j
                    End If
                End If
                ' After the inner For, j holds the entry length, or 0 when the cell was empty. The
                ' loop therefore writes 12 - j bytes of 0xFF: "12345" takes 5 digit bytes plus 7
                ' pad bytes. Entries of up to 12 characters fill exactly 12 bytes.
                For k = 0 To 11 - j
                    ByteArray(bytCount) = &HFF
                    bytCount += 1
                Next
            Next i


            'get time outs
            For i = 0 To 7
                j = 0
                strTime = DataGridViewOutput.Rows(i).Cells(3).Value
                If strTime <> "" Then
                    ' Milliseconds divided by 10, stored big-endian: "1500" gives 150, written as
                    ' 0x00, 0x96. FillEventLog multiplies by 10 again when it reports a pulse
                    ' time.
                    j = strTime / 10
                End If
                ByteArray(bytCount) = (j And 65280) >> 8
                ByteArray(bytCount + 1) = (j And 255)
                bytCount += 2
            Next i

            bytInitState = 0
            bytOutputFunction = 0
            For i = 0 To 7
                strAction = DataGridViewOutput.Rows(i).Cells(1).Value

                ' Bit i is set for each output row whose initial state is "High".
                If strAction = "High" Then
                    bytInitState = bytInitState Or (1 << i)
                End If
            Next i


            For i = 0 To 7
                strAction = DataGridViewOutput.Rows(i).Cells(2).Value
                ' "Toggle" and "Pulse" set the same bit. FillEventLog's DTMF case shows a set bit
                ' with zero time as toggle and with non-zero time as pulse.
                If strAction = "Toggle" Then
                    bytOutputFunction += (1 << i)
                End If
                If strAction = "Pulse" Then
                    bytOutputFunction += (1 << i)
                End If
            Next i

            ByteArray(bytCount) = bytInitState
            ByteArray(bytCount + 1) = bytOutputFunction
            ' The default is 200 when the combo box is empty; otherwise the text is divided by
            ' 0.005, so "1" gives 200 and "0.5" gives 100, stored high byte first.
            intInterDigit = 200
            strTime = cmbInterDigit.Text    'inter digit time
            If strTime <> "" Then
                intInterDigit = strTime / 0.005
            End If
            ByteArray(bytCount + 2) = (intInterDigit And 65280) >> 8
            ByteArray(bytCount + 3) = (intInterDigit And 255)

            strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 128))
            Return strTxData
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the 128-byte block, then the first 31 bytes of the 43-byte block, then its last 12
    ''' bytes. Each step runs only when the previous reply was a single Chr(1).
    ''' </summary>
    Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        Dim strTxData As String
        Dim strRxData As String = ""

        Dim ByteArray(134) As Byte
        Dim strThirdBlock As String

        If MyUSBDeviceConnected = False Then
            MessageBox.Show("Not connected to USB Device", "Read Error", MessageBoxButtons.OK)
            Exit Sub
        End If
        Try

            tss_UserPrompt.Text = "Writing Parameters.."

            'Write 128 bytes of control information to customer region

            ByteArray(0) = &H99
            ByteArray(1) = &H10
            ByteArray(2) = &H0
            ByteArray(3) = &H0
            ByteArray(4) = &H0
            ' Byte 5 equals the number of data bytes that follow the 6-byte header.
            ByteArray(5) = 128
            strTxData = AssembleTransmitString()
            strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 6)) + strTxData
            ' A single acknowledgement character is expected: 7 = 1 + 6.
            RxdNumBytes = 7
            strRxData = TransmitSerial(strTxData)
            If g_blnReceived = True And strRxData.Length = 1 And strRxData = Chr(1) Then

                ByteArray(0) = &H99
                ByteArray(1) = &H10
                ByteArray(2) = &H0
                ByteArray(3) = &HE1
                ByteArray(4) = &H0
                ByteArray(5) = 31
                strTxData = AssembleTransmitString2()
                ' Bytes 31-42 are held back for the third block, addressed at 0x0100 = 0x00E1 + 31
                ' so the 43 bytes stay contiguous.
                strThirdBlock = strTxData.Substring(31, 12)
                strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 6)) + strTxData.Substring(0, 31)
                RxdNumBytes = 7
                strRxData = TransmitSerial(strTxData)

                If g_blnReceived = True And strRxData.Length = 1 And strRxData = Chr(1) Then
                    ByteArray(0) = &H99
                    ByteArray(1) = &H10
                    ByteArray(2) = &H1
                    ByteArray(3) = &H0
                    ByteArray(4) = &H0
                    ByteArray(5) = 12
                    strTxData = New String(System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(ByteArray, 0, 6)) + strThirdBlock
                    RxdNumBytes = 7
                    strRxData = TransmitSerial(strTxData)
                End If
            End If

        Catch ex As Exception
            ' This also catches the exceptions rethrown by the two Assemble functions.
            g_blnReceived = False
        Finally
            tss_UserPrompt.Text = "Write Complete.."
            ' Complete only when the last block sent was acknowledged with Chr(1); an exception
            ' above clears g_blnReceived.
            If g_blnReceived = False Or strRxData <> Chr(1) Then
                MessageBox.Show("Write Operation Unsuccessful", "Write Error", MessageBoxButtons.OK)
                tss_UserPrompt.Text = "Write Unsuccessful.."
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Decodes hex text in which each 16-byte event record takes 32 characters. intnumbytes is the
    ''' record count. Records are visited from last to first, so list rows appear in reverse storage
    ''' order.
    ''' </summary>
    Public Sub FillEventLog(ByVal strRxData As String, ByVal intnumbytes As Integer)

        Dim currentstring As String = ""
        Dim i, j As Integer
        Dim bytEventTemp As Integer
        Dim bytByte1 As Byte
        Dim bytByte2 As Byte
        Dim bytByte3 As Byte
        Dim bytByte4 As Byte
        Dim blnEnterString As Boolean
        Dim eventcolor As System.Drawing.Color
        Dim dblDelayTime As Double
        Dim strEventString(5) As String

        Try
            ' With intnumbytes = 4, i starts at 96 and then takes 64, 32 and 0; the loop ends when
            ' i reaches -32.
            i = (intnumbytes * 16 * 2) - 32  'starting1 index
            Do
                strEventString(0) = ""
                strEventString(1) = ""
                strEventString(2) = ""
                strEventString(3) = ""
                strEventString(4) = ""
                strEventString(5) = strRxData.Substring(i, 32)   'save the original event string
                ' The first two hex digits are the event code; Val with the "&H" prefix parses
                ' them as hexadecimal.
                bytByte1 = Val("&H" + strRxData.Substring(i, 2))
                bytEventTemp = bytByte1

                Select Case bytEventTemp

                    ' A code of 0xFF marks an empty slot and adds no row.
                    Case &HFF 'event locations with no data

                    Case Else
                        ' Timestamp digits are copied as text with no numeric conversion: seconds
                        ' at 2, minutes at 4, hours at 6, day at 8, month at 10 and year at 12.
                        ' They are shown as month/day/20yy hh:mm:ss.
                        currentstring = strRxData.Substring(i + 10, 2) 'month
                        currentstring = currentstring + "/" + strRxData.Substring(i + 8, 2)   'day
                        currentstring = currentstring + "/" + "20" + strRxData.Substring(i + 12, 2) + " "    'year
                        currentstring = currentstring + strRxData.Substring(i + 6, 2) + ":"  'hours
                        currentstring = currentstring + strRxData.Substring(i + 4, 2) + ":" 'minutes
                        currentstring = currentstring + strRxData.Substring(i + 2, 2)  'seconds
                        strEventString(0) = Hex(bytEventTemp).PadLeft(2, "0"c)
                        ' Characters 14-17 appear as two raw pairs in the last detail column.
                        strEventString(4) = strRxData.Substring(i + 14, 2) + " / " + strRxData.Substring(i + 16, 2)
                        strEventString(2) = currentstring 'save the time stamp
                        blnEnterString = True
                        currentstring = ""
                        eventcolor = System.Drawing.Color.White
                        ' The existing labels name these four bytes, but each case below reads
                        ' them differently.
                        bytByte1 = Val("&h" + strRxData.Substring(i + 18, 2)) 'firmware version
                        bytByte2 = Val("&h" + strRxData.Substring(i + 20, 2)) 'payload 1
                        bytByte3 = Val("&h" + strRxData.Substring(i + 22, 2)) 'payload 2
                        bytByte4 = Val("&h" + strRxData.Substring(i + 24, 2)) 'payload 3
                        Select Case bytEventTemp
                            Case 1
                                strEventString(1) = "Power Up"
                                strEventString(3) = "Firmware Version: " & Hex(bytByte1) & "." & Hex(bytByte2).PadLeft(2, "0"c)

                            Case 2
                                strEventString(1) = "Date/Time Stamp"
                            Case 3 'digital input of TB2 has changed
                                strEventString(1) = "Input State Change"
                                strEventString(3) = "TB2-" + bytByte2.ToString
                                ' byte2 is the input number 1-8, and its state is bit (n - 1) of
                                ' byte1. For byte2 = 3 and byte1 = 0x04, bit 2 is set, so the
                                ' input shows High. And 7 keeps the shift within 0-7.
                                If ((bytByte1 >> (((bytByte2 - 1) And 7))) And 1) = 1 Then
                                    strEventString(3) += " Current State = High"
                                Else
                                    strEventString(3) += " Current State = Low"
                                End If
                                eventcolor = System.Drawing.Color.LightBlue
                            Case 4 'setup Palyback Input
                                Dim bytPB As Byte
                                ' The high nibble is the zero-based input, shown +1 in hex. Bit 3
                                ' gives the level, bit 1 adds byte3 repeats with a byte4 delay,
                                ' and bit 0 lists outputs from the byte2 mask.
                                bytPB = ((bytByte1 And &HF0) >> 4)
                                strEventString(1) = "Input Active Level "
                                If (bytByte1 And 8) Then
                                    strEventString(1) += "High"
                                Else
                                    strEventString(1) += "Low"
                                End If

                                strEventString(3) = "Input Number " & Hex(bytPB + 1)
                                If (bytByte1 And 2) = 2 Then
                                    strEventString(3) += " Repeate Message " & bytByte3.ToString
                                    strEventString(3) += "  Message Delay " & bytByte4.ToString & " Sec. "
                                End If
                                If (bytByte1 And 1) = 1 Then
                                    strEventString(3) += " Disable Outputs "
                                    ' bytEventTemp is reused as the counter; the outer Select Case
                                    ' has already chosen its branch. A mask of 0x05 lists " 1 3".
                                    For bytEventTemp = 0 To 7
                                        If bytByte2 And 1 Then
                                            strEventString(3) += " " & (bytEventTemp + 1).ToString
                                        End If
                                        bytByte2 = bytByte2 >> 1
                                    Next
                                End If
                            Case 5 'DTMF input event
                                strEventString(1) = "DTMF Code Received"
                                ' Code 8 is the ninth entry, shown as the query code; codes 0-7
                                ' display as 1-8.
                                If bytByte1 = 8 Then
                                    strEventString(3) = "DTMF Code Q - Query"
                                Else
                                    strEventString(3) = "DTMF Code " & (bytByte1 + 1).ToString
                                    If bytByte2 And (1 << bytByte1) Then
                                        ' byte3 and byte4 form a big-endian count of 10 ms units:
                                        ' 0x01, 0x2C gives 300 × 10 = 3000 ms.
                                        dblDelayTime = (CInt(bytByte3) * 256 + bytByte4) * 10.0
                                        If dblDelayTime > 0 Then
                                            strEventString(3) += "  Pulse output TB1-" & (bytByte1 + 1).ToString
                                            strEventString(3) += " Pulse Time: " & dblDelayTime.ToString & " ms."
                                        Else
                                            strEventString(3) += "  Toggle output TB1-" & (bytByte1 + 1).ToString
                                        End If
                                    Else
                                        strEventString(3) += " No Function "
                                    End If
                                End If
                                eventcolor = System.Drawing.Color.LightGreen
                            Case 6 'set DTMF input event
                                strEventString(1) = "DTMF Code Change"
                                ' The code number sits at 2-3, and up to 12 digit bytes at 4-26
                                ' follow, stopping at the 0xFF padding that AssembleTransmitString
                                ' writes. Timestamp and column 4 are blanked because those
                                ' positions hold digits here.
                                strEventString(3) = "Code #" & Val("&h" & strRxData.Substring(i + 2, 2)).ToString & "  New Code - "
                                For j = 4 To 26 Step 2
                                    bytByte1 = Val("&h" & strRxData.Substring(i + j, 2))
                                    If (bytByte1 = &HFF) Then
                                        Exit For
                                    End If
                                    strEventString(3) += bytByte1.ToString
                                Next
                                strEventString(2) = ""
                                strEventString(4) = ""
                                eventcolor = System.Drawing.Color.MistyRose
                            Case 10 'play back message
                                strEventString(1) = "Message Playback"
                                strEventString(3) = "Message #"
                                strEventString(3) += bytByte2.ToString
                                eventcolor = System.Drawing.Color.PeachPuff
                            Case 11 'record message
                                strEventString(1) = "Message Record"
                                strEventString(3) = "Message #"
                                strEventString(3) += bytByte2.ToString
                                eventcolor = System.Drawing.Color.PeachPuff
                            Case &H15 'wait for an input acknowlage response from an input digit
                                strEventString(1) = "Waiting for Input Acknowledge"
                                strEventString(3) = "Input TB2-" + bytByte1.ToString
                                ' byte2 counts 100 ms steps, so 5 shows as 500ms.
                                strEventString(3) += "  Max Delay Time: " + (bytByte2 * 100).ToString + "ms"
                                eventcolor = System.Drawing.Color.LightYellow
                            Case &H13 'input digit acknowleage was received
                                strEventString(1) = "Input Acknowledge Received"
                                strEventString(3) = "Input TB2-" + bytByte1.ToString
                                eventcolor = System.Drawing.Color.LightGreen
                            Case &H14 'input digit acknowleage was not received
                                strEventString(1) = "Input Acknowledge Not Received"
                                strEventString(3) = "Input TB2-" + bytByte1.ToString
                                eventcolor = System.Drawing.Color.MistyRose
                            Case Else
                                strEventString(1) = "Undefined Event"
                                strEventString(2) = ""
                                ' Unknown codes show their raw 32 characters.
                                strEventString(3) = "Event String: " & strRxData.Substring(i, 32)
                                eventcolor = System.Drawing.Color.White
                        End Select
                        If blnEnterString = True Then
                            Dim lvwitem As ListViewItem
                            lvwitem = lstEventLog.Items.Add(strEventString(0))
                            lvwitem.SubItems.Add(strEventString(1))  'Event description
                            lvwitem.SubItems.Add(strEventString(2))  'time stamp
                            lvwitem.SubItems.Add(strEventString(3))  'Event Details
                            lvwitem.SubItems.Add(strEventString(4))
                            lvwitem.SubItems.Add(strEventString(5))  'original event string
                            lvwitem.BackColor = eventcolor
                        End If
                End Select
                ' Step back one record.
                i = i - 32

            Loop Until i < 0

        Catch ex As Exception
        Finally
            ' Runs after a silent Catch too, so rows added before a failing Substring stay in the
            ' list and the form repaints.
            System.Windows.Forms.Application.DoEvents()
        End Try


    End Sub

End Class
