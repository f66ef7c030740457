' Stand-in for SimpleIO.SimpleIOClass, the bridge's GPIO library (a Windows DLL, not on NuGet).
' There is no bridge here: it only keeps the levels of the pins it is told to set and clear.
Namespace Global.SimpleIO

    Public Class SimpleIOClass

        Public Shared ReadOnly PinLevels(7) As Boolean

        Public Shared Function InitMCP2200(ByVal VendorID As UInteger, ByVal ProductID As UInteger) As Boolean
            Return True
        End Function

        Public Shared Function SetPin(ByVal pin As UInteger) As Boolean
            PinLevels(pin) = True
            Return True
        End Function

        Public Shared Function ClearPin(ByVal pin As UInteger) As Boolean
            PinLevels(pin) = False
            Return True
        End Function

    End Class

End Namespace
