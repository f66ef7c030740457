Imports System.Management
Imports USBClassLibrary
Imports System.IO
Imports SimpleIO.SimpleIOClass
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.IO.IsolatedStorage


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    'declare variables
    '------------------



    Sub FillCOMMenu()
        ' Looks up every serial port that WMI's Win32_SerialPort class reports and points srlPort
        ' at any port whose plug-and-play ID starts with the fixed 21-character prefix. When
        ' several ports match, each later one overwrites the port name, so the last one listed
        ' wins. When none match, srlPort and the status text keep their old values. Any WMI or
        ' cast error is shown in a message box.
        Try

            Dim objEachUSBDevice As ManagementObject        'each usb is a separate object
            Dim strOneOfTheComPorts As String
            Dim blnSelectTheFirstOne As Boolean

            Dim objUSBDevicesFound As New ManagementObjectSearcher("SELECT *From Win32_SerialPort")   'find the USB objects
            Dim strCOMPortNumber As String
            strCOMPortNumber = ""
            blnSelectTheFirstOne = False
            'looks for USB ports
            '-------------------

            For Each objEachUSBDevice In objUSBDevicesFound.Get()     'select each serial port object
                strCOMPortNumber = objEachUSBDevice("PNPDeviceID")              'get the plug and play id of the serial port
                ' IDs shorter than 21 characters are skipped here, since Substring(0, 21) would
                ' throw on them.
                If strCOMPortNumber.Length >= 21 Then
                    If strCOMPortNumber.Substring(0, 21) = "USB\VID_04D8&PID_00DF" Then
                        ' DeviceID is the port name that srlPort opens later; setting it does not
                        ' open the port.
                        srlPort.PortName = objEachUSBDevice("DeviceID")
                        tsslStatus.Text = "Status: Connected"
                        blnSelectTheFirstOne = True
                        strOneOfTheComPorts = objEachUSBDevice("Description")
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes srlPort and shows the details held in VB's Err object, so it reports the error of the
    ''' Catch block that calls it.
    ''' </summary>
    Sub MainError()
        Dim strMessage As String

        ' Closing first means the next operation finds the port closed and opens it afresh.
        If srlPort.IsOpen Then
            srlPort.Close()
        End If


        strMessage = "Error completeing opperation" & Environment.NewLine & Environment.NewLine
        strMessage = strMessage & "Error details:" & Environment.NewLine
        strMessage = strMessage & "Error #" & Str(Err.Number) & Chr(13)
        strMessage = strMessage & Err.Description

        ' Only these two error numbers get the change-port hint and a leading carriage return.
        If Err.Number = 8006 Or Err.Number = 8010 Then
            strMessage = Chr(13) & strMessage & ". Change comport and retry."
        End If


        MessageBox.Show(strMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub


    ''' <summary>
    ''' Runs on a thread-pool thread whenever bytes arrive, while the send routines spin on the UI
    ''' thread watching g_blnReceived and g_dblTimer. g_blnReceived becomes True here. Each call
    ''' appends whatever is buffered to gstrRxd, so one reply may arrive over several calls.
    ''' Exceptions are swallowed.
    ''' </summary>
    Private Sub SrlPort_DataReceived(sender As System.Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles srlPort.DataReceived
        Try
            If (srlPort.IsOpen = False) Then     'end if no port open
                Exit Sub
            End If
            ' Each chunk moves the deadline of whichever wait loop is running 0.75 s further out;
            ' for example, a 1.5 s wait that receives two chunks can last up to 3 s.
            g_dblTimer = g_dblTimer + 0.75         'reset timer to keep it from timing out
            gstrRxd = gstrRxd & srlPort.ReadExisting              'read till a chracter is read
            ' The test uses >= so an over-long reply still ends the wait; TransmitSerial then
            ' rejects any length other than RxdNumBytes and retries.
            If gstrRxd.Length >= RxdNumBytes Then
                g_blnReceived = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Form1_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    ''' <summary>
    ''' Sets fixed pixel widths for the six log columns, 735 pixels in all, and returns the window
    ''' to normal size, which is how selecting TabPage1 undoes a maximized window.
    ''' </summary>
    Sub EventLogMin()

        lstEventLog.Columns(0).Width = 67
        lstEventLog.Columns(1).Width = 131
        lstEventLog.Columns(2).Width = 145
        lstEventLog.Columns(3).Width = 152
        lstEventLog.Columns(4).Width = 113
        lstEventLog.Columns(5).Width = 127
        Me.WindowState = FormWindowState.Normal


    End Sub
    ''' <summary>
    ''' Scales each column to a fixed share of the form width. The shares add up to 0.996, so a
    ''' 1000-pixel form gives 93, 196, 177, 205, 153 and 172 pixels. The Double products are rounded
    ''' when assigned to Width.
    ''' </summary>
    Sub EventLogMax()
        Dim intStartWidth As Integer = Me.Width
        lstEventLog.Columns(0).Width = 0.093 * intStartWidth
        lstEventLog.Columns(1).Width = 0.196 * intStartWidth
        lstEventLog.Columns(2).Width = 0.177 * intStartWidth
        lstEventLog.Columns(3).Width = 0.205 * intStartWidth
        lstEventLog.Columns(4).Width = 0.153 * intStartWidth
        lstEventLog.Columns(5).Width = 0.172 * intStartWidth

    End Sub

    ''' <summary>
    ''' Empties slots 0 to 7 of the DTMF code and pulse time arrays. It uses the shared
    ''' g_bytNumberSelected as its counter and leaves it at 8.
    ''' </summary>
    Sub InitVariables()
        g_bytNumberSelected = 0
        Do While g_bytNumberSelected <= 7
            g_strDTMFCodes(g_bytNumberSelected) = ""
            g_strPulseTime(g_bytNumberSelected) = ""
            g_bytNumberSelected = g_bytNumberSelected + 1
        Loop
    End Sub

    ''' <summary>
    ''' Column 7 holds the DTMF code. Assigning its text box editor to txtNumeric attaches the
    ''' KeyPress filter below. The other EditingControlShowing handler for this grid also runs on
    ''' the same event.
    ''' </summary>
    Private Sub DataGridViewOutput_DTMFEditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles DataGridViewOutput.EditingControlShowing
        If CType(sender, DataGridView).CurrentCellAddress.X = 7 Then     'check which cell is selecte and set it as an DataGridViewTextBoxEditingControl
            txtNumeric = CType(DataGridViewOutput.EditingControl, DataGridViewTextBoxEditingControl)
        End If
    End Sub

    ''' <summary>
    ''' Accepts digits and asterisks while the text has fewer than 12 characters, and backspace at
    ''' any length. This matches the 12-character code slots that ReadReceiveString reads. For
    ''' example, with 12 characters entered, typing 5 is dropped but backspace still deletes.
    ''' </summary>
    Private Sub txtNumeric_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtNumeric.KeyPress
        Dim intKeyCode As Integer = Asc(e.KeyChar)
        Dim booleanAllowAnotherChar As Boolean = False
        If txtNumeric.TextLength < 12 Then              'only accept numbers and an asterisk
            If intKeyCode >= 48 And intKeyCode <= 57 Then booleanAllowAnotherChar = True
            If intKeyCode = 42 Then booleanAllowAnotherChar = True
        End If
        If intKeyCode = 8 Then booleanAllowAnotherChar = True
        If booleanAllowAnotherChar = False Then e.Handled = True     'ignores if not a number or an asterisk or the backspace
    End Sub

    ''' <summary>
    ''' Builds the nine output rows: rows 0 to 7 are numbered 1 to 8 and get combo lists, and a
    ''' ninth row labelled Q takes only a DTMF code. Each combo cell gets its own item list, and
    ''' values that FillListView writes must match these strings exactly.
    ''' </summary>
    Sub AddOutputGridview()
        Dim i As Integer
        Dim j As Integer
        Dim dgvComboBoxCell As DataGridViewComboBoxCell
        Dim intNumber As Integer

        intNumber = 0
        For i = 0 To 7
            DataGridViewOutput.Rows.Add()
            DataGridViewOutput.Rows(i).Cells(0).Value = (i + 1).ToString
            dgvComboBoxCell = DirectCast(DataGridViewOutput.Rows(i).Cells(1), DataGridViewComboBoxCell)
            dgvComboBoxCell.Items.Add("Low")
            dgvComboBoxCell.Items.Add("High")
            dgvComboBoxCell = DirectCast(DataGridViewOutput.Rows(i).Cells(2), DataGridViewComboBoxCell)
            dgvComboBoxCell.Items.Add("None")
            dgvComboBoxCell.Items.Add("Pulse")
            dgvComboBoxCell.Items.Add("Toggle")
            dgvComboBoxCell = DirectCast(DataGridViewOutput.Rows(i).Cells(3), DataGridViewComboBoxCell)
            ' The pulse time list runs from 0 to 500 in steps of 50 (11 items), then from 600 to
            ' 15000 in steps of 100 (145 items).
            intNumber = 0
            For j = 0 To 10
                dgvComboBoxCell.Items.Add(intNumber.ToString)
                intNumber = intNumber + 50
            Next
            intNumber = 600
            For j = 0 To 144
                dgvComboBoxCell.Items.Add(intNumber.ToString)
                intNumber = intNumber + 100
            Next
            dgvComboBoxCell = DirectCast(DataGridViewOutput.Rows(i).Cells(4), DataGridViewComboBoxCell)
            ' These "TB2-n" strings are the format FillListView writes into this column.
            dgvComboBoxCell.Items.Add("none")
            For j = 1 To 8
                dgvComboBoxCell.Items.Add("TB2" & "-" & j.ToString)
            Next
            dgvComboBoxCell = DirectCast(DataGridViewOutput.Rows(i).Cells(5), DataGridViewComboBoxCell)
            ' This list has 101 items, 0 to 10000 in steps of 100, matching FillListView's stored
            ' value times 100.
            intNumber = 0
            For j = 0 To 100
                dgvComboBoxCell.Items.Add(intNumber.ToString)
                intNumber = intNumber + 100
            Next
            dgvComboBoxCell = DirectCast(DataGridViewOutput.Rows(i).Cells(6), DataGridViewComboBoxCell)
            dgvComboBoxCell.Items.Add("none")
            For j = 1 To 8
                dgvComboBoxCell.Items.Add(j.ToString)
            Next
        Next
        DataGridViewOutput.Rows.Add()
        ' After the For loop above finishes, i is 8, so this labels the ninth row.
        DataGridViewOutput.Rows(i).Cells(0).Value = "Q"
        ' Columns 1 to 6 of the Q row are locked and greyed, leaving column 7, the DTMF code,
        ' editable.
        For i = 1 To 6
            DataGridViewOutput.Rows(8).Cells(i).ReadOnly = True
            DataGridViewOutput.Rows(8).Cells(i).Style.BackColor = Color.LightGray
        Next
        DataGridViewOutput.Font = New Font("Arial", 10, FontStyle.Regular)
    End Sub
    ''' <summary>
    ''' Builds eight input rows numbered 1 to 8. Columns 3 to 10 get no items here; FillListView
    ''' sets them to True or False.
    ''' </summary>
    Sub AddInputGridview()
        Dim i As Integer
        Dim j As Integer
        Dim dgvComboBoxCell As DataGridViewComboBoxCell

        For i = 0 To 7
            DataGridViewInput.Rows.Add()
            DataGridViewInput.Rows(i).Cells(0).Value = (i + 1).ToString
            dgvComboBoxCell = DirectCast(DataGridViewInput.Rows(i).Cells(1), DataGridViewComboBoxCell)
            ' These are the four texts that FillListView writes for input function codes 0 to 3.
            dgvComboBoxCell.Items.Add("None")
            dgvComboBoxCell.Items.Add("Disable Outputs")
            dgvComboBoxCell.Items.Add("Repeat Announce")
            dgvComboBoxCell.Items.Add("Both")
            dgvComboBoxCell = DirectCast(DataGridViewInput.Rows(i).Cells(2), DataGridViewComboBoxCell)
            dgvComboBoxCell.Items.Add("Low")
            dgvComboBoxCell.Items.Add("High")

            dgvComboBoxCell = DirectCast(DataGridViewInput.Rows(i).Cells(11), DataGridViewComboBoxCell)
            For j = 1 To 8
                dgvComboBoxCell.Items.Add(j.ToString)
            Next
            dgvComboBoxCell = DirectCast(DataGridViewInput.Rows(i).Cells(12), DataGridViewComboBoxCell)
            ' This list has 61 items, 0 to 60. FillListView writes the repeat delay into this
            ' column, and a value that matches no item raises DataError, which
            ' DataGridViewInput_DataError answers by blanking the cell.
            For j = 0 To 60
                dgvComboBoxCell.Items.Add(j.ToString)
            Next
        Next
        DataGridViewInput.Font = New Font("Arial", 10, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Startup order matters. The grids are built before anything fills them, the port encoding is
    ''' set before any transfer, and USBPort and ListOfUSBDeviceProperties exist before
    ''' CheckUSBDevice runs. Any failure goes to MainError.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Dim dblContiueTime As Double
            ' Pumps messages for half a second before any setup.
            dblContiueTime = DateAndTime.Timer + 0.5
            Do
                'wait long enough for any trailing data
                Application.DoEvents()
            Loop Until dblContiueTime < DateAndTime.Timer

            AddOutputGridview()
            AddInputGridview()
            Me.Text = "Prirerel TR-80 Programmer" & Space(3) & "- Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

            ' ReadLog builds its command strings from bytes with the same gstrEncoding, so they
            ' are written out through the encoding that built them.
            srlPort.Encoding = System.Text.Encoding.GetEncoding(gstrEncoding)
            InitMCP2200(MyDeviceVID, MyDevicePID)

            RegisterDeviceNotifications()
            InitVariables()
            USBPort = New USBClass 'init USBclass
            'some variable that need to be here and filled with both USBClass and programmer
            ListOfUSBDeviceProperties = New List(Of USBClass.DeviceProperties)

            ' Passes the form's window handle so device arrival and removal messages reach this
            ' form.
            USBPort.RegisterForDeviceChange(True, Me.Handle)  'register for device event when device connected or disconacted
            CheckUSBDevice() 'check if there is an device connected
        Catch ex As Exception
            MainError()
        End Try
       
    End Sub

    ''' <summary>
    ''' Clears pin 0 and then sets it, busy-waiting 150 ms after each step. The waits block the UI
    ''' thread and process no messages.
    ''' </summary>
    Sub ResetMicroprocessor()
        ClearPin(0)
        Dim dblStart As Double = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= dblStart
        SetPin(0)
        dblStart = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= dblStart
    End Sub
    
    ''' <summary>
    ''' Sends the same pulse as ResetMicroprocessor but sets pin 1 first. It waits on the shared
    ''' g_dblTimer, so data arriving during the wait stretches it by 0.75 s per chunk.
    ''' </summary>
    Sub ResetMCU()
        ClearPin(0)
        SetPin(1)
        g_dblTimer = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= g_dblTimer
        SetPin(0)
        g_dblTimer = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= g_dblTimer
    End Sub

    ''' <summary>
    ''' Toggles pins 0 and 1 around a two-step exchange on the port, then closes the port. Each step
    ''' clears the buffers, writes strTxd(i) and waits up to 1.5 s for g_blnReceived, but a missing
    ''' reply is not checked. RxdNumBytes is not set here, so a reply counts as received only once
    ''' it reaches the value the caller set.
    ''' </summary>
    Sub ProtectFlash()

        Dim strTxd(3) As String 'transmit buffer
        Dim i As Integer

        strTxd(0) = Chr(&H80)
        strTxd(1) = ""


        ClearPin(0)
        ClearPin(1)
        g_dblTimer = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= g_dblTimer
        SetPin(0)
        g_dblTimer = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= g_dblTimer

        ' A threshold of 1 raises DataReceived for every byte.
        srlPort.ReceivedBytesThreshold = 1
        If srlPort.IsOpen = False Then srlPort.Open()       'open the port


        For i = 0 To 1
            Application.DoEvents()
            g_blnReceived = False
            With srlPort
                .DiscardInBuffer()
                .DiscardOutBuffer()
            End With
            gstrRxd = ""
            srlPort.Write(strTxd(i))


            g_dblTimer = DateAndTime.Timer + 1.5

            ' There is no DoEvents here, yet g_blnReceived can still change, because DataReceived
            ' runs on another thread.
            Do
            Loop Until DateAndTime.Timer >= g_dblTimer Or g_blnReceived = True

        Next

        ClearPin(0)
        SetPin(1)
        g_dblTimer = DateAndTime.Timer + 0.15
        Do
        Loop Until DateAndTime.Timer >= g_dblTimer
        SetPin(0)
    
        
        'close serial 
        '---------------
        If srlPort.IsOpen Then srlPort.Close()       'close the port
        '---------------
    End Sub


 
    Private Sub btnProtectFlash_Click(sender As System.Object, e As System.EventArgs)
        ProtectFlash()
    End Sub

    ''' <summary>
    ''' Sends one string as it is, with no CRC added, and waits for a reply, trying at most three
    ''' times (bytAttemp 0, 1 and 2). A success returns gstrRxd and leaves the port open for the
    ''' next record. After three failures it shows an error and returns an empty string.
    ''' </summary>
    Function SerialUpgrade(ByVal strTxData As String) As String
        Dim bytAttemp As Byte

        bytAttemp = 0

        ' Clearing both buffers on each try keeps bytes from a failed attempt out of the next
        ' reply.
        Do
            If srlPort.IsOpen = False Then srlPort.Open()       'open the port
            With srlPort
                .DiscardInBuffer()
                .DiscardOutBuffer()
            End With
            g_blnReceived = False
            gstrRxd = ""
            srlPort.Write(strTxData)

            ' The wait is up to 1.5 s, stretched by 0.75 s for each chunk DataReceived handles.
            Dim dblTimeout As Double = DateAndTime.Timer + 1.5
            Do
            Loop Until DateAndTime.Timer >= dblTimeout Or g_blnReceived = True


            If g_blnReceived = True Then


                Return gstrRxd

            End If

            bytAttemp = bytAttemp + 1
        Loop Until bytAttemp > 2
        MessageBox.Show("communication Error", "Communication Error", MessageBoxButtons.OK)
        Return ""
    End Function

    ''' <summary>
    ''' Runs the firmware upgrade started from the menu. It picks a file, runs ProtectFlash, sends
    ''' five fixed command strings, decrypts and parses the file into byte records, sends each
    ''' record through SerialUpgrade, then runs ProtectFlash again. Every exit, including a
    ''' cancelled dialog and any exception, runs the Finally. The Finally reports success only if
    ''' blnPass was set, re-enables the form, resets the MCU and closes the port.
    ''' </summary>
    Sub OrignalUpgrade()

        Dim strFileRecord As String
        Dim blnMoreText As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim intNumberOfRecords As Integer
        Dim strComStatus As String
        Dim strFileData As String
        Dim strFileName As String
        Dim bytByteValue As Byte
        Dim strTxd(2000) As String
        Dim blnPass As Boolean


        blnPass = False
        Try
            Me.Enabled = False


            tss_UserPrompt.Text = "Upgrading Firmware.."


            OpenFileDialog1.Filter = "(*.ifrm)|*.ifrm"

            If (OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK) Then

                strFileName = OpenFileDialog1.FileName
                ' FileClose with no argument closes every file opened through VB's FileOpen.
                FileClose()
            Else
                Exit Sub
            End If

            ' One byte is enough to count as a reply for every exchange in the upgrade.
            RxdNumBytes = 1

            strTxd(0) = Chr(&H80)
            strTxd(1) = ""
            strTxd(2) = Chr(&H80)
            strTxd(3) = Chr(0) & Chr(0) & Chr(240) & Chr(0) & Chr(&H22) & Chr(0) & Chr(0) & Chr(210)
            strTxd(4) = Chr(1) & Chr(2) & Chr(160) & Chr(0)
            For i = 0 To 28
                strTxd(4) = strTxd(4) & Chr(0)
            Next
            strTxd(4) = strTxd(4) & Chr(163)
            strTxd(5) = Chr(2)
            For i = 0 To 31
                strTxd(5) = strTxd(5) & Chr(0)
            Next
            strTxd(5) = strTxd(5) & Chr(2)
            strTxd(6) = Chr(0) & Chr(1) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(1)


            ' ProtectFlash pulses the pins and closes the port, so the port is reopened just
            ' below.
            ProtectFlash() 'un protect flash

            srlPort.ReceivedBytesThreshold = 1 'set number of bytes before a data received event

            If srlPort.IsOpen = False Then srlPort.Open()       'open the port for access
            With srlPort
                .DiscardInBuffer()
                .DiscardOutBuffer()
            End With

            'send starting line to the microprocesor
            '----------------------------------------
            For i = 2 To 6
                ' Each fixed command must get a reply within 1.5 s; otherwise the upgrade stops
                ' and the Finally reports failure.
                g_blnReceived = False
                gstrRxd = ""
                srlPort.Write(strTxd(i))
                g_dblTimer = DateAndTime.Timer + 1.5
                Do
                Loop Until DateAndTime.Timer >= g_dblTimer Or g_blnReceived = True
                If Not g_blnReceived Then
                    MessageBox.Show("communication Error", "Communication Error", MessageBoxButtons.OK)
                    Exit Sub
                End If
            Next


            Dim strInputData As String = ""
            Dim strHexRead As String
            Dim strMyPassword As String = ""
            Dim strMySalt As String = ""
            Dim objPinnedHandle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(strMyPassword, GCHandleType.Pinned)
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
            des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(strMyPassword)
            des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(strMySalt)

            ' The whole file is decrypted and read into strInputData before any record is parsed.
            Dim file1 As New System.IO.FileStream(strFileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim decrypt1 As System.Security.Cryptography.ICryptoTransform = des.CreateDecryptor()

            Dim decrypt_stream1 As New System.Security.Cryptography.CryptoStream(file1, decrypt1, System.Security.Cryptography.CryptoStreamMode.Read)
            Dim objReader As New System.IO.StreamReader(decrypt_stream1)
            strInputData = objReader.ReadToEnd()

            Dim strFileData1 As String
            j = 0
            intNumberOfRecords = 0
            blnMoreText = True

            ' Walks strInputData one character at a time. A carriage return ends a record, and the
            ' j + 2 step skips the character after it. The loop ends through the Exit Do below or
            ' an exception.
            Do
                strFileData = ""
                strFileData1 = ""
                While True
                    strFileRecord = strInputData.Substring(j, 1)
                    If strFileRecord = Chr(13) Then 'we have reache the end of a line
                        'take the colon out of strachfilerecord
                        strFileData = strFileData1.Substring(1, strFileData1.Length - 2)
                        ' Resizing to the record count discards the fixed commands already sent
                        ' and the spare slots; record n is stored at index n.
                        ReDim Preserve strTxd(intNumberOfRecords)
                        strTxd(intNumberOfRecords) = ""
                        ' The first and last characters of the line are dropped, and the rest is
                        ' read as hex pairs, each turned into one character. An odd leftover
                        ' character is skipped. For example, "01A0F" becomes the two characters
                        ' with codes 0x01 and 0xA0.
                        For i = 0 To strFileData.Length - 2 Step 2
                            'convert ascii to hex string
                            bytByteValue = Val("&h" & strFileData.Substring(i, 2))
                            strTxd(intNumberOfRecords) = strTxd(intNumberOfRecords) & Chr(bytByteValue)
                        Next


                        ' Parsing ends when the carriage return is second to last, so the file
                        ' must end with that carriage return and one more character; otherwise
                        ' Substring runs past the end and throws. Exit Do skips the count
                        ' increment, so intNumberOfRecords ends as the index of the last record:
                        ' three lines give indices 0 to 2 and a count of 2.
                        If j = strInputData.Length - 2 Then Exit Do 'last line of the file
                        j = j + 2
                        Exit While
                    Else
                        j = j + 1
                        strFileData1 = strFileData1 & strFileRecord
                    End If
                End While
                intNumberOfRecords = intNumberOfRecords + 1
            Loop Until blnMoreText = False

            'clean up file
            '--------------
            j = j + 1
            objReader.Close()
            objReader.Dispose()
            strHexRead = CInt(objPinnedHandle.AddrOfPinnedObject())
            ZeroMemory(strHexRead, (strMyPassword.Length * 2))
            objPinnedHandle.Free()
            i = intNumberOfRecords


            srlPort.ReceivedBytesThreshold = 1 'set number of bytes before a data received event
            If srlPort.IsOpen = False Then srlPort.Open()       'open the port for access


            ' Sends records 0 through i inclusive. Each record must get back exactly "U"; any
            ' other reply stops the upgrade, including the empty string SerialUpgrade returns
            ' after three failures.
            For j = 0 To i
                ' For example, with i = 4, j = 1 shows 25%.
                tss_UserPrompt.Text = "  Upgrading Firmware..  " & CInt(j / i * 100).ToString & "%"
                Application.DoEvents()
                strComStatus = SerialUpgrade(strTxd(j))
                If strComStatus = "U" Then
                Else
                    Exit Sub
                End If
            Next

            ' Runs the same pin and command sequence as before the transfer.
            ProtectFlash()
            blnPass = True

        Catch ex As Exception

        Finally

            ' blnPass is set only after the last record and the closing ProtectFlash. A cancel, a
            ' missing reply, a rejected record or an exception all show the unsuccessful message.
            If blnPass Then
                tss_UserPrompt.Text = "Firmware Upgrade Complete.."
            Else
                tss_UserPrompt.Text = "Firmware Upgrade unsuccessful.."
            End If
            Me.Enabled = True

            'reset microprocessor
            '---------------------
            ResetMCU()
            'close serial 
            '---------------
            If srlPort.IsOpen Then srlPort.Close()       'close the port
        End Try

    End Sub

    ''' <summary>
    ''' Returns the byte as eight binary digits, most significant first. For 5, only the 4 and 1
    ''' positions match, giving "00000101".
    ''' </summary>
    Function BitSet(ByVal bytDecByte As Byte) As String
        Dim i As Byte
        Dim bytBitPos As Byte
        Dim bytValueEntered As Byte
        Dim strReturnValue As String
        bytBitPos = 128
        bytValueEntered = bytDecByte
        strReturnValue = "00000000"
        For i = 1 To 8
            If bytValueEntered >= bytBitPos Then
                Mid(strReturnValue, i, 1) = "1"
                bytValueEntered = bytValueEntered - bytBitPos
            End If
            bytBitPos = bytBitPos / 2
        Next
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Shifts the byte right by one bit: the incoming carry becomes bit 7, and the old bit 0
    ''' becomes the outgoing carry. For example, 0x03 with a carry in gives 0x81 with a carry out.
    ''' </summary>
    Function ShiftRight(ByVal bytHexByte As Byte, ByRef blnCarry As Boolean) As Integer
        Dim bytShiftedByte As Byte
        bytShiftedByte = Int(bytHexByte / 2)
        If blnCarry Then bytShiftedByte = bytShiftedByte + 128
        If BitSet(bytHexByte).Substring(7, 1) = "1" Then
            blnCarry = True
        Else
            blnCarry = False
        End If
        Return bytShiftedByte
    End Function

    ''' <summary>
    ''' Computes a reflected CRC-16 with polynomial 0xA001 and start value 0xFFFF, returned low byte
    ''' first. bytCRC(1) is the high byte and bytCRC(2) the low byte; index 0 of each array is not
    ''' used.
    ''' </summary>
    Sub CRC16(ByVal strHexData As String, ByRef strCRCCode As String)
        Dim i As Byte
        Dim j As Byte
        Dim k As Byte
        Dim bytLastIndex As Byte
        Dim bytPoly(2) As Byte
        Dim bytCRC(2) As Byte
        Dim blnCarry As Boolean

        ' bytLastIndex is a Byte, so an empty string makes it -1, which throws an overflow.
        bytLastIndex = strHexData.Length - 1
        'Init  start value
        '------------------
        For i = 1 To 2
            bytCRC(i) = &HFF
        Next
        bytPoly(1) = &HA0
        bytPoly(2) = &H1
        For i = 0 To bytLastIndex
            ' k first carries the character's code into the XOR and is then reused as the byte
            ' counter below.
            k = Asc(strHexData.Substring(i, 1))
            bytCRC(2) = k Xor bytCRC(2)
            ' Each character takes eight one-bit shifts. The high byte shifts first with a zero
            ' carry in, its bit 0 passes into bit 7 of the low byte, and the bit leaving the low
            ' byte decides whether the polynomial is XORed in.
            For j = 1 To 8
                For k = 1 To 2
                    bytCRC(k) = ShiftRight(bytCRC(k), blnCarry)
                Next
                If blnCarry Then
                    For k = 1 To 2
                        bytCRC(k) = bytPoly(k) Xor bytCRC(k)
                    Next
                End If
                ' Clearing the carry makes the next shift of the high byte start with a zero.
                blnCarry = False
            Next
        Next
        ' The low byte goes first.
        strCRCCode = Chr(bytCRC(2)) & Chr(bytCRC(1))
    End Sub

    ''' <summary>
    ''' Closes the port, appends the CRC and retries until a reply of exactly RxdNumBytes characters
    ''' arrives. After four failed tries it shows a message and returns an empty string. A good
    ''' reply loses its first four and last two characters, so RxdNumBytes must be at least 6; for
    ''' ReadLog's pointer request, 9 characters become 3. The Finally closes the port on every path,
    ''' and g_blnReceived stays True only after a success, which ReadLog checks.
    ''' </summary>
    Function TransmitSerial(ByVal strTxd As String) As String    'transmit a string with its CRC and return the reply
        Dim bytAttemp As Byte
        Dim strCRCCode As String

        strCRCCode = ""
        bytAttemp = 0
        Try
            If srlPort.IsOpen Then     'close the port if open
                srlPort.Close()
            End If

            g_blnReceived = False
            srlPort.ReceivedBytesThreshold = 1 'set number of bytes before a dat received event
            CRC16(strTxd, strCRCCode)
            strTxd = strTxd & strCRCCode
            ' DataReceived sets g_blnReceived to True, and the else branch below sets it back to
            ' False when the length is wrong. So this loop ends only on a good reply or through
            ' the return after four tries.
            Do Until g_blnReceived 'keep trying till get a response
                'display error after 4 attemps
                If bytAttemp >= 4 Then
                    If srlPort.IsOpen Then     'close the port if open
                        srlPort.Close()
                    End If

                    MessageBox.Show("error", "error", MessageBoxButtons.OK)
                    Return ""
                End If

                If srlPort.IsOpen = False Then srlPort.Open()       'open the port for access
                With srlPort
                    .DiscardInBuffer()
                    .DiscardOutBuffer()
                End With

                gstrRxd = ""
                srlPort.Write(strTxd)
                ' Spins until the driver's write buffer is empty before the reply timer starts.
                Do Until srlPort.BytesToWrite <= 0
                Loop
                g_dblTimer = DateAndTime.Timer + 1
                ' DoEvents lets other UI events run during the wait, including a Read Log click
                ' that stops ReadLog.
                Do
                    Application.DoEvents()

                Loop Until DateAndTime.Timer >= g_dblTimer Or g_blnReceived = True
                If g_blnReceived = True And gstrRxd.Length = RxdNumBytes Then
                    gstrRxd = gstrRxd.Substring(4, gstrRxd.Length - 6)
                Else
                    g_blnReceived = False 'a reply of the wrong length is tried again
                    bytAttemp = bytAttemp + 1 'increment attemps
                End If

            Loop
            Return gstrRxd


        Catch ex As Exception
            Return ""
        Finally
            If srlPort.IsOpen Then     'close the port if open
                srlPort.Close()
            End If

        End Try


    End Function
    ''' <summary>
    ''' Unpacks a settings reply of at least 128 characters into the shared arrays and
    ''' cmbInterDigit. It holds nine 12-character DTMF slots at 0 to 107, eight pulse times at 108
    ''' to 123, the init state and output function at 124 and 125, and the inter-digit delay at 126
    ''' and 127. A shorter string throws, and the empty Catch leaves set every field parsed before
    ''' that point.
    ''' </summary>
    Sub ReadReceiveString(ByVal strRxData As String)
        Dim i As Integer
        Dim j As Integer
        Dim bytValue As Byte
        Dim strString As String
        Dim strPadback As String
        Dim dblPulsetime As Double
        g_bytNumberSelected = 0

        Try
            'dtmfcodes
            '----------
            For i = 0 To 8
                strString = strRxData.Substring(i * 12, 12)
                strPadback = ""
                For j = 0 To 11
                    ' Code 10 becomes "0", code 11 becomes an asterisk, 255 ends the code early,
                    ' and other codes are written in hex. For example, bytes 1, 10, 11, 255 give
                    ' "10*".
                    bytValue = Asc(strString.Substring(j, 1))
                    If bytValue = 10 Then bytValue = 0
                    If bytValue = 255 Then Exit For
                    If bytValue = 11 Then
                        strPadback = strPadback & "*"
                    Else
                        strPadback = strPadback & Hex(bytValue)
                    End If
                Next
                g_strDTMFCodes(g_bytNumberSelected) = strPadback
                g_bytNumberSelected += 1
            Next


            'pulsetime
            '----------
            strString = strRxData.Substring(108, 16)
            g_bytNumberSelected = 0
            For i = 0 To 7
                ' Each pulse time is two characters, high byte first, in units of 10 ms: 0x01 and
                ' 0x2C give 300, stored as "3000". FillListView puts this text in a combo cell, so
                ' it must be one of the pulse time items.
                strPadback = strString.Substring(i * 2, 2)
                bytValue = Asc(strPadback.Substring(0, 1))
                dblPulsetime = bytValue
                dblPulsetime = dblPulsetime << 8
                bytValue = Asc(strPadback.Substring(1, 1))
                dblPulsetime = dblPulsetime + bytValue
                dblPulsetime = dblPulsetime * 10 'multiply by 10 to get time in ms
                g_strPulseTime(i) = dblPulsetime.ToString
                g_bytNumberSelected += 1
            Next

            'initstate and output function
            '------------------------------
            strString = strRxData.Substring(124, 2) 'get initstate and output function

            ' These are single bytes whose bit n belongs to output n, as FillListView reads them.
            g_bytInitState = Asc(strString.Substring(0, 1))
            g_bytOutputFunction = Asc(strString.Substring(1, 1))

            'inter digit delay
            '------------------
            strString = strRxData.Substring(126, 2) 'interdigit delay, only 0-254 allowed (there is no 255) 

            ' The delay is high byte first, in 5 ms units: 0x00 and 0xC8 give 200, shown as 1
            ' second.
            bytValue = Asc(strString.Substring(0, 1))
            dblPulsetime = bytValue
            dblPulsetime = dblPulsetime << 8
            bytValue = Asc(strString.Substring(1, 1))
            dblPulsetime = dblPulsetime + bytValue
            dblPulsetime = dblPulsetime * 0.005 'multiply by 5ms to get time in seconds

            If dblPulsetime <> 0 Then ' set interdigit delay in combobox
                cmbInterDigit.Text = dblPulsetime.ToString
            Else
                cmbInterDigit.Text = "0"
            End If

        Catch ex As Exception
        End Try
    End Sub


End Class
