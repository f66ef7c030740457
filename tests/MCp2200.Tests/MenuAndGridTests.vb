Imports System.IO

''' <summary>Grid editing, firmware upgrade, Save and the support site.</summary>
Public Class MenuAndGridTests

    <Fact>
    Public Sub FirmwareUpgrade_CancelSendsNothing_AFileReachesTheBootLoaderAndEndsUnsuccessful()
        Using bench As New Bench()
            bench.PlugUnit(Bench.ErasedImage())
            bench.Run(Sub(form)
                          ' FileAnswer is still Nothing, so the open dialog is cancelled, and the
                          ' unit log keeps only its plug-in line, meaning nothing was sent.
                          form.mnuFirmwareUpgrade.PerformClick()
                          Assert.Single(bench.UnitLog())
                          bench.FileAnswer = Path.Combine(bench.Folder, "new.ifrm")
                          File.WriteAllBytes(bench.FileAnswer, Enumerable.Range(0, 64).Select(Function(i) CByte(i)).ToArray())
                          form.mnuFirmwareUpgrade.PerformClick()
                          ' The upgrade must end reported as unsuccessful with the serial port
                          ' closed and the form enabled again.
                          Assert.Equal("Firmware Upgrade unsuccessful..", form.tss_UserPrompt.Text)
                          Assert.False(form.srlPort.IsOpen)
                          Assert.True(form.Enabled)
                      End Sub)
            ' The byte counts the boot loader saw, in order, after the plug-in line; any change to
            ' how the upgrade sends its file changes this list.
            Assert.Equal({"boot loader: 1 bytes", "boot loader: 1 bytes", "boot loader: 8 bytes", "boot loader: 34 bytes", "boot loader: 34 bytes", "boot loader: 8 bytes"}, bench.UnitLog().Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub Save_WritesTheProgrammerFile()
        Using bench As New Bench()
            bench.FileAnswer = Path.Combine(bench.Folder, "unit.Iprg")
            bench.Run(Sub(form) form.mnuSave.PerformClick())
            Assert.Equal({"""DTMF Programmer""", """Version: 1.0"""}, File.ReadAllLines(bench.FileAnswer))
        End Using
    End Sub

    <Fact>
    Public Sub SupportSite_GoesToTheSystemOpener()
        Using bench As New Bench()
            Dim opened As String = Path.Combine(bench.Folder, "opened")
            ' This script writes its arguments to "opened". Putting the bench folder first on PATH
            ' makes the program's call to xdg-open run it instead of the system opener.
            Dim opener As String = Path.Combine(bench.Folder, "xdg-open")
            File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & opened & """" & vbLf)
            ' Shell waits for chmod, so the script is executable before the click.
            Shell("chmod +x """ & opener & """", AppWinStyle.Hide, True)
            Dim searchPath As String = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", bench.Folder & Path.PathSeparator & searchPath)
            Try
                bench.Run(Sub(form)
                              form.mnuSupportSite.PerformClick()
                              ' The opener runs as its own process, so the file may appear only
                              ' after the click returns.
                              Bench.WaitFor(Function() File.Exists(opened))
                          End Sub)
            Finally
                ' PATH is restored even on failure, since the variable is process-wide and the
                ' other tests share it.
                Environment.SetEnvironmentVariable("PATH", searchPath)
            End Try
            ' Trim drops the newline that echo adds.
            Assert.Equal("http://www.vendor-support.example/DTMFController", File.ReadAllText(opened).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub DtmfCode_TakesDigitsAndStarOnly_AtMostTwelve()
        Using bench As New Bench()
            bench.Run(Sub(form)
                          form.DataGridViewOutput.CurrentCell = form.DataGridViewOutput.Rows(0).Cells(7)
                          form.DataGridViewOutput.BeginEdit(True)
                          Dim editor As Control = form.DataGridViewOutput.EditingControl
                          ' Raises OnKeyPress on the cell editor as typing would; a key counts as
                          ' accepted when the grid's handler leaves Handled false.
                          Dim accepted = Function(key As Char)
                                             Dim press As New KeyPressEventArgs(key)
                                             Bench.Raise(editor, "OnKeyPress", press)
                                             Return Not press.Handled
                                         End Function
                          Assert.True("0123456789*".All(Function(key) accepted(key)))
                          Assert.False("a#+ ".Any(Function(key) accepted(key)))
                          ' With twelve characters present a digit is refused, but backspace
                          ' (ChrW(8)) still passes so the code can be shortened.
                          editor.Text = "123456789*01"
                          Assert.False(accepted("5"c))
                          Assert.True(accepted(ChrW(8)))
                      End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Function_ToggleLocksPulseDurationAtZero_PulseFreesIt()
        Using bench As New Bench()
            bench.Run(Sub(form)
                          Dim grid As DataGridView = form.DataGridViewOutput
                          Dim pulse As DataGridViewCell = grid.Rows(1).Cells(3)
                          pulse.Value = "500"
                          grid.CurrentCell = grid.Rows(1).Cells(2)
                          grid.BeginEdit(True)
                          Dim choice As ComboBox = grid.EditingControl
                          ' Setting SelectedIndex in code does not raise SelectionChangeCommitted,
                          ' so the test raises it as a user's pick would.
                          choice.SelectedIndex = 2
                          Bench.Raise(choice, "OnSelectionChangeCommitted", EventArgs.Empty)
                          Assert.Equal({"0", "True", "LightGray"}, {pulse.Value, pulse.ReadOnly.ToString(), pulse.Style.BackColor.Name})
                          choice.SelectedIndex = 1
                          Bench.Raise(choice, "OnSelectionChangeCommitted", EventArgs.Empty)
                          ' Going back to Pulse keeps the 0 but makes the cell editable and white
                          ' again.
                          Assert.Equal({"0", "False", "White"}, {pulse.Value, pulse.ReadOnly.ToString(), pulse.Style.BackColor.Name})
                      End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub InputGrid_ADataErrorBlanksTheCell()
        Using bench As New Bench()
            bench.Run(Sub(form)
                          Dim cell As DataGridViewCell = form.DataGridViewInput.Rows(3).Cells(11)
                          cell.Value = "9"
                          ' The False argument is the grid's displayErrorDialogIfNoHandler flag;
                          ' the form's handler must blank the cell at column 11, row 3.
                          Bench.Raise(form.DataGridViewInput, "OnDataError", False, New DataGridViewDataErrorEventArgs(New FormatException(), 11, 3, DataGridViewDataErrorContexts.Display))
                          Assert.Equal("", cell.Value)
                      End Sub)
        End Using
    End Sub

End Class
