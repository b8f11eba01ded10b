''' <summary>
''' Declares two parameterless subs, AddJob and Go, each with an empty body that returns at once.
''' </summary>
Public Class CheckJob

    Sub AddJob()

    End Sub


    Sub Go()

    End Sub

End Class
