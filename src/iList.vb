' A mobile number and the personal message built for it by CreateCustomMessage.
Public Class iList
    Public Property Number As String
    Public Property Message As String

    Public Sub New(ByVal number As String, ByVal message As String)
        Me.Number = number
        Me.Message = message
    End Sub
End Class
