''' <summary>
'''   Der eingelesene Stand der transportrelevanten Tabellen: Buchungen,
'''   Koepfe, Zettel, Salden, Klarnamen, fruehere Entscheidungen und
'''   Rueckmeldungen.
''' </summary>
Public Class Weltbild


    ''' <summary>tp_key der eigenen Firma.</summary>
    Public Property EigenfirmaTpKey As Long


    ''' <summary>Vorzeichen der Saldenrichtung (+1 oder -1).</summary>
    Public Property SaldoRichtung As Integer = 1


    ''' <summary>Alle geladenen Buchungen nach Bewegungs-key.</summary>
    Public ReadOnly Property Buchungen As New Dictionary(Of Long, Buchungsstand)


    ''' <summary>Alle geladenen Koepfe nach kopf-key.</summary>
    Public ReadOnly Property Koepfe As New Dictionary(Of Long, Kopfstand)


    ''' <summary>Die Koepfe, die einen Zettel fuehren.</summary>
    Public ReadOnly Property KoepfeMitZettel As New HashSet(Of Long)


    ''' <summary>
    '''   Bezugskopf key zu Schluessel <c>BezugSchluessel(partner, lt,
    '''   stichtag)</c>.
    ''' </summary>
    Public ReadOnly Property Bezugskoepfe As New Dictionary(Of String, Long)


    ''' <summary>
    '''   Saldo je Schluessel <c>SaldoSchluessel(stichtag, partner, lt)</c>.
    ''' </summary>
    Public ReadOnly Property Salden As New Dictionary(Of String, Decimal)


    ''' <summary>Klarnamen der Tauschpartner nach tp_key.</summary>
    Public ReadOnly Property Firmen As New Dictionary(Of Long, String)


    ''' <summary>Klarnamen der geladenen Ladungstraeger nach lt_key.</summary>
    Public ReadOnly Property Ladungstraeger As New Dictionary(Of Long, String)


    ''' <summary>Die frueheren Entscheidungen je Bewegung.</summary>
    Public ReadOnly Property FruehereEntscheidungen As New Dictionary(Of Long, List(Of FruehererWiderspruch))


    ''' <summary>Die Uebertrag-Widersprueche der geladenen Tauschpartner.</summary>
    Public ReadOnly Property UebertragWidersprueche As New List(Of FruehererWiderspruch)


    ''' <summary>Die Uebertrag-Zustimmungen der geladenen Tauschpartner.</summary>
    Public ReadOnly Property UebertragZustimmungen As New List(Of FruehererWiderspruch)


    ''' <summary>
    '''   Rueckmeldungszeilen je Schluessel <c>RueckmeldungSchluessel(cci,
    '''   lt)</c>.
    ''' </summary>
    Public ReadOnly Property Rueckmeldungen As New Dictionary(Of String, List(Of Rueckmeldungszeile))


    ''' <summary>Die Absaetze der Zettel je Kopf.</summary>
    Public ReadOnly Property Zetteltexte As New Dictionary(Of Long, List(Of String))


    Private _uebertragIndex As Dictionary(Of String, List(Of KeyValuePair(Of Decimal, FruehererWiderspruch)))
    ''' <summary>
    ''' This is the entry count the index was built from.
    ''' </summary>
    Private _uebertragIndexAnzahl As Integer = -1


    ''' <summary>
    '''   Die Spur eines Vorgangs im Zettel des Kopfes; Nichts, wenn der Kopf
    '''   keinen Zettel hat.
    ''' </summary>
    Public Function Spur(kopfKey As Long, vorgang As String) As Zettelspur
        Dim absaetze As List(Of String) = Nothing
        ' Keys below 1 are treated as having no Zettel, even if Zetteltexte holds an entry for
        ' them.
        If kopfKey <= 0 OrElse Not Zetteltexte.TryGetValue(kopfKey, absaetze) Then Return Nothing
        Return Texte.Spur(absaetze, vorgang)
    End Function


    ''' <summary>Haengt einen Absatz an den Zettel des Kopfes.</summary>
    Public Sub ZettelDazu(kopfKey As Long, text As String)
        Dim absaetze As List(Of String) = Nothing
        If Not Zetteltexte.TryGetValue(kopfKey, absaetze) Then
            absaetze = New List(Of String)
            Zetteltexte(kopfKey) = absaetze
        End If
        ' Nothing is stored as an empty string, so the paragraph lists never hold Nothing.
        absaetze.Add(If(text, ""))
    End Sub


    Public ReadOnly Property EigeneValidKeys As New HashSet(Of Long)


    ''' <summary>
    '''   Die Ladungstraeger, zu denen Rueckmeldungen dieser Konfirmation
    '''   vorliegen, aufsteigend sortiert.
    ''' </summary>
    Public Function LadungstraegerDer(cloudConfirmationId As String) As List(Of Long)
        ' The trailing separator keeps id "12" from matching keys that start with "123|".
        Dim praefix As String = cloudConfirmationId & "|"
        Dim lts As New List(Of Long)
        For Each eintrag As KeyValuePair(Of String, List(Of Rueckmeldungszeile)) In Rueckmeldungen
            If eintrag.Key.StartsWith(praefix, StringComparison.Ordinal) AndAlso eintrag.Value.Count > 0 Then
                ' The carrier key comes from the first row of each entry, not from the
                ' dictionary key. Entries with no rows are left out.
                lts.Add(eintrag.Value(0).LtKey)
            End If
        Next
        lts.Sort()
        Return lts
    End Function


    ''' <summary>
    '''   Die letzte fruehere Entscheidung dieses Tauschpartners zu dieser
    '''   Bewegung vor dem angefragten Zeitpunkt.
    ''' </summary>
    Public Function LetzteEntscheidungVor(bewegungKey As Long, zeitpunkt As Decimal, tpKey As Long) As FruehererWiderspruch
        Dim liste As List(Of FruehererWiderspruch) = Nothing
        If Not FruehereEntscheidungen.TryGetValue(bewegungKey, liste) Then Return Nothing
        Dim alt As FruehererWiderspruch = Nothing
        For Each fruehere In liste
            If fruehere.TpKey = tpKey Then
                ' Only decisions strictly before the requested time count. On equal times the
                ' first one in the list is kept.
                If fruehere.Zeit < zeitpunkt AndAlso (alt Is Nothing OrElse fruehere.Zeit > alt.Zeit) Then alt = fruehere
            End If
        Next
        Return alt
    End Function


    ''' <summary>
    '''   Die letzte Uebertrag-Antwort (Zustimmung oder Widerspruch) des
    '''   Tauschpartners zu diesem Ladungstraeger vor dem Zeitpunkt, deren
    '''   Uebertragsgrenze nach der Buchungszeit liegt; sonst Nichts.
    ''' </summary>
    Public Function LetzteUebertragAntwortVor(tpKey As Long, ltKey As Long, buchungZeit As Decimal, zeitpunkt As Decimal) As FruehererWiderspruch
        ' Der Index wird neu aufgebaut, sobald sich die Anzahl der Eintraege aendert.
        Dim stand As Integer = UebertragZustimmungen.Count + UebertragWidersprueche.Count
        ' The index is rebuilt only when the combined count of Zustimmungen and Widersprueche
        ' differs from the count it was last built with. The starting value -1 forces a build
        ' on the first call.
        If _uebertragIndex Is Nothing OrElse _uebertragIndexAnzahl <> stand Then
            _uebertragIndex = New Dictionary(Of String, List(Of KeyValuePair(Of Decimal, FruehererWiderspruch)))
            For Each alte In Enumerable.Concat(UebertragZustimmungen, UebertragWidersprueche)
                Dim grenze As Decimal? = Zeit.StichtagGrenze(alte.UebertragBis)
                ' Answers whose UebertragBis cannot be read never enter the index, so this
                ' method never returns them.
                If Not grenze.HasValue Then Continue For
                ' The index key has the form "tp|lt", built with invariant culture.
                Dim schluessel As String = alte.TpKey.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & alte.LtKey.ToString(Globalization.CultureInfo.InvariantCulture)
                Dim liste As List(Of KeyValuePair(Of Decimal, FruehererWiderspruch)) = Nothing
                If Not _uebertragIndex.TryGetValue(schluessel, liste) Then
                    liste = New List(Of KeyValuePair(Of Decimal, FruehererWiderspruch))
                    _uebertragIndex(schluessel) = liste
                End If
                liste.Add(New KeyValuePair(Of Decimal, FruehererWiderspruch)(grenze.Value, alte))
            Next
            _uebertragIndexAnzahl = stand
        End If
        Dim antworten As List(Of KeyValuePair(Of Decimal, FruehererWiderspruch)) = Nothing
        If Not _uebertragIndex.TryGetValue(tpKey.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & ltKey.ToString(Globalization.CultureInfo.InvariantCulture), antworten) Then Return Nothing
        Dim letzte As FruehererWiderspruch = Nothing
        For Each paar In antworten
            Dim alte As FruehererWiderspruch = paar.Value
            ' An answer counts only if it was given before the requested time and its boundary
            ' lies after the booking time. The boundary is midnight at the start of the day
            ' after UebertragBis, so a booking on that day itself still falls inside.
            If alte.Zeit >= zeitpunkt OrElse buchungZeit >= paar.Key Then Continue For
            ' The comparison is strict, so on equal times the earlier list entry wins.
            ' Zustimmungen are indexed before Widersprueche, so on a tie the Zustimmung is
            ' returned.
            If letzte Is Nothing OrElse alte.Zeit > letzte.Zeit Then letzte = alte
        Next
        Return letzte
    End Function


    ''' <summary>Partner und Ladungstraeger in lesbarer Form.</summary>
    Public Function Firma(tpKey As Long) As String
        Dim name As String = Nothing
        ' Missing or blank names fall back to a generated label, so the result is never empty.
        If Firmen.TryGetValue(tpKey, name) AndAlso Not String.IsNullOrWhiteSpace(name) Then Return name.Trim()
        Return "Tauschpartner " & tpKey
    End Function
    Public Function Lt(ltKey As Long) As String
        Dim name As String = Nothing
        If Ladungstraeger.TryGetValue(ltKey, name) AndAlso Not String.IsNullOrWhiteSpace(name) Then Return name.Trim()
        Return "Ladungsträger " & ltKey
    End Function


    ''' <summary>Nichts bei einem key unter Eins oder einem unbekannten key.</summary>
    Public Function Kopf(kopfKey As Long) As Kopfstand
        Dim stand As Kopfstand = Nothing
        ' Keys below 1 are never looked up and always give Nothing.
        If kopfKey > 0 AndAlso Koepfe.TryGetValue(kopfKey, stand) Then Return stand
        Return Nothing
    End Function
    Public Function Buchung(bewegungKey As Long) As Buchungsstand
        Dim stand As Buchungsstand = Nothing
        If bewegungKey > 0 AndAlso Buchungen.TryGetValue(bewegungKey, stand) Then Return stand
        Return Nothing
    End Function
    Public Function Bezugskopf(partnerTpKey As Long, ltKey As Long, stichtag As String) As Long
        Dim kopfKey As Long
        If Bezugskoepfe.TryGetValue(BezugSchluessel(partnerTpKey, ltKey, stichtag), kopfKey) Then Return kopfKey
        ' 0 means no reference head. Kopf(0) returns Nothing, so the two calls agree.
        Return 0
    End Function
    Public Function Saldo(stichtag As String, partnerTpKey As Long, ltKey As Long) As Decimal?
        Dim wert As Decimal
        If Salden.TryGetValue(SaldoSchluessel(stichtag, partnerTpKey, ltKey), wert) Then Return wert
        ' Nothing separates a missing balance from a stored balance of zero.
        Return Nothing
    End Function
    Public Function Rueckmeldung(cloudConfirmationId As String, ltKey As Long) As List(Of Rueckmeldungszeile)
        Dim zeilen As List(Of Rueckmeldungszeile) = Nothing
        If Rueckmeldungen.TryGetValue(RueckmeldungSchluessel(cloudConfirmationId, ltKey), zeilen) Then Return zeilen
        ' The empty list is not stored, so adding rows to it leaves Rueckmeldungen unchanged.
        Return New List(Of Rueckmeldungszeile)
    End Function


    ''' <summary>
    ''' The stichtag goes into the key unchanged. Different spelling or surrounding spaces give
    ''' a different key.
    ''' </summary>
    Public Shared Function BezugSchluessel(partnerTpKey As Long, ltKey As Long, stichtag As String) As String
        Return partnerTpKey & "|" & ltKey & "|" & stichtag
    End Function
    ''' <summary>
    ''' Here the stichtag comes first, unlike BezugSchluessel. Build keys only through these
    ''' functions.
    ''' </summary>
    Public Shared Function SaldoSchluessel(stichtag As String, partnerTpKey As Long, ltKey As Long) As String
        Return stichtag & "|" & partnerTpKey & "|" & ltKey
    End Function
    Public Shared Function RueckmeldungSchluessel(cloudConfirmationId As String, ltKey As Long) As String
        Return cloudConfirmationId & "|" & ltKey
    End Function

End Class


''' <summary>
'''   Eine fruehere Entscheidung: Zeit, Vorgang, Tauschpartner,
'''   Ladungstraeger und Uebertragsgrenze.
''' </summary>
Public Class FruehererWiderspruch
    Public Property Zeit As Decimal
    Public Property Vorgang As String = ""
    Public Property TpKey As Long
    Public Property LtKey As Long
    Public Property IstWiderspruch As Boolean
    ''' <summary>
    ''' Expected in yyyy-MM-dd. Unreadable values are ignored by LetzteUebertragAntwortVor.
    ''' </summary>
    Public Property UebertragBis As String = ""
End Class


''' <summary>Die Spur eines Vorgangs im Zettel einer Konfirmation.</summary>
Public Class Zettelspur

    ''' <summary>Die Absaetze des Zettels.</summary>
    Public ReadOnly Property Absaetze As New List(Of String)


    ''' <summary>Die alten Widersprueche dieses Vorgangs.</summary>
    Public ReadOnly Property AlteWidersprueche As New List(Of String)
End Class


''' <summary>
'''   Eine Rueckmeldung zu einer Konfirmation und einem Ladungstraeger.
''' </summary>
Public Class Rueckmeldungszeile
    Public Property StagingKey As Long
    Public Property LtKey As Long
    Public Property BewegungKey As Long
    Public Property Decision As String = ""

    Public Property KopfKey As Long
    Public Property Status As String = ""
End Class
