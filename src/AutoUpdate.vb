''' <summary>
''' The program's update helper. Form1 only creates it (MyAutoUpdate) and calls none of its members.
''' </summary>
Public Class AutoUpdate

End Class
