' Exposes trace writing to COM clients through the ComClass attribute and its fixed identifiers:
' WriteLine passes any object's ToString text to BExTrace.WriteLine and ignores Nothing.
Option Explicit On

<ComClass(BExTraceWriter.ClassId, BExTraceWriter.InterfaceId, BExTraceWriter.EventsId)> _
Public Class BExTraceWriter

#Region "COM GUIDs"
    Public Const ClassId As String = "c87bc408-c8f1-4320-b037-104668e62e23"
    Public Const InterfaceId As String = "65bee58b-03df-472d-bd41-8eae63bf5744"
    Public Const EventsId As String = "c52d23a9-1112-4763-bcf1-680a6df35764"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub WriteLine(ByVal iObject As Object)
        If Not iObject Is Nothing Then
            BExTrace.WriteLine(iObject.ToString)
        End If
    End Sub

End Class
