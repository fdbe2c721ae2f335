''' <summary>
''' Public fields for a progress report, defaulting to empty text or zero.
''' </summary>
Friend Class CStatus
    Public Text As String = ""
    Public Percent As Double = 0
    Public ToDo As String = ""
    Public Typ As String = ""
End Class
