''' <summary>
''' Sealed Exception subtype that only passes its message to the base class.
''' </summary>
Public NotInheritable Class BExPrecalcTimeoutException
    Inherits Exception

    Public Sub New(ByVal iMessage As String)
        MyBase.New(iMessage)
    End Sub

End Class
