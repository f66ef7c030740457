' Stand-in for System.Diagnostics.Process, compiled into MCp2200.exe when not on Windows: Mono 6.8's
' Process.Start never hands a URL to the desktop's opener (its shell-execute path gives up before it
' runs xdg-open). Only the member Form1 uses.
Namespace Global.System.Diagnostics

    Public Class Process

        ''' <summary>Opens the URL or file with the desktop's opener, xdg-open.</summary>
        Public Shared Function Start(ByVal fileName As String) As Integer
            Return Shell("xdg-open """ & fileName & """", AppWinStyle.NormalFocus)
        End Function

    End Class

End Namespace
