''' <summary>
''' Holds a record with keys Tp1Key and Tp2Key; GehoertZu treats the two keys as an unordered pair,
''' so arguments (5,7) and (7,5) both match.
''' </summary>
Public Class Kopfstand

    Public Property Key As Long
    Public Property Tp1Key As Long
    Public Property Tp2Key As Long
    Public Property Zeit As Decimal
    Public Property Belegnr As String = ""


    Public Function GehoertZu(a As Long, b As Long) As Boolean
        Return (Tp1Key = a AndAlso Tp2Key = b) OrElse (Tp1Key = b AndAlso Tp2Key = a)
    End Function

End Class
