''' <summary>
''' Models the outcome of an import as plain containers. Importergebnis gathers Pruefergebnis lines,
''' Hinweisergebnis entries, Zettelauftrag and Gruenauftrag jobs, Vorschauzeile rows and strings.
''' Each of these is kept in a list created once and handed out by reference, so callers fill it in
''' place. Summary numbers such as Anzahl and the Zettel counts are not stored but recomputed from
''' the current list contents on every read. Zettelauftrag builds its Block text from its
''' Zettelabsatz entries, and Hinweisergebnis fixes its hint and key at construction.
''' </summary>
Public Class Hinweisergebnis
    Private ReadOnly _hinweis As Hinweis
    Private ReadOnly _bezugsKopfKey As Long
    ''' <summary>
    ''' Both values are set only here and have no setter, so a Hinweisergebnis never changes after
    ''' creation.
    ''' </summary>
    Public Sub New(hinweis As Hinweis, bezugsKopfKey As Long)
        _hinweis = hinweis
        _bezugsKopfKey = bezugsKopfKey
    End Sub
    Public ReadOnly Property Hinweis As Hinweis
        Get
            Return _hinweis
        End Get
    End Property
    'Rückmeldungsdatei-Kopfstand, an den der Hinweis gebunden ist
    Public ReadOnly Property BezugsKopfKey As Long
        Get
            Return _bezugsKopfKey
        End Get
    End Property
    'Kann eingebunden werden?
    Public ReadOnly Property Zustellbar As Boolean
        Get
            ' A key of 0 or below marks the hint as not deliverable, and
            ' Importergebnis.AnzahlNurZurKenntnis counts such hints.
            Return _bezugsKopfKey > 0
        End Get
    End Property
End Class

Public Class Zettelabsatz
    Public Property Zeitpunkt As Decimal
    Public Property PartnerTpKey As Long
    Public Property Vorgang As String = ""
    Public Property Kurz As String = ""
    Public Property Quelle As String = ""
    Public Property Text As String = ""
End Class

Public Class Zettelauftrag
    Public Property KopfKey As Long
    Public Property Belegnr As String = ""
    Public Property PartnerTpKey As Long
    Public Property Neu As Boolean             '(Neuer Zettel oder bestehenden ergänzen)
    ''' <summary>
    ''' Absaetze returns this same list, so callers add paragraphs to it directly.
    ''' </summary>
    Private ReadOnly _absaetze As New List(Of Zettelabsatz)
    Public ReadOnly Property Absaetze As List(Of Zettelabsatz)
        Get
            Return _absaetze
        End Get
    End Property
    Public ReadOnly Property Block As String
        Get
            ' Sorts paragraphs by Zeitpunkt descending and joins them with line break, separator,
            ' line break, so with Zeitpunkt 10 and 20 the text of 20 comes first. Equal Zeitpunkt
            ' values keep insertion order, and an empty list yields an empty string.
            Return String.Join(Texte.Umbruch & Texte.Trenner & Texte.Umbruch, _absaetze.OrderByDescending(Function(a) a.Zeitpunkt).Select(Function(a) a.Text))
        End Get
    End Property
End Class

Public Class Gruenauftrag
    Public Property CreateUser As String = ""
    Public Property CreateTime As Decimal
    Public Property Bemerkung As String = ""
    ''' <summary>
    ''' Zeilen hands out this list itself for callers to fill.
    ''' </summary>
    Private ReadOnly _zeilen As New List(Of Pruefergebnis)
    Public ReadOnly Property Zeilen As List(Of Pruefergebnis)
        Get
            Return _zeilen
        End Get
    End Property
End Class

Public Class Vorschauzeile
    Public Property Bereich As Vorschaubereich
    Public Property Partner As String = ""
    Public Property Rueckmeldung As String = ""
    Public Property Beleg As String = ""
    Public Property KopfKey As Long            'Rückmeldungsdatei-Kopfstand
    Public Property Zettel As String = ""
    Public Property Text As String = ""
    Public Property Zetteltext As String = ""

    Public Property Sortierung As String = ""
End Class

Public Class Importergebnis
    ''' <summary>
    ''' These lists are created once with the object and exposed through read-only properties, which
    ''' return the same instances for filling in place.
    ''' </summary>
    Private ReadOnly _ergebnisse As New List(Of Pruefergebnis)
    Private ReadOnly _hinweise As New List(Of Hinweisergebnis)
    Private ReadOnly _zettel As New List(Of Zettelauftrag)
    Private ReadOnly _gruen As New List(Of Gruenauftrag)
    Private ReadOnly _zeilen As New List(Of Vorschauzeile)
    Private ReadOnly _saetze As New List(Of String)

    Private ReadOnly _zeilenKeys As New List(Of Long)       'die Keys der Rückmeldungszeilen, die der Plan umfasst
    Private ReadOnly _hinweisKeys As New List(Of Long)      'die Keys der Hinweise, die der Plan umfasst

    Public Property Zusammenfassung As String = ""
    Public Property Signatur As String = ""
    Public Property EigenfirmaTpKey As Long
    Public Property EigenfirmaName As String = ""
    Public Property Geschrieben As Boolean
    Public Property NeueVorschau As Boolean
    Public Property Fehler As String = ""
    Public Property SperrdauerMs As Long = -1
    Public Property SperrWiederholungen As Integer

    Public ReadOnly Property Ergebnisse As List(Of Pruefergebnis)
        Get
            Return _ergebnisse
        End Get
    End Property
    Public ReadOnly Property Leer As Boolean
        Get
            ' Only results and hints count here. An object with Zettel, Gruen or preview entries
            ' but none of those two still reports Leer as True.
            Return _ergebnisse.Count = 0 AndAlso _hinweise.Count = 0
        End Get
    End Property
    Public Function Anzahl(welches As Urteil) As Integer
        ' Counts results whose Urteil equals welches, scanning the list anew on each call.
        Return _ergebnisse.Where(Function(e) e.Urteil = welches).Count()
    End Function
    Public ReadOnly Property Hinweise As List(Of Hinweisergebnis)
        Get
            Return _hinweise
        End Get
    End Property

    Public ReadOnly Property Zettel As List(Of Zettelauftrag)
        Get
            Return _zettel
        End Get
    End Property
    Public ReadOnly Property Gruen As List(Of Gruenauftrag)
        Get
            Return _gruen
        End Get
    End Property

    Public ReadOnly Property Vorschauzeilen As List(Of Vorschauzeile)
        Get
            Return _zeilen
        End Get
    End Property

    Public ReadOnly Property Saetze As List(Of String)
        Get
            Return _saetze
        End Get
    End Property
    Public ReadOnly Property ZeilenKeys As List(Of Long)
        Get
            Return _zeilenKeys
        End Get
    End Property
    Public ReadOnly Property HinweisKeys As List(Of Long)
        Get
            Return _hinweisKeys
        End Get
    End Property

    'zusammengefasste Zahlen
    Public ReadOnly Property AnzahlNeueZettel As Integer
        Get
            ' Neu and Not Neu split the list, so AnzahlNeueZettel plus AnzahlErgaenzteZettel
            ' always equals Zettel.Count.
            Return _zettel.Where(Function(z) z.Neu).Count()
        End Get
    End Property
    Public ReadOnly Property AnzahlErgaenzteZettel As Integer
        Get
            Return _zettel.Where(Function(z) Not z.Neu).Count()
        End Get
    End Property
    Public ReadOnly Property AnzahlNurZurKenntnis As Integer
        Get
            ' Two results judged NichtUebernommen plus one hint with BezugsKopfKey 0 give 3.
            Return Anzahl(Urteil.NichtUebernommen) + _hinweise.Where(Function(h) Not h.Zustellbar).Count()
        End Get
    End Property
End Class
