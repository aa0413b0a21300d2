Public Class Pruefergebnis

    Public Property Zeile As Bestaetigung
    Public Property Urteil As Urteil
    Public Property Ist As Buchungsstand

    'Was wird gebucht? Gesetzt abhängig vom (Vorschlags)Urteil, geändert bei "Wie ist" oder "abweichend bestätigen" oder "Überschreiben"
    Public Property ZielKopfKey As Long

    'zusätzliche Info beim Überschreiben
    Public Property FruehererWiderspruchUm As Decimal?
    Public Property FruehererWiderspruch As Pruefergebnis
    Public Property FruehererImport As FruehererWiderspruch

    'zusätzliche Info bei Kenntnisbuchung
    Public Property SpaetOrt As Long
    Public Property WarSchonGruen As Boolean
    Public Property VonASelbst As Boolean

    'Markierungen
    Public Property Geaendert As Boolean
    Public Property ImSammelzettel As Boolean

    Public Property Bemerkung As String = ""
    Public Property NeuerStatus As String = "imported"
    Private ReadOnly _gruende As New List(Of String)
    ''' <summary>
    ''' The list is fixed per result; callers add reasons to it but cannot replace it as a whole.
    ''' </summary>
    Public ReadOnly Property Gruende As List(Of String)
        Get
            Return _gruende
        End Get
    End Property
    ''' <summary>
    ''' Joins the reasons in the order they were added, separated by " · "; with no reasons it gives
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property Begruendung As String
        Get
            Return String.Join(" · ", _gruende)
        End Get
    End Property
End Class
