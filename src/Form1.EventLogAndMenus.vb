' Reads the device's event log over the serial link and handles the form's menus, toolbar buttons
' and grids. ReadLog starts at a pointer fetched from the device and walks backward through log
' memory in 16-byte records. It requests up to eight records at a time through TransmitSerial and
' passes the hex text to FillEventLog. It runs while g_blnLoopControl is set; the Read Log button
' toggles that flag, and Application.DoEvents lets a second click end the loop. The remaining
' handlers save the list view or a header file, fill the output and input grids from global
' settings, and keep the pulse-time cell in step with the output-function combo box.
Option Explicit On

Imports System.IO.Ports
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.Management

Imports USBClassLibrary
Imports System.IO
Imports System.Windows.Forms




Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'EventLog 


#Region "EventLog"

#Region "Read Log"
    ''' <summary>
    ''' Walks backward from the device's current log pointer (the master pointer), one 16-byte
    ''' record at a time, until the walk comes back round to that pointer or g_blnLoopControl is
    ''' cleared. Records above the region below &amp;H200 are valid log space; reaching that region
    ''' wraps the walk to &amp;H20000. Reaching &amp;H10000 ends the current batch, so no single
    ''' request crosses that address.
    ''' </summary>
    Public Sub ReadLog()
        'Function designed to read event log back from the processor

        Dim bytRxdData() As Byte = New Byte(7) {}
        Dim strCmd As String
        Dim strRxd As String
        Dim intReadAddress As Integer
        Dim intMasterPointer As Integer
        Dim blnRolledOver As Boolean = False
        Dim blnFirstRead As Boolean = True
        Dim iCount As Integer
        Dim strHex As String

        ' Any failure is swallowed here; the Finally only clears the status prompt.
        Try

            '################## Assign Master Pointers Location ########################
            bytRxdData(0) = &H99
            bytRxdData(1) = &H4
            bytRxdData(2) = &H1
            bytRxdData(3) = &HFD
            bytRxdData(4) = &H0
            bytRxdData(5) = &H3
            strCmd = System.Text.Encoding.GetEncoding(gstrEncoding). _
                        GetChars(bytRxdData, 0, 6)
            ' TransmitSerial reads RxdNumBytes from the port; the reply payload checked below is
            ' three bytes.
            RxdNumBytes = 9
            srlPort.ReceivedBytesThreshold = 1
            strRxd = TransmitSerial(strCmd)
            If g_blnReceived And strRxd.Length = 3 Then

                lstEventLog.Items.Clear()
                bytRxdData(0) = Asc(strRxd.Substring(0, 1))
                bytRxdData(1) = Asc(strRxd.Substring(1, 1))
                bytRxdData(2) = Asc(strRxd.Substring(2, 1))
                ' The three reply bytes form a big-endian address; bytes 01 23 45 give &H12345.
                intReadAddress = (bytRxdData(0) * &H10000) + (bytRxdData(1) * &H100) + bytRxdData(2)
                intMasterPointer = intReadAddress
                ' Assume address should be 00200-1FFFF
                If intReadAddress < &H200 Or intReadAddress > &H1FFFF Then

                    'Pointer is outside of limits
                    MessageBox.Show("There is a problem with the read Event Log Pointer",
                    "Event Log pointer exceeds the allowed limit", MessageBoxButtons.OK)
                    Exit Sub

                End If

                Try

                    ' g_blnLoopControl is cleared from tsb_ReadLog_Click while DoEvents runs,
                    ' which ends the read.
                    While g_blnLoopControl
                        'Check to see if Read Address is within &H0-&H200 if so then make go to &H20000
                        If blnRolledOver And intReadAddress >= &H0 And intReadAddress <= &H200 Then
                            intReadAddress = &H20000
                            blnRolledOver = False
                        End If

                        ' An Exit For leaves iCount at the number of records already stepped over;
                        ' a full pass leaves it at 8. For example, a master pointer of &H1000
                        ' gives a first batch of 8 records starting at &HF80.
                        For iCount = 0 To 7

                            'Test is read address is same address as Master Pointer
                            If Not blnFirstRead And Not blnRolledOver Then

                                'It is same address Stop Reading
                                If intMasterPointer = intReadAddress Then

                                    Exit For

                                End If

                            End If
                            blnFirstRead = False
                            If Not blnRolledOver Then

                                If intReadAddress >= &H0 And intReadAddress <= &H200 Then
                                    'Reading Outside the Event Address Block
                                    blnRolledOver = True
                                    Exit For

                                ElseIf intReadAddress = &H10000 Then

                                    blnRolledOver = True

                                    Exit For

                                Else

                                    intReadAddress = intReadAddress - 16

                                End If

                            Else

                                ' A batch that began right after the &H10000 stop steps past that
                                ' boundary here and resumes normal checking.
                                intReadAddress = intReadAddress - 16
                                blnRolledOver = False

                            End If
                        Next
                        ' Pumps window messages so the toolbar button can be clicked to stop the
                        ' read.
                        Application.DoEvents()
                        ' The address goes into the request high, middle and low bytes at
                        ' positions 4, 2 and 3. Byte 5 set below is the byte count.
                        bytRxdData(4) = (intReadAddress And &HFF0000) >> 16
                        bytRxdData(2) = (intReadAddress And &HFF00) >> 8
                        bytRxdData(3) = (intReadAddress And &HFF)

                        tss_UserPrompt.Text = "Reading Address 0x" & Hex(intReadAddress)

                        ' When iCount is 0, nothing is sent and the loop keeps spinning until
                        ' g_blnLoopControl is cleared.
                        If iCount > 0 Then
                            bytRxdData(0) = &H99
                            bytRxdData(1) = &H4
                            ' The count of 16-byte records times 16 is at most 128, so it fits the
                            ' byte.
                            bytRxdData(5) = iCount * 16

                            strCmd = System.Text.Encoding.GetEncoding(gstrEncoding). _
                              GetChars(bytRxdData, 0, 6)
                            ' The expected read is the record bytes plus six more, while the
                            ' payload checked is only iCount * 16 characters.
                            RxdNumBytes = iCount * 16 + 6
                            srlPort.ReceivedBytesThreshold = 1
                            strRxd = TransmitSerial(strCmd)
                            If g_blnReceived And strRxd.Length = (iCount * 16) Then

                                strHex = ""
                                ' Each received character becomes two hex digits, so 8 records
                                ' yield 256 hex characters for FillEventLog.
                                For intIndex = 0 To strRxd.Length - 1

                                    'Take each character to hex
                                    strHex = strHex & Hex(CByte(Asc(strRxd.Substring(intIndex, 1)))).PadLeft(2, "0")
                                Next
                                FillEventLog(strHex, iCount)

                            Else

                                'Fail to read all Event Logs
                                'Break Read Loop Reload or Read Again
                                intReadAddress = intReadAddress + (iCount * 16)
                                ' Moving the address back by the batch size re-walks the same
                                ' records on the next pass.
                                blnRolledOver = False
                                ' Back at the master pointer, the retried block is again the first.
                                If intReadAddress = intMasterPointer Then blnFirstRead = True
                            End If


                        End If
                    End While

                Catch ex As Exception

                End Try

            End If


        Catch ex As Exception

        Finally
            tss_UserPrompt.Text = ""

        End Try
    End Sub

    ''' <summary>
    ''' Toggles reading on and off. A click made during ReadLog's DoEvents sets the flag False,
    ''' skips the If and resets the button, and the running ReadLog then leaves its loop.
    ''' </summary>
    Private Sub tsb_ReadLog_Click(sender As System.Object, e As System.EventArgs) Handles tsb_ReadLog.Click
        Try

            If Not MyUSBDeviceConnected Then

                'Read can not continue need to drop connection
                MessageBox.Show("Not connected to USB Device", "Read Error", MessageBoxButtons.OK)
                Exit Sub
            End If
            ' The Finally below always leaves the flag False and the button in its idle look,
            ' whichever way the click ended.
            g_blnLoopControl = Not g_blnLoopControl

            If g_blnLoopControl Then

                tsb_ReadLog.BackColor = Color.Red
                tsb_ReadLog.Text = "Stop Read"
                ReadLog()
            End If

        Catch ex As Exception

        Finally
            tsb_ReadLog.Text = "Read Log"
            tsb_ReadLog.BackColor = Color.Transparent
            g_blnLoopControl = False
        End Try
    End Sub

#End Region


#End Region
#Region "FileSave"




    ''' <summary>
    ''' Writes a header row, then one tab-separated line per event log item using its first six
    ''' subitems. An item with fewer subitems raises an exception in the inner Try; the file is
    ''' still flushed and closed, holding the rows written up to that point.
    ''' </summary>
    Public Sub WriteToTabFile()

        Dim strFileName As String = ""
        Dim intCount As Integer

        Dim strTempString(5) As String

        Try

            dlgSaveFile.Filter = "(*.txt)|*.txt"
            dlgSaveFile.DefaultExt = ""
            dlgSaveFile.FileName = ""

            If dlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then

                strFileName = dlgSaveFile.FileName

                ' FileMode.Create replaces any existing file of that name.
                Dim fs As New FileStream(strFileName, FileMode.Create)
                Dim sw As New StreamWriter(fs)

                Try

                    strTempString(0) = "Event ID"
                    strTempString(1) = "Event Description"
                    strTempString(2) = "Date/Time"
                    strTempString(3) = "Additional Information"
                    strTempString(4) = "Inputs/Outputs"
                    strTempString(5) = "EventString"
                    sw.WriteLine(String.Join(vbTab, strTempString))

                    For intCount = 0 To lstEventLog.Items.Count - 1

                        strTempString(0) = lstEventLog.Items(intCount).SubItems(0).Text
                        strTempString(1) = lstEventLog.Items(intCount).SubItems(1).Text
                        strTempString(2) = lstEventLog.Items(intCount).SubItems(2).Text
                        strTempString(3) = lstEventLog.Items(intCount).SubItems(3).Text
                        strTempString(4) = lstEventLog.Items(intCount).SubItems(4).Text
                        strTempString(5) = lstEventLog.Items(intCount).SubItems(5).Text

                        sw.WriteLine(String.Join(vbTab, strTempString))

                    Next


                Catch ex As Exception
                Finally
                    sw.Flush()
                    sw.Close()
                    fs.Close()

                End Try


            End If

        Catch ex As Exception
            MainError()

        Finally

            ' Resetting the shared dialog clears the filter and names set here before
            ' mnuSave_Click or another save uses it.
            dlgSaveFile.Reset()
        End Try

    End Sub


#End Region

#Region "USB Menu"


    Private Sub mnuFirmwareUpgrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFirmwareUpgrade.Click
        OrignalUpgrade()

    End Sub

    Private Sub mnuCOM_DropDownOpened(sender As System.Object, e As System.EventArgs)
        Try
            FillCOMMenu()

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "UI Control"

    ''' <summary>
    ''' Switches the event log between its maximized and normal layouts to match the window state; a
    ''' minimized window keeps its current layout.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If WindowState = FormWindowState.Maximized Then
            EventLogMax()
        ElseIf WindowState = FormWindowState.Normal Then
            EventLogMin()
        End If
        lstEventLog.Refresh()
    End Sub

#End Region

#Region "File IO"

    ''' <summary>
    ''' Writes a two-line header file using file number 1; the Catch closes that number again so a
    ''' failed write does not leave it open.
    ''' </summary>
    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click

        Dim strFileName As String = ""

        Try
            dlgSaveFile.Filter = "(*.Iprg|*.Iprg"

            If dlgSaveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                strFileName = dlgSaveFile.FileName

                FileOpen(1, strFileName, OpenMode.Output)
                ' WriteLine from the VB file functions writes each string enclosed in quotes.
                WriteLine(1, "DTMF Programmer")
                'Write Version Information
                WriteLine(1, "Version: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
                FileClose(1)

            End If

        Catch ex As Exception
            MainError()
            FileClose(1)
        End Try

    End Sub


#End Region

#Region "Fill ListView"
    ''' <summary>
    ''' Fills one row of each grid, the row chosen by g_bytNumberSelected, from the global settings
    ''' arrays and bit fields. Index 8 fills only the DTMF code in the output grid. On any
    ''' exception, blnError is set and the message is shown.
    ''' </summary>
    Public Sub FillListView(ByRef blnError As Boolean)
        Dim strData(8) As String
        Dim bytPointer As Byte = g_bytNumberSelected
        Dim bytGroup As Byte
        Dim bytBitTest As Byte

        blnError = False
        Try
            If g_bytNumberSelected = 8 Then

                'Populate Fill Only DTMF Code
                strData(7) = g_strDTMFCodes(bytPointer)
                DataGridViewOutput.Rows(bytPointer).Cells(7).Value = strData(7)


            Else
                'Populate InitOnState
                If ((g_bytInitState >> (bytPointer And &H7)) And &H1) Then

                    strData(1) = "High"
                Else
                    strData(1) = "Low"
                End If

                DataGridViewOutput.Rows(bytPointer).Cells(1).Value = strData(1)


                'Output Function
                If ((g_bytOutputFunction >> (bytPointer And &H7)) And &H1) = 1 Then

                    ' A pulse time of "0" marks a toggling output.
                    If g_strPulseTime(bytPointer) <> "0" Then

                        strData(2) = "Pulse"

                    Else

                        strData(2) = "Toggle"

                    End If

                Else

                    strData(2) = "None"

                End If

                DataGridViewOutput.Rows(bytPointer).Cells(2).Value = strData(2)


                'Pulse Time Gen2 New Data !!!!!
                strData(3) = g_strPulseTime(bytPointer)

                DataGridViewOutput.Rows(bytPointer).Cells(3).Value = strData(3)

                'Toggle Pin
                strData(4) = "none"
                ' A non-zero wait-for-input number is shown as a TB2 terminal, for example 4
                ' becomes TB2-4.
                If g_bytWaitForInput(bytPointer) Then
                    strData(4) = "TB2-" & g_bytWaitForInput(bytPointer).ToString
                End If

                DataGridViewOutput.Rows(bytPointer).Cells(4).Value = strData(4)

                ' The stored delay is scaled by 100 for display, so 5 shows as 500.
                strData(5) = (g_bytWaitForInputDelay(bytPointer) * 100).ToString

                DataGridViewOutput.Rows(bytPointer).Cells(5).Value = strData(5)

                'Error
                bytGroup = Math.Floor(bytPointer / 2)
                If bytPointer And &H1 Then

                    'Low
                    strData(6) = CStr(&HF And g_bytInputErrorMessage(bytGroup))
                Else
                    'Hi
                    strData(6) = CStr((&HF0 And g_bytInputErrorMessage(bytGroup)) >> 4)
                End If

                If strData(6) = "0" Then strData(6) = "none"

                DataGridViewOutput.Rows(bytPointer).Cells(6).Value = strData(6)

                'DTMF number
                strData(7) = g_strDTMFCodes(bytPointer)
                DataGridViewOutput.Rows(bytPointer).Cells(7).Value = strData(7)

                '#####################Input#######################

                'Get the Input Function for The Respective input group
                bytBitTest = (g_intInputFunction >> (bytPointer * 2)) And &H3

                Select Case bytBitTest
                    Case &H1 'Disable
                        strData(1) = "Disable Outputs"
                    Case &H2 'Repeat
                        strData(1) = "Repeat Announce"
                    Case &H3 'Both
                        strData(1) = "Both"
                    Case Else
                        strData(1) = "None"
                End Select
                DataGridViewInput.Rows(bytPointer).Cells(1).Value = strData(1)

                'Get the Active Level for the Input
                If ((g_bytActiveLevel >> (bytPointer And &H7)) And &H1) Then
                    strData(2) = "High"
                Else
                    strData(2) = "Low"
                End If
                DataGridViewInput.Rows(bytPointer).Cells(2).Value = strData(2)

                'Next Check all 8 outputs to see if output is assigned to input
                'Inputs 3 to 10

                strData(3) = ""


                For iCount = 0 To 7

                    ' Bit n of the row's disable mask sets the check box in column 3 + n, which
                    ' covers columns 3 to 10.
                    If g_bytOutputDisable(bytPointer) And (1 << iCount) Then

                        DataGridViewInput.Rows(bytPointer).Cells(3 + iCount).Value = True

                    Else
                        DataGridViewInput.Rows(bytPointer).Cells(3 + iCount).Value = False


                    End If
                Next

                strData(4) = g_strErrorMessage(bytPointer)

                ' Columns 11 and 12 are written only for non-zero values, so a zero leaves
                ' whatever the cell already held.
                If Not strData(4) = "0" Then
                    DataGridViewInput.Rows(bytPointer).Cells(11).Value = strData(4)
                End If

                strData(5) = g_bytRepeateMessageDelay(bytPointer).ToString

                If Not strData(5) = "0" Then
                    DataGridViewInput.Rows(bytPointer).Cells(12).Value = strData(5)
                End If

            End If

        Catch ex As Exception
            blnError = True
            MessageBox.Show(ex.Message)

        End Try

    End Sub
#End Region


#Region "DataGridView Input"

    ''' <summary>
    ''' Replaces a value the input grid rejects with a blank instead of showing the grid's default
    ''' error dialog.
    ''' </summary>
    Private Sub DataGridViewInput_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles DataGridViewInput.DataError

        'Give Blank Value to cell
        DataGridViewInput.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = ""

    End Sub

#End Region

#Region "Combo box grid DataGridViewOutput"

    Private Sub DataGridViewOutput_EditingControlShowing( _
       ByVal sender As Object, _
       ByVal e As DataGridViewEditingControlShowingEventArgs) _
       Handles DataGridViewOutput.EditingControlShowing

        ' TryCast gives Nothing for editors that are not combo boxes. Assigning editingComboBox
        ' hooks its SelectionChangeCommitted to the handler below.
        Me.editingComboBox = TryCast(e.Control, ComboBox)
    End Sub

    Private Sub DataGridViewOutput_CellEndEdit(ByVal sender As Object, _
       ByVal e As DataGridViewCellEventArgs) _
       Handles DataGridViewOutput.CellEndEdit

        Me.editingComboBox = Nothing
    End Sub

    ''' <summary>
    ''' Reacts as soon as a new entry is chosen, without waiting for the edit to end.
    ''' </summary>
    Private Sub DataGridViewOutput_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles editingComboBox.SelectionChangeCommitted


        If Not editingComboBox Is Nothing Then

            Try
                ' Only column 2, the output function, controls the pulse-time cell to its right.
                If DataGridViewOutput.CurrentCell.ColumnIndex = 2 Then

                    Dim CB As DataGridViewComboBoxCell = DataGridViewOutput.Rows(DataGridViewOutput.CurrentCell.RowIndex).Cells(3)
                    ' Choosing the third entry forces the pulse time to "0", locks the cell and
                    ' greys it out; any other entry unlocks it and makes it white again.
                    If editingComboBox.SelectedIndex = 2 Then
                        'Change to ReadOnly 
                        CB.Value = "0"
                        CB.ReadOnly = True
                        DataGridViewOutput(DataGridViewOutput.CurrentCell.ColumnIndex + 1, DataGridViewOutput.CurrentCell.RowIndex).Style.BackColor = System.Drawing.Color.LightGray


                    Else
                        CB.ReadOnly = False
                        DataGridViewOutput(DataGridViewOutput.CurrentCell.ColumnIndex + 1, DataGridViewOutput.CurrentCell.RowIndex).Style.BackColor = System.Drawing.Color.White


                    End If

                End If

            Catch ex As Exception


            End Try
        End If
    End Sub
#End Region

#Region "Mnu Support Site"
    Private Sub mnuSupportSite_Click(sender As System.Object, e As System.EventArgs) Handles mnuSupportSite.Click
        System.Diagnostics.Process.Start("http://www.vendor-support.example/DTMFController")

    End Sub
#End Region

#Region "Tab control selected index changed"

    ''' <summary>
    ''' On TabPage1 the maximize box is turned off and the event log returns to its compact layout;
    ''' other tabs allow maximizing again.
    ''' </summary>
    Private Sub tabDTMF_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles tabDTMF.SelectedIndexChanged

        If tabDTMF.SelectedTab.Name = "TabPage1" Then
            MaximizeBox = False
            EventLogMin()


        Else
            MaximizeBox = True


        End If
    End Sub
#End Region

#Region "Write Date Time to Processor"

    ''' <summary>
    ''' Sends the date and time only after a Yes confirmation.
    ''' </summary>
    Private Sub mnuSetDateTime_Click(sender As System.Object, e As System.EventArgs) Handles mnuSetDateTime.Click


        Dim intResponse As DialogResult

        intResponse = MessageBox.Show("Set Date/Time?", "Confirm", MessageBoxButtons.YesNo)

        If intResponse = DialogResult.Yes Then

            WriteDateTime()

        End If

    End Sub

#End Region

#Region "To Text"
    Private Sub tsb_toText_Click(sender As System.Object, e As System.EventArgs) Handles tsb_toText.Click
        WriteToTabFile()
    End Sub

#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally ensures the base form is disposed even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
