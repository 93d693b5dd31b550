''' <summary>
''' Holds two public fields, a Boolean flag and an Integer, and has no behavior of its own.
''' </summary>
Public Class frmProgress
    Public UseTimer As Boolean
    Public CurIteration As Integer
End Class
