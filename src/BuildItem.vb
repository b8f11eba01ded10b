''' <summary>
''' Holds one build's folder, type label, version and date. The nested Sorter orders builds by
''' version with the newest first, and equal versions compare as tied.
''' </summary>
Public Class BuildItem
    Public path As String
    Public aType As String
    Public aVersion As ProgramVersion
    Public aDate As DateTime

    Public Class Sorter
        Implements IComparer(Of BuildItem)

        Public Function Compare(x As BuildItem, y As BuildItem) As Integer Implements IComparer(Of BuildItem).Compare
            If x.aVersion > y.aVersion Then Return -1
            If y.aVersion > x.aVersion Then Return 1
            Return 0
        End Function
    End Class
End Class
