''' <summary>Reading and writing the unit's settings and setting its clock.</summary>
Public Class ParameterTests

    ''' <summary>A unit holding settings in every field that the grids show.</summary>
    Public Shared Function SettingsImage() As Byte()
        Dim image() As Byte = Bench.ErasedImage()
        ' Codes take one byte per digit, with &HA shown as 0 and &HB as *, and unused digits stay
        ' FF, as the "4*0" and "0*" rows show.
        Bench.Put(image, 0, 1, 2, 3)                 ' DTMF codes, 12 bytes each: "123"
        Bench.Put(image, 12, 4, &HB, &HA)            ' "4*0"
        ' Offset 36 is the fourth 12-byte slot, output 4's "9"; offset 96 is the ninth, the Q row.
        Bench.Put(image, 36, 9)
        Bench.Put(image, 96, &HA, &HB)               ' Q: "0*"
        ' Big-endian counts of 10 ms per output: 1, 44 is 300, shown as 3000; 0, 5 shows as 50;
        ' and 5, 220 is 1500, shown as 15000.
        Bench.Put(image, 108, 1, 44, 0, 0, 0, 5, 0, 0, 0, 0, 0, 0, 0, 0, 5, 220) ' pulses x 10 ms
        ' The last byte, 100, times 5 ms is 500 ms, which the combo shows as "0.5".
        Bench.Put(image, 124, &H5, &H83, 0, 100)     ' levels, functions, inter-digit x 5 ms
        ' These 45 bytes run from 0xE1 to 0x10D, the block read as "03 000E1 45". Bytes 0xE3 to
        ' 0xEA give each input's last column, 5 for input 1 and 60 for input 8. Bytes 0x100 to
        ' 0x107 count 100 ms, so 5 shows as 500 and 100 as 10000. The final 1 and 5 show as
        ' firmware 1.5.
        Bench.Put(image, &HE1, 0, &HE, 5, 1, 1, 1, 1, 1, 1, 60, &H2,    ' input functions, repeats, levels
                  &H3, 0, 0, 0, 0, 0, 0, &H80, 2, 0, 0, 0, 0, 0, 0, 8,   ' disabled outputs, messages
                  &H30, 0, 0, &H8, 5, 0, 0, 0, 0, 0, 0, 100, &H12, 0, 0, &H8, ' waits, delays, errors
                  1, 5)                                                ' firmware version
        ' Function 04 addresses the image from 0x10000, so this is read as "04 00081 2". The bytes
        ' 2 and 3 show as hardware 2.3.
        Bench.Put(image, &H10081, 2, 3)              ' hardware version, data memory
        Return image
    End Function

    ''' <summary>
    ''' Each string is a row's cells joined by "|" as Bench.Rows builds them; Q, the ninth row,
    ''' holds only a code.
    ''' </summary>
    Private Shared ReadOnly Outputs() As String = {
        "1|High|Pulse|3000|TB2-3|500|1|123", "2|Low|Toggle|0|none|0|2|4*0", "3|High|None|50|none|0|none|",
        "4|Low|None|0|none|0|none|9", "5|Low|None|0|none|0|none|", "6|Low|None|0|none|0|none|",
        "7|Low|None|0|none|0|none|", "8|Low|Pulse|15000|TB2-8|10000|8|", "Q|||||||0*"}
    Private Shared ReadOnly Inputs() As String = {
        "1|Repeat Announce|Low|True|True|False|False|False|False|False|False|2|5",
        "2|Both|High|False|False|False|False|False|False|False|False||1",
        "3|None|Low|False|False|False|False|False|False|False|False||1",
        "4|None|Low|False|False|False|False|False|False|False|False||1",
        "5|None|Low|False|False|False|False|False|False|False|False||1",
        "6|None|Low|False|False|False|False|False|False|False|False||1",
        "7|None|Low|False|False|False|False|False|False|False|False||1",
        "8|None|Low|False|False|False|False|False|False|False|True|8|60"}

    <Fact>
    Public Sub Read_ShowsWhatTheUnitHolds()
        Using bench As New Bench()
            bench.PlugUnit(SettingsImage())
            bench.Run(Sub(form)
                          form.btnRead.PerformClick()
                          Assert.Equal(Outputs, Bench.Rows(form.DataGridViewOutput))
                          Assert.Equal(Inputs, Bench.Rows(form.DataGridViewInput))
                          Assert.Equal("0.5", form.cmbInterDigit.Text)
                          Assert.Equal("1.5", form.lblFirmwareVersion.Text)
                          Assert.Equal("2.3", form.lblHardwareVersion.Text)
                          Assert.Empty(bench.Boxes)
                      End Sub)
            ' Entry 0 is the plug-in line, then 128 bytes from 0 and the 45-byte input block, both
            ' with function 03, and 2 bytes of data memory with function 04.
            Assert.Equal({"03 00000 128", "03 000E1 45", "04 00081 2"}, bench.UnitLog().Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub Write_SendsTheGridsInThreeWrites_ReadingBackGivesThemAgain()
        Using bench As New Bench()
            Dim image() As Byte = SettingsImage()
            bench.PlugUnit(image)
            Dim written() As String = Nothing
            bench.Run(Sub(form)
                          form.btnRead.PerformClick()
                          ' Row index 2 is output 3 here and input 3 in the input grid.
                          Dim output = form.DataGridViewOutput.Rows(2).Cells
                          output(2).Value = "Pulse"
                          output(3).Value = "700"
                          output(5).Value = "300"
                          output(7).Value = "77*"
                          Dim input = form.DataGridViewInput.Rows(2).Cells
                          input(1).Value = "Disable Outputs"
                          input(5).Value = True
                          form.btnWrite.PerformClick()
                          Assert.Equal("Write Complete..", form.tss_UserPrompt.Text)
                          written = Bench.Rows(form.DataGridViewOutput).Concat(Bench.Rows(form.DataGridViewInput)).ToArray()
                      End Sub)
            ' Skip(4) passes the plug-in line and the three reads. The write uses function 10 in
            ' three blocks: 128 bytes from 0, 31 bytes from 0xE1 up to 0xFF, and 12 bytes from
            ' 0x100 to 0x10B.
            Assert.Equal({"10 00000 128", "10 000E1 31", "10 00100 12"}, bench.UnitLog().Skip(4))
            ' Slot 3 starts at 3 × 12 = 24: digits 7, 7 and &HB for *, then FF.
            Bench.Put(image, 24, 7, 7, &HB, &HFF, &HFF, &HFF)   ' the new code in slot 3
            ' 0, 70 is 70 counts of 10 ms.
            Bench.Put(image, 112, 0, 70)                          ' 700 ms
            Bench.Put(image, 125, &H87)                           ' output 3 pulses
            Bench.Put(image, &HE2, &H1E)                          ' input 3 disables outputs...
            Bench.Put(image, &HEE, &H4)                           ' ...output 3
            ' 3 counts of 100 ms.
            Bench.Put(image, &H102, 3)                            ' 300 ms for output 3
            ' Comparing the first 0x10E bytes shows the writes changed only the listed bytes, up
            ' through the firmware version.
            Assert.Equal(image.Take(&H10E), bench.Image().Take(&H10E))
            ' A new form reads the changed unit back and must show the same cells as before the
            ' write.
            bench.Run(Sub(form)
                          form.btnRead.PerformClick()
                          Assert.Equal(written, Bench.Rows(form.DataGridViewOutput).Concat(Bench.Rows(form.DataGridViewInput)))
                      End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Each part is packed as BCD, so 45 becomes 4 × 16 + 5 = &amp;H45. The fourth byte stays 0 and
    ''' the year keeps two digits.
    ''' </summary>
    Private Shared Function Bcd(ByVal time As Date) As Byte()
        Return {time.Second, time.Minute, time.Hour, 0, time.Day, time.Month, time.Year Mod 100}.Select(Function(n) CByte((n \ 10) * 16 + n Mod 10)).ToArray()
    End Function

    <Fact>
    Public Sub SetDateTime_YesSetsTheClockInBcd_NoSendsNothing()
        Using bench As New Bench()
            bench.PlugUnit(Bench.ErasedImage())
            Dim before, after As Date
            bench.Run(Sub(form)
                          ' With "No" the log keeps only its plug-in line, so nothing is sent.
                          bench.BoxAnswer = "No"
                          form.mnuSetDateTime.PerformClick()
                          Assert.Single(bench.UnitLog())
                          bench.BoxAnswer = "Yes"
                          ' The clock may tick between the click and the send, so the times before
                          ' and after bracket the written value.
                          before = Now
                          form.mnuSetDateTime.PerformClick()
                          after = Now
                      End Sub)
            Assert.Equal({"Confirm: Set Date/Time?", "Confirm: Set Date/Time?"}, bench.Boxes)
            ' The seven bytes at 0x700 must equal the BCD of one of the two bracketing times.
            Assert.Contains(bench.Image().Skip(&H700).Take(7).ToArray(), {Bcd(before), Bcd(after)})
        End Using
    End Sub

    <Fact>
    Public Sub ReadAndWrite_SayWhenTheUnitIsNotConnected_DoesNotAnswerOrAnswersAmiss()
        Using bench As New Bench()
            bench.Run(Sub(form)
                          ' With no unit listed, Write shows the same read-error box as Read.
                          form.btnRead.PerformClick()
                          form.btnWrite.PerformClick()
                      End Sub)
            Assert.Equal({"Read Error: Not connected to USB Device", "Read Error: Not connected to USB Device"}, bench.Boxes)
            bench.Boxes.Clear()
            Dim readThenWrite As Action(Of MCp2200.Form1) = Sub(form)
                                                                 form.btnRead.PerformClick()
                                                                 Assert.Equal(" Read Failed.. ", form.tss_UserPrompt.Text)
                                                                 form.btnWrite.PerformClick()
                                                                 Assert.Equal("Write Unsuccessful..", form.tss_UserPrompt.Text)
                                                             End Sub
            ' The mute unit accepts the connection but never replies, so each button shows "error:
            ' error" before its own failure box.
            Dim mute = bench.PlugMuteUnit()
            bench.Run(readThenWrite)
            mute.Stop()
            Assert.Equal({"error: error", "Read Error: Read Operation Unsuccessful", "error: error", "Write Error: Write Operation Unsuccessful"}, bench.Boxes)
            bench.Boxes.Clear()
            ' The 0x0E1 block comes back one byte too long; writes get 00, not the 01 that acknowledges them.
            Dim amiss = bench.PlugScriptedUnit(Function(request)
                                                   ' Writes (function 10) get 00 as their data, not the
                                                   ' 01 acknowledgement.
                                                   If request(1) = &H10 Then Return Bench.Reply(request, 0)
                                                   ' New Byte(n) has n + 1 elements, so the 0xE1 read
                                                   ' gets 46 bytes against 45 asked for, and every
                                                   ' other read gets exactly request(5) bytes.
                                                   Return Bench.Reply(request, New Byte(If(request(3) = &HE1, 45, request(5) - 1)) {})
                                               End Function)
            bench.Run(readThenWrite)
            amiss.Stop()
            ' Only the read shows "error: error" here; the write reports its failure box alone.
            Assert.Equal({"error: error", "Read Error: Read Operation Unsuccessful", "Write Error: Write Operation Unsuccessful"}, bench.Boxes)
        End Using
    End Sub

End Class
