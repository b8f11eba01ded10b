''' <summary>
''' Reports a fixed version number, always 1, through its Version function.
''' </summary>
Public Class LaunchInfo

    Function Version() As Integer
        Return 1
    End Function

End Class
