''' <summary>
''' A one-way latch: state starts False and turns True on the first trigger(True), never going back.
''' </summary>
Public Class Semaphor
    Private state As Boolean
    Public Sub New()
        state = False
    End Sub

    Public Sub trigger(ByVal trg As Boolean)
        If state = False And trg = True Then
            state = True
        End If
    End Sub

    Public Function getState() As Boolean
        Return state
    End Function
End Class
