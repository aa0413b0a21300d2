''' <summary>Eine Bewegung, wie sie jetzt im Palettenkonto steht, mit ihrem Kopf.</summary>
Public Class Buchungsstand

    Public Property Gefunden As Boolean
    Public Property BewegungKey As Long
    Public Property KopfKey As Long
    Public Property LtKey As Long
    ''' <summary>
    ''' DriftPruefung.Abweichungen compares these quantities with KopfKey, Tp1Key, Tp2Key, Zeit and
    ''' LtKey against the Soll values of a Bestaetigung. Any mismatch becomes one reason.
    ''' </summary>
    Public Property Tp1Lt As Integer
    Public Property Tp1LtMulti As Integer
    Public Property Tp2Lt As Integer
    Public Property Tp2LtMulti As Integer
    Public Property ValidKey As Long
    Public Property Tp1Key As Long
    Public Property Tp2Key As Long
    Public Property Zeit As Decimal
    Public Property Belegnr As String = ""

End Class
