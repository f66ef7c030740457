Imports System.IO

''' <summary>Reading the unit's event log and saving it as text.</summary>
Public Class EventLogTests

    ''' <summary>Eight 16-byte records from 0x200 of the data memory, the pointer after them.</summary>
    Private Shared Function LogImage() As Byte()
        ' Starting from an all-FF image means every byte not put below reads as erased memory,
        ' including the slot after the records.
        Dim image() As Byte = Bench.ErasedImage()
        ' Each record gives only its first 13 bytes, and the loop pads three zeros to make 16. The
        ' expected rows show byte 0 as the event ID and bytes 1 to 6 as BCD seconds, minutes,
        ' hours, day, month and year: &H10, &H20, 8, &H15, 6, &H24 shows as 06/15/2024 08:20:10.
        Dim records()() As Byte = {
            New Byte() {1, &H10, &H20, 8, &H15, 6, &H24, 0, 0, 1, 5, 0, 0},                ' power up
            New Byte() {3, &H11, &H20, 8, &H15, 6, &H24, 0, 0, &H4, 3, 0, 0},              ' TB2-3 high
            New Byte() {4, &H12, &H20, 8, &H15, 6, &H24, 0, 0, &H2B, &H5, 2, 10},          ' input 3 set up
            New Byte() {5, &H13, &H20, 8, &H15, 6, &H24, &H12, &H34, 0, &H1, 1, &H2C},     ' code 1 pulses
            New Byte() {5, &H14, &H20, 8, &H15, 6, &H24, 0, 0, 1, &H2, 0, 0},              ' code 2 toggles
            New Byte() {6, 3, 1, 2, &HB, &HFF, 0, 0, 0, 0, 0, 0, 0},                        ' code 3 changed
            New Byte() {&H30, &H16, &H20, 8, &H15, 6, &H24, 0, 0, 0, 0, 0, 0}}              ' undefined
        For i As Integer = 0 To records.Length - 1
            ' Record i lands at 0x10200 + 16 × i. The unit log shows this area read with function
            ' 04 at address 00200, so that function addresses the image from 0x10000.
            Bench.Put(image, &H10200 + i * 16, records(i).Concat(New Byte(2) {}).ToArray())
        Next
        ' The three pointer bytes give 0x000280. From 0x200 that spans 0x80 = 128 bytes, eight
        ' 16-byte slots, which is the one 128-byte read asserted at the end of the first test.
        Bench.Put(image, &H101FD, 0, 2, &H80)   ' 0x280: one empty (FF) slot after them
        Return image
    End Function

    <Fact>
    Public Sub ReadLog_ListsTheDecodedEventsNewestFirst_UntilStopRead()
        Using bench As New Bench()
            bench.PlugUnit(LogImage())
            bench.Run(Sub(form)
                          Dim reading As String = ""
                          ' PerformClick below does not return until reading stops, so the stop
                          ' click has to come from the Bench timer while the loop runs. The action
                          ' also captures the button's text and colour at that moment, while
                          ' reading is still busy.
                          bench.Later(Function() form.lstEventLog.Items.Count >= 7,
                                      Sub()
                                          reading = form.tsb_ReadLog.Text & " " & form.tsb_ReadLog.BackColor.Name
                                          form.tsb_ReadLog.PerformClick()
                                      End Sub)
                          form.tsb_ReadLog.PerformClick()
                          Assert.Equal("Stop Read Red", reading)
                          Assert.Equal("Read Log", form.tsb_ReadLog.Text)
                          ' Each item becomes ID, description, date/time, information and
                          ' inputs/outputs joined by "|", plus its back colour. The sixth
                          ' sub-item, the raw event string, is checked separately below.
                          Dim rows = form.lstEventLog.Items.Cast(Of ListViewItem).Select(
                              Function(r) String.Join("|", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(5).Select(Function(c) c.Text)) & "|" & r.BackColor.Name)
                          ' Items come newest first, so the record at 0x200 is last. The
                          ' code-change record has no date column, and the undefined ID 30 shows
                          ' its whole 16 bytes in hex.
                          Assert.Equal({
                              "30|Undefined Event||Event String: 30162008150624000000000000000000|00 / 00|White",
                              "06|DTMF Code Change||Code #3  New Code - 1211||MistyRose",
                              "05|DTMF Code Received|06/15/2024 08:20:14|DTMF Code 2  Toggle output TB1-2|00 / 00|LightGreen",
                              "05|DTMF Code Received|06/15/2024 08:20:13|DTMF Code 1  Pulse output TB1-1 Pulse Time: 3000 ms.|12 / 34|LightGreen",
                              "04|Input Active Level High|06/15/2024 08:20:12|Input Number 3 Repeate Message 2  Message Delay 10 Sec.  Disable Outputs  1 3|00 / 00|White",
                              "03|Input State Change|06/15/2024 08:20:11|TB2-3 Current State = High|00 / 00|LightBlue",
                              "01|Power Up|06/15/2024 08:20:10|Firmware Version: 1.05|00 / 00|White"}, rows)
                          ' Item 6 is the oldest record; its raw string is the 16 stored bytes in
                          ' hex, the three zero pads included.
                          Assert.Equal("01102008150624000001050000000000", form.lstEventLog.Items(6).SubItems(5).Text)
                      End Sub)
            ' Entry 0 is the "plugged in" line, then a 3-byte pointer read at 0x1FD and a single
            ' 128-byte read of the whole log area.
            Assert.Equal("04 001FD 3", bench.UnitLog()(1))
            Assert.Equal("04 00200 128", bench.UnitLog()(2))
        End Using
    End Sub

    <Fact>
    Public Sub ReadLog_AsksForTheFirstBlockAgainWhenItGoesUnanswered()
        Using bench As New Bench()
            Dim unanswered As Integer = 4   ' one TransmitSerial's attempts
            Dim unit = bench.PlugScriptedUnit(Function(request)
                                                  ' Pointer reads get 00 02 10, pointer 0x210, which
                                                  ' leaves one 16-byte slot from 0x200.
                                                  If request(3) = &HFD Then Return Bench.Reply(request, 0, 2, &H10)
                                                  ' Any request whose middle address byte is not 2
                                                  ' gets as many FF bytes as request(5) asks for.
                                                  If request(2) <> 2 Then Return Bench.Reply(request, Enumerable.Repeat(CByte(&HFF), request(5)).ToArray())
                                                  ' The counter reaches -1 on the fifth log request,
                                                  ' and only that one gets the record.
                                                  unanswered -= 1
                                                  If unanswered >= 0 Then Return Nothing
                                                  Return Bench.Reply(request, 1, &H10, &H20, 8, &H15, 6, &H24, 0, 0, 1, 5, 0, 0, 0, 0, 0)
                                              End Function)
            bench.Run(Sub(form)
                          ' The deadline lets the stop click come even if no record ever arrives,
                          ' so the assertion fails instead of the click looping forever.
                          Dim deadline As Date = Now.AddSeconds(15)
                          bench.Later(Function() form.lstEventLog.Items.Count > 0 OrElse Now > deadline, Sub() form.tsb_ReadLog.PerformClick())
                          form.tsb_ReadLog.PerformClick()
                          ' Exactly one item shows the repeated request got the block and nothing
                          ' was listed twice.
                          Assert.Equal({"Power Up"}, form.lstEventLog.Items.Cast(Of ListViewItem).Select(Function(r) r.SubItems(1).Text))
                      End Sub)
            unit.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub ReadLog_SaysWhenNotConnectedOrThePointerIsOutsideTheLog()
        Using bench As New Bench()
            ' The devices file is still empty, so no unit is found and only the not-connected box
            ' appears.
            bench.Run(Sub(form) form.tsb_ReadLog.PerformClick())
            ' In an erased image the pointer reads FF FF FF, beyond the log area, which gives the
            ' second box and no items.
            bench.PlugUnit(Bench.ErasedImage())
            bench.Run(Sub(form)
                          form.tsb_ReadLog.PerformClick()
                          Assert.Empty(form.lstEventLog.Items)
                          Assert.Equal("Read Log", form.tsb_ReadLog.Text)
                      End Sub)
            Assert.Equal({"Read Error: Not connected to USB Device",
                          "Event Log pointer exceeds the allowed limit: There is a problem with the read Event Log Pointer"}, bench.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub ToText_SavesTheHeaderAndOneTabSeparatedLineARow()
        Using bench As New Bench()
            bench.FileAnswer = Path.Combine(bench.Folder, "log.txt")
            bench.Run(Sub(form)
                          ' Two 32-hex-digit events and a count of 2; the file lists them newest
                          ' first, as the list does.
                          form.FillEventLog("01102008150624000001050000000000" & "03112008150624000004030000000000", 2)
                          form.tsb_toText.PerformClick()
                      End Sub)
            Assert.Equal({"Event ID" & vbTab & "Event Description" & vbTab & "Date/Time" & vbTab & "Additional Information" & vbTab & "Inputs/Outputs" & vbTab & "EventString",
                          "03" & vbTab & "Input State Change" & vbTab & "06/15/2024 08:20:11" & vbTab & "TB2-3 Current State = High" & vbTab & "00 / 00" & vbTab & "03112008150624000004030000000000",
                          "01" & vbTab & "Power Up" & vbTab & "06/15/2024 08:20:10" & vbTab & "Firmware Version: 1.05" & vbTab & "00 / 00" & vbTab & "01102008150624000001050000000000"},
                         File.ReadAllLines(bench.FileAnswer))
        End Using
    End Sub

End Class
