Imports System.IO

''' <summary>The main window, the unit's plugging and the window's size.</summary>
Public Class WindowTests

    ''' <summary>
    ''' Checks the window's starting state by reading grid cells by row and column index, so
    ''' reordering rows or columns in the form changes which cells these lines reach.
    ''' </summary>
    <Fact>
    Public Sub Start_OpensTheTitledWindowWithBothGridsFilled()
        Using bench As New Bench()
            bench.Run(Sub(form)
                          Assert.Equal("Prirerel TR-80 Programmer   - Version 1.0.0", form.Text)
                          Assert.Equal("Status: Disconnected", form.tsslStatus.Text)
                          Dim outputs = form.DataGridViewOutput.Rows
                          ' The output grid has eight numbered rows plus a ninth labelled Q, with
                          ' the label in column 0.
                          Assert.Equal({"1", "2", "3", "4", "5", "6", "7", "8", "Q"}, outputs.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)))
                          Assert.Equal({"None", "Pulse", "Toggle"}, CType(outputs(0).Cells(2), DataGridViewComboBoxCell).Items.Cast(Of String))
                          Assert.Equal(156, CType(outputs(7).Cells(3), DataGridViewComboBoxCell).Items.Count)
                          ' The Q row's column 2 is read-only, unlike the first row, whose column
                          ' 2 offers None, Pulse and Toggle.
                          Assert.True(outputs(8).Cells(2).ReadOnly)
                          Dim inputs = form.DataGridViewInput.Rows
                          Assert.Equal(8, inputs.Count)
                          Assert.Equal({"None", "Disable Outputs", "Repeat Announce", "Both"}, CType(inputs(7).Cells(1), DataGridViewComboBoxCell).Items.Cast(Of String))
                          ' The length of this input column's list is pinned, so adding or
                          ' removing a choice fails the test.
                          Assert.Equal(61, CType(inputs(0).Cells(12), DataGridViewComboBoxCell).Items.Count)
                      End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Drives the connection status only through the devices file the bench exposes.
    ''' </summary>
    <Fact>
    Public Sub Plugging_TheStatusFollowsTheDeviceList()
        Using bench As New Bench()
            ' The file is written before Run, so a device is listed when the form starts, and the
            ' form is expected to copy the line's last field into srlPort.
            File.WriteAllText(bench.DevicesFile, "04D8 F268 localhost:5000" & vbLf)
            bench.Run(Sub(form)
                          Assert.Equal("Status: Connected", form.tsslStatus.Text)
                          Assert.Equal("localhost:5000", form.srlPort.PortName)
                          ' Emptying the file removes the device, and the status changes later, so
                          ' the test waits through Bench.WaitFor instead of asserting at once.
                          File.WriteAllText(bench.DevicesFile, "")
                          Bench.WaitFor(Function() form.tsslStatus.Text = "Status: Disconnected")
                          Assert.Equal("Status: Disconnected", form.tsslStatus.Text)
                          ' A different port name shows that reconnecting reads the new entry and
                          ' does not reuse port 5000.
                          File.WriteAllText(bench.DevicesFile, "04D8 F268 localhost:5001" & vbLf)
                          Bench.WaitFor(Function() form.tsslStatus.Text = "Status: Connected")
                          Assert.Equal("Status: Connected", form.tsslStatus.Text)
                          Assert.Equal("localhost:5001", form.srlPort.PortName)
                      End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' The maximize box is offered only on the event-log tab.
    ''' </summary>
    <Fact>
    Public Sub Tabs_EventLogAllowsMaximizing_ParametersTurnsItOffAndRestoresTheColumns()
        Using bench As New Bench()
            bench.Run(Sub(form)
                          Assert.False(form.MaximizeBox)
                          form.tabDTMF.SelectedTab = form.TabPage2
                          Assert.True(form.MaximizeBox)
                          ' Widening a column here lets the test show that going back to the
                          ' parameters tab restores the fixed widths below.
                          form.lstEventLog.Columns(0).Width = 300
                          form.tabDTMF.SelectedTab = form.TabPage1
                          Assert.False(form.MaximizeBox)
                          ' Leaving the event-log tab also returns the window to normal size.
                          Assert.Equal(FormWindowState.Normal, form.WindowState)
                          Assert.Equal({67, 131, 145, 152, 113, 127}, form.lstEventLog.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Width))
                      End Sub)
        End Using
    End Sub

End Class
