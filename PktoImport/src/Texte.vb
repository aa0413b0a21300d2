' Builds the German text that the import of partner feedback writes or shows: dated feedback
' paragraphs on notes, short forms, per-booking remarks, sentences for items that were not taken
' over, preview rows and the final summary. Small formatters (Datum, Stichtag, Anzahl, Zahl,
' BelegListe, SaldoSatz) feed the larger builders Rueckmeldungsabsatz, Sammelabsatz and
' Hinweisabsatz. Those builders read names, balances and headers through a Weltbild and return a
' Zettelabsatz whose text ends with the support-number line. Spur, IstSammelabsatz,
' IstUebertragAbsatz and IstAlterWiderspruch later search existing note text for the same fixed
' fragments, so the wording in the constants and in the builders must stay in step with these
' recognisers. Vorschau collects preview rows under numbered sort prefixes and sorts them once at
' the end, and FremdeZeichen checks text against the Windows-1252 range.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Text

''' <summary>
''' Die Texte fuer Rueckmeldungs-Absaetze, Hinweise, Bemerkungen und die Vorschau des Imports.
''' Reine Textbausteine; alle Listen sind bereits nach Partner, Beleg, LT und Zeit sortiert.
''' </summary>
Public Module Texte

    ''' <summary>Der Trenner zwischen den Absaetzen eines Zettels.</summary>
    Public Const Trenner As String = "----"

    ''' <summary>
    ''' Paragraph lines are joined with CR LF. Spur splits on LF and strips a trailing CR, so text
    ''' written with this separator is read back line by line.
    ''' </summary>
    Public ReadOnly Umbruch As String = ControlChars.CrLf

    ' Zahlenformat in deutscher Schreibweise: Punkt als Tausender-, Komma als Dezimaltrenner
    Private ReadOnly Deutsch As CultureInfo = CultureInfo.GetCultureInfo("de-DE")

    ''' <summary>
    ''' Starts the last line of every paragraph. Spur uses this prefix alone to cut a note into
    ''' blocks, and the prefix followed by the process number to pick this process's blocks.
    ''' Changing it stops paragraphs that were already written from being recognised.
    ''' </summary>
    Private Const VorgangVorne As String = "Vorgangsnummer für den Support: "
    ''' <summary>
    ''' Spur collects lines that start with this prefix as older feedback lines, but only from the
    ''' trailing part of a note after its last support-number line.
    ''' </summary>
    Private Const AltWiderspruch As String = "Web-Rueckmeldung: "
    ''' <summary>
    ''' Ends the short form built in Sammelabsatz. IstSammelabsatz searches for exactly this
    ''' fragment, so both places must go through this constant.
    ''' </summary>
    Private Const SammelKeiner As String = " und stimmt in dieser Rückmeldung keiner zu"
    ''' <summary>
    ''' Starts the carry-over line in Rueckmeldungsabsatz. IstUebertragAbsatz searches for it,
    ''' optionally followed by the LT name and "-Buchungen mit ".
    ''' </summary>
    Private Const UebertragMerkmal As String = "Betrifft den Übertrag, also alle "

    ''' <summary>Die Zeichen, die Windows-1252 zwischen 128 und 159 belegt (siehe FremdeZeichen).</summary>
    Private ReadOnly Win1252Extra As String =
        Convert.ToChar(8364) & Convert.ToChar(8218) & Convert.ToChar(402) & Convert.ToChar(8222) &
        Convert.ToChar(8230) & Convert.ToChar(8224) & Convert.ToChar(8225) & Convert.ToChar(710) &
        Convert.ToChar(8240) & Convert.ToChar(352) & Convert.ToChar(8249) & Convert.ToChar(338) &
        Convert.ToChar(381) & Convert.ToChar(8216) & Convert.ToChar(8217) & Convert.ToChar(8220) &
        Convert.ToChar(8221) & Convert.ToChar(8226) & Convert.ToChar(8211) & Convert.ToChar(8212) &
        Convert.ToChar(732) & Convert.ToChar(8482) & Convert.ToChar(353) & Convert.ToChar(8250) &
        Convert.ToChar(339) & Convert.ToChar(382) & Convert.ToChar(376)

    ''' <summary>Datum als deutsch lesbares tt.mm.jjjj; ohne Wert der heutige Tag.</summary>
    Public Function Datum(ByVal wanduhr As Decimal?, ByVal heute As Date) As String
        ' Only a positive value is converted through Zeit.AlsDatum. Nothing, zero or a negative
        ' value falls back to heute. The explicit pattern with the invariant culture keeps the
        ' dotted form on any machine culture.
        Dim tag As Date = If(wanduhr.HasValue AndAlso wanduhr.Value > 0, Zeit.AlsDatum(wanduhr.Value), heute)
        Return tag.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Ein Stichtag im ISO-Format als tt.mm.jjjj; sonst (leer oder unlesbar) der rohe Text.</summary>
    Public Function Stichtag(ByVal wert As String) As String
        Dim d As Date
        ' Nothing is treated as empty and surrounding blanks are trimmed before parsing. Only the
        ' exact year-month-day pattern is accepted, so a value with a time part does not parse.
        If Date.TryParseExact((If(wert, "")).Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture,
                              DateTimeStyles.None, d) Then
            Return d.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        End If
        ' On failure the raw, untrimmed input is returned, or "" for Nothing. Callers test the
        ' result for "" to decide whether to add the "per" suffix.
        Return If(wert, "")
    End Function

    ''' <summary>Anzahl mit Einzahl- oder Mehrzahlform: "1 Buchung", "3 Belege".</summary>
    Public Function Anzahl(ByVal n As Integer, ByVal einzahl As String, ByVal mehrzahl As String) As String
        ' Only n = 1 takes the singular, so 0 and negative counts use the plural: Anzahl(0,
        ' "Buchung", "Buchungen") gives "0 Buchungen". Callers also pass verb phrases such as
        ' "Buchung ist" / "Buchungen sind" to get agreement.
        Return n.ToString(CultureInfo.InvariantCulture) & " " & If(n = 1, einzahl, mehrzahl)
    End Function

    ''' <summary>Ein Text in deutschem Anfuehrungszeichenpaar.</summary>
    Public Function Zitat(ByVal text As String) As String
        ' The text is neither trimmed nor checked; callers trim comments before quoting them.
        Return Convert.ToChar(8222) & text & Convert.ToChar(8220)
    End Function

    ''' <summary>Mengenanzahl als Zahl mit Tausenderpunkt und ohne nachgestellte Nullen (45000 wird 45.000).</summary>
    Private Function Zahl(ByVal wert As Decimal) As String
        ' The sign is dropped because SaldoSatz expresses the direction through word order. With
        ' "#,##0.##" in de-DE, -45000 becomes "45.000" and 12.5 becomes "12,5".
        Return Math.Abs(wert).ToString("#,##0.##", Deutsch)
    End Function

    ''' <summary>
    ''' Ein Saldo und seine Richtung in der Schreibweise "X schuldet Y 12.000 Stück LT".
    ''' saldoA ist das Kontoende aus Sicht der Eigenfirma, richtung sagt ob die positive Seite
    ''' den ersten (TP1) oder den zweiten Namen bedeutet.
    ''' </summary>
    Public Function SaldoSatz(ByVal saldoA As Decimal, ByVal richtung As Integer, ByVal a As String, ByVal b As String, ByVal lt As String) As String
        ' A direction of 0 counts as 1; any other value multiplies, so only its sign matters.
        ' Example: saldoA -12000 with richtung -1 gives wert 12000 > 0, so the result is "a
        ' schuldet b 12.000 Stück lt". The printed amount always comes from Zahl, which is the
        ' absolute value.
        Dim wert As Decimal = saldoA * If(richtung = 0, 1, richtung)
        If wert > 0 Then Return a & " schuldet " & b & " " & Zahl(saldoA) & " Stück " & lt
        If wert < 0 Then Return b & " schuldet " & a & " " & Zahl(saldoA) & " Stück " & lt
        ' Reached only when wert is exactly zero.
        Return "Der Saldo " & lt & " zwischen " & a & " und " & b & " ist ausgeglichen"
    End Function

    ''' <summary>"12 Stück Eingang, 8 Stück Ausgang", oder "0 Stück", wenn beide Seiten null sind.</summary>
    Public Function Mengen(ByVal eingang As Integer, ByVal ausgang As Integer) As String
        ' A zero side is left out, so (12, 0) gives "12 Stück Eingang". Negative counts are not
        ' made absolute and keep their minus sign.
        Dim teile As New List(Of String)()
        If eingang <> 0 Then teile.Add(eingang.ToString(CultureInfo.InvariantCulture) & " Stück Eingang")
        If ausgang <> 0 Then teile.Add(ausgang.ToString(CultureInfo.InvariantCulture) & " Stück Ausgang")
        ' Both sides zero yields the explicit "0 Stück" instead of an empty string.
        If teile.Count = 0 Then Return "0 Stück"
        Return String.Join(", ", teile)
    End Function

    ''' <summary>
    ''' Eine Belegliste fuer Sammelzeilen: "Beleg 12, 13 und 14". Ueber fuenf Belege hinaus
    ''' werden die ersten fuenf genannt und der Rest als Anzahl zusammengefasst
    ''' ("und 7 weitere"), damit eine einzelne Zeile nicht unübersichtlich lang wird.
    ''' </summary>
    Public Function BelegListe(ByVal belege As IList(Of String)) As String
        ' Also used for arbitrary phrase lists (objection parts, LT names, counts), not only
        ' receipt numbers. An empty list gives "".
        If belege.Count = 0 Then Return ""
        If belege.Count = 1 Then Return belege(0)
        If belege.Count <= 5 Then
            ' Two to five items: all but the last joined by ", ", then " und " and the last. Three
            ' items give "12, 13 und 14".
            Return String.Join(", ", belege.Take(belege.Count - 1)) & " und " & belege(belege.Count - 1)
        End If
        ' Six or more items: the first five, then the remainder as a count. Twelve items give five
        ' names followed by " und 7 weitere".
        Return String.Join(", ", belege.Take(5)) & " und " & (belege.Count - 5).ToString(CultureInfo.InvariantCulture) & " weitere"
    End Function

    ''' <summary>
    ''' Der Beleg eines Kopfstandes fuer die Querverweise: die Belegnummer, sonst der
    ''' Kopf-Key als Ersatz "Beleg Nr. 12345" fuer fehlende Belegnummern.
    ''' </summary>
    Public Function Beleg(ByVal k As Kopfstand, ByVal kopfKey As Long) As String
        ' A Nothing header or a blank receipt number falls back to the key. A real receipt number
        ' is trimmed.
        If k IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(k.Belegnr) Then Return k.Belegnr.Trim()
        Return "Beleg Nr. " & kopfKey.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Ein Beleg in einem Gedankenstrich-Text: fuer die echten Belegnummern steht das Wort
    ''' "Beleg " davor ("Widerspruch zu Beleg 12345"), fuer den Ersatz "Beleg Nr. 12345"
    ''' nicht nochmal ("Widerspruch zu Beleg Nr. 12345").
    ''' </summary>
    Public Function BelegGenannt(ByVal k As Kopfstand, ByVal kopfKey As Long) As String
        Dim text As String = Beleg(k, kopfKey)
        ' The test is a plain prefix check, so any text that already starts with "Beleg " (the
        ' fallback, or a receipt number beginning that way) is not prefixed again.
        Return If(text.StartsWith("Beleg ", StringComparison.Ordinal), text, "Beleg " & text)
    End Function

    ''' <summary>
    ''' Die Mengen einer Buchung aus Sicht der Eigenfirma: zuerst ihre eigene Seite, dann die
    ''' des Partners. Nothing, wenn sie gar nicht beteiligt ist.
    ''' </summary>
    Private Function SichtVonA(ByVal eigenfirma As Long, ByVal tp1 As Long, ByVal tp2 As Long,
                               ByVal tp1Lt As Integer, ByVal tp2Lt As Integer) As Integer()
        ' Returns {own side, partner side}. When both parties are the own company, tp1 wins. When
        ' neither is, the result is Nothing and callers leave out the quantities.
        If tp1 = eigenfirma Then Return {tp1Lt, tp2Lt}
        If tp2 = eigenfirma Then Return {tp2Lt, tp1Lt}
        Return Nothing
    End Function

    ''' <summary>
    ''' LT, Datum und Mengen der Buchung, wie sie beim Versand waren (aus den Soll-Angaben der
    ''' Bestaetigung, aus Sicht der Eigenfirma). Fehlen diese, der Ist-Stand im Palettenkonto;
    ''' ohne Ist-Stand nur LT und Datum.
    ''' </summary>
    Public Function AngabenLautVersand(ByVal welt As Weltbild, ByVal z As Bestaetigung,
                                       ByVal ist As Buchungsstand, ByVal heute As Date) As String
        Dim a As String = welt.Lt(z.LtKey)
        ' All four shipped values must be present. If one is missing, or the own company is not
        ' among the shipped parties, the code falls through to the current state.
        If z.SollTp1Lt.HasValue AndAlso z.SollTp2Lt.HasValue AndAlso
           z.SollTp1Key.HasValue AndAlso z.SollTp2Key.HasValue Then
            Dim sicht() As Integer = SichtVonA(welt.EigenfirmaTpKey, z.SollTp1Key.Value,
                                               z.SollTp2Key.Value, z.SollTp1Lt.Value, z.SollTp2Lt.Value)
            If sicht IsNot Nothing Then
                Return a & ", " & Datum(z.SollZeit, heute) & ", " & Mengen(sicht(0), sicht(1))
            End If
        End If
        ' Aenderungssatz passes Nothing here, so that call never mixes in the current state.
        If ist IsNot Nothing Then Return AngabenJetzt(welt, ist, heute)
        ' Without shipped quantities and without a current state, only LT and date remain. Datum
        ' shows heute when SollZeit is missing.
        Return a & ", " & Datum(z.SollZeit, heute)
    End Function

    ''' <summary>Dasselbe fuer den Ist-Stand im Palettenkonto.</summary>
    Public Function AngabenJetzt(ByVal welt As Weltbild, ByVal ist As Buchungsstand, ByVal heute As Date) As String
        ' Quantities appear only when the own company is a party of the current booking; otherwise
        ' the text ends after the date.
        Dim sicht() As Integer = SichtVonA(welt.EigenfirmaTpKey, ist.Tp1Key, ist.Tp2Key, ist.Tp1Lt, ist.Tp2Lt)
        Dim mengenText As String = If(sicht Is Nothing, "", ", " & Mengen(sicht(0), sicht(1)))
        Return welt.Lt(ist.LtKey) & ", " & Datum(ist.Zeit, heute) & mengenText
    End Function

    ''' <summary>
    ''' Der Satz zu einer Buchung, die ein Widerspruch nennt, aber die es inzwischen so nicht
    ''' mehr gibt. Wurde sie nach dem Versand nur geaendert, steht die alte und die neue
    ''' Angabe nebeneinander; gibt es sie ueberhaupt nicht mehr, ist das der Kern.
    ''' </summary>
    Public Function Aenderungssatz(ByVal welt As Weltbild, ByVal z As Bestaetigung,
                                   ByVal ist As Buchungsstand, ByVal heute As Date) As String
        If ist Is Nothing Then Return "Die Buchung gibt es im Palettenkonto nicht mehr."
        ' Built with ist = Nothing so "vorher" reflects only the shipped data, never the current
        ' state.
        Dim vorher As String = AngabenLautVersand(welt, z, Nothing, heute)
        Dim jetzt As String = AngabenJetzt(welt, ist, heute)
        ' ohne LT-Wort, wenn LT gleich geblieben ist (sie steht dann in beiden vorn)
        Dim lt As String = welt.Lt(z.LtKey) & ", "
        ' The shared LT prefix is cut only when the LT key is unchanged and both texts really
        ' start with it. "X, d, 12 Stück Eingang" against "X, d, 8 Stück Eingang" becomes "vorher
        ' d, 12 Stück Eingang, jetzt d, 8 Stück Eingang".
        If ist.LtKey = z.LtKey AndAlso vorher.StartsWith(lt, StringComparison.Ordinal) AndAlso
           jetzt.StartsWith(lt, StringComparison.Ordinal) Then
            vorher = vorher.Substring(lt.Length)
            jetzt = jetzt.Substring(lt.Length)
        End If
        ' When both texts are identical after cutting, the change lies outside LT, date and
        ' quantities, so only the short sentence is given.
        If String.Equals(vorher, jetzt, StringComparison.Ordinal) Then
            Return "Die Buchung wurde nach dem Versand geändert."
        End If
        Return "Die Buchung wurde nach dem Versand geändert: vorher " & vorher & ", jetzt " & jetzt & "."
    End Function

    ''' <summary>Eine Bestaetigungszeile: Buchungsangaben und Ergebnis eines Rueckmeldungs-Satzes.</summary>
    Public Function Buchungszeile(ByVal welt As Weltbild, ByVal p As Pruefergebnis, ByVal heute As Date) As String
        Dim z As Bestaetigung = p.Zeile
        Dim bestaetigtAm As String = Datum(z.BestaetigtUmZeit, heute)
        Dim ergebnis As String
        Select Case p.Urteil
            Case Urteil.Widerspruch
                ' An objection to a booking that was already green takes precedence over the
                ' wording about an earlier objection.
                If p.WarSchonGruen Then
                    ergebnis = "Widerspruch zu einer bereits bestätigten Buchung (sie bleibt grün)"
                ElseIf p.FruehererWiderspruchUm.HasValue Then
                    ' bestaetigtAm is the date of this feedback. The earlier objection date comes
                    ' from the check result.
                    ergebnis = "erneut widersprochen am " & bestaetigtAm & " (zuvor am " & Datum(p.FruehererWiderspruchUm, heute) & ")"
                Else
                    ergebnis = "widersprochen"
                End If
            Case Urteil.WirdGruen
                Dim hinweise As New List(Of String)()
                If z.IstUebertrag Then hinweise.Add("Buchung darin enthalten")
                If p.FruehererWiderspruchUm.HasValue Then _
                    hinweise.Add("hatte am " & Datum(p.FruehererWiderspruchUm, heute) & " widersprochen")
                ' Carry-over rows name the carry-over sum instead of the booking. Hints are joined
                ' with "; ", and a trailing clause is added when an earlier objection is now
                ' resolved, for example "Summe des Übertrags bis S zugestimmt (Buchung darin
                ' enthalten; hatte am D widersprochen); die Buchung ist jetzt grün".
                ergebnis = If(z.IstUebertrag, "Summe des Übertrags bis " & Stichtag(z.UebertragBis) & " zugestimmt", "zugestimmt") &
                           If(hinweise.Count = 0, "", " (" & String.Join("; ", hinweise) & ")") &
                           If(p.FruehererWiderspruchUm.HasValue, "; die Buchung ist jetzt grün", "")
            Case Urteil.BereitsBestaetigt
                ergebnis = If(p.FruehererWiderspruchUm.HasValue,
                              "zugestimmt (hatte am " & Datum(p.FruehererWiderspruchUm, heute) & " widersprochen); die Buchung war bereits grün und bleibt es",
                              "zugestimmt (war bereits bestätigt)")
            Case Urteil.InzwischenGeaendert
                ergebnis = "zugestimmt, aber die Buchung wurde inzwischen geändert und wird nicht grün"
            ' Any other verdict leaves the part after the colon empty.
            Case Else
                ergebnis = ""
        End Select
        ' Unlike Aenderungssatz, the current state is passed here, so rows without shipped
        ' quantities still show current figures.
        Return AngabenLautVersand(welt, z, p.Ist, heute) & ": " & ergebnis
    End Function

    ''' <summary>Die Kopfzeile eines Rueckmeldungsabsatzes: Datum, Kurzform, per.</summary>
    Private Function Kopfzeile(ByVal d As String, ByVal kurz As String, ByVal per As String) As String
        ' Rueckmeldungsabsatz passes the formatted cutoff date as per, and Hinweisabsatz passes
        ' "". An empty per leaves out the parenthesis.
        Return "Confirm " & d & " · " & kurz &
               If(per = "", "", " (Bestätigung per " & per & ")")
    End Function

    ''' <summary>Der Schlusssatz aller Rueckmeldungsabsaetze.</summary>
    Private Function Schlusssatz(ByVal b As String) As String
        ' Rueckmeldungsabsatz adds this only when the paragraph has balance lines; Sammelabsatz
        ' always adds it.
        Return "Nach der Klärung die Buchung im Palettenkonto anpassen. " & b &
               " bekommt die neue Zahl mit der nächsten Monatsaufstellung zur Bestätigung."
    End Function

    ''' <summary>
    ''' Must be the last line of each paragraph, because Spur closes a block at every line that
    ''' starts with VorgangVorne.
    ''' </summary>
    Private Function Vorgangszeile(ByVal vorgang As String) As String
        Return VorgangVorne & vorgang
    End Function

    ''' <summary>
    ''' Sucht in den Zetteln, die den Vorgang nennen, die Absaetze, die mit der Vorgangszeile
    ''' dieses Vorgangs enden, und die alten Web-Rueckmeldungszeilen nach der letzten
    ''' Vorgangszeile, wenn dieser Rest den Vorgang nennt. Nothing, wenn nichts gefunden wird.
    ''' </summary>
    Public Function Spur(ByVal zettel As IEnumerable(Of String), ByVal vorgang As String) As Zettelspur
        ' Nothing input or an empty process number gives Nothing instead of an empty trace.
        If zettel Is Nothing OrElse String.IsNullOrEmpty(vorgang) Then Return Nothing
        Dim s As New Zettelspur()
        Dim eigen As String = VorgangVorne & vorgang
        For Each kopf As String In zettel
            ' Cheap pre-filter: a note that does not contain the process string anywhere is
            ' skipped before it is split.
            If String.IsNullOrEmpty(kopf) OrElse kopf.IndexOf(vorgang, StringComparison.Ordinal) < 0 Then Continue For
            ' die Zeilen des Zettels bis zur jeweils naechsten Vorgangszeile sammeln
            Dim aktuell As New List(Of String)()
            ' Splitting on LF and trimming CR handles both CR LF and bare LF notes.
            For Each rohzeile As String In kopf.Split(ControlChars.Lf)
                Dim zeile As String = rohzeile.TrimEnd(ControlChars.Cr)
                aktuell.Add(zeile)
                Dim innen As String = zeile.Trim()
                ' Every support-number line closes the current block, whatever its process. Only
                ' blocks closed by this process's line are kept, including that closing line. A
                ' note with a block for process A followed by one for process B yields only the
                ' first block when searching for A.
                If innen.StartsWith(VorgangVorne, StringComparison.Ordinal) Then
                    If innen.StartsWith(eigen, StringComparison.Ordinal) Then
                        s.Absaetze.Add(String.Join(Umbruch, aktuell))
                    End If
                    aktuell.Clear()
                End If
            Next
            ' After the loop, aktuell holds only the lines after the last support-number line.
            ' Older feedback lines are taken from there, and only when that remainder contains
            ' "conf=" followed by the process number.
            If aktuell.Any(Function(z) z.IndexOf("conf=" & vorgang, StringComparison.Ordinal) >= 0) Then
                For Each zeile As String In aktuell
                    If zeile.Trim().StartsWith(AltWiderspruch, StringComparison.Ordinal) Then s.AlteWidersprueche.Add(zeile.Trim())
                Next
            End If
        Next
        ' Nothing signals that neither blocks nor older lines were found.
        Return If(s.Absaetze.Count = 0 AndAlso s.AlteWidersprueche.Count = 0, Nothing, s)
    End Function

    ''' <summary>Das Beginn-Merkmal der Sammelzeilen eines LT.</summary>
    Private Function SammelMerkmal(ByVal lt As String) As String
        ' The leading space and the trailing " mit " make the fragment match the regex in
        ' IstSammelabsatz after the count, for example " 7" followed by " X-Buchungen mit ".
        Return " " & lt & "-Buchungen mit "
    End Function

    ''' <summary>
    ''' Ob ein Absatz unsere Sammelzeile enthaelt. Erkannt wird sie nicht am Firmennamen,
    ''' sondern am festen Textkern und, wenn nameNoetig, am LT-Namen.
    ''' </summary>
    Public Function IstSammelabsatz(ByVal absatz As String, ByVal lt As String, ByVal nameNoetig As Boolean) As Boolean
        If String.IsNullOrEmpty(absatz) Then Return False
        For Each zeile As String In absatz.Split(ControlChars.Lf)
            ' First shape: the fixed SammelKeiner fragment, plus, when the name is required, "
            ' widerspricht <digits> <LT>-Buchungen mit ". This is the form Sammelabsatz writes.
            ' Regex.Escape makes LT names with regex characters match literally.
            If zeile.IndexOf(SammelKeiner, StringComparison.Ordinal) >= 0 AndAlso
               (Not nameNoetig OrElse
                System.Text.RegularExpressions.Regex.IsMatch(zeile, " widerspricht [0-9]+ " & System.Text.RegularExpressions.Regex.Escape(lt) & "-Buchungen mit ")) Then Return True
            ' Second shape: " widerspricht allen <digits> offenen <LT>-Buchungen mit ", where any
            ' LT text is accepted when no name is required. Lines are split on LF only, and a
            ' trailing CR does not matter because both checks are substring searches.
            If System.Text.RegularExpressions.Regex.IsMatch(zeile, " widerspricht allen [0-9]+ offenen " & If(nameNoetig, System.Text.RegularExpressions.Regex.Escape(lt), ".+") & "-Buchungen mit ") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Bis wann der Uebertrag des frueheren Widerspruchs lief (aus dem frueheren Import, sonst
    ''' aus einem frueheren Widerspruch ohne Buchung); sonst leer.
    ''' </summary>
    Public Function UebertragDesWiderspruchs(ByVal p As Pruefergebnis) As String
        ' Without an earlier objection there is no carry-over to report.
        If Not p.FruehererWiderspruchUm.HasValue Then Return ""
        If p.FruehererImport IsNot Nothing Then Return If(p.FruehererImport.UebertragBis, "")
        ' The earlier import takes precedence. Otherwise the earlier objection counts only when
        ' its row has BewegungKey 0, meaning it did not name a single booking. Rueckmeldungsabsatz
        ' uses a non-empty result to move a late approval into the grouped carry-over lines.
        If p.FruehererWiderspruch IsNot Nothing AndAlso p.FruehererWiderspruch.Zeile.BewegungKey = 0 Then _
            Return If(p.FruehererWiderspruch.Zeile.UebertragBis, "")
        Return ""
    End Function

    ''' <summary>
    ''' Ob ein Kopf einen Alt-Absatz enthaelt, der seinen Widerspruch zu einem bestimmten LT
    ''' nennt. Ohne nameNoetig genuegt ein nichtleerer Kopf.
    ''' </summary>
    Public Function IstAlterWiderspruch(ByVal kopf As String, ByVal lt As String, ByVal nameNoetig As Boolean) As Boolean
        ' An empty header never matches. Without nameNoetig, any non-empty header is enough.
        If String.IsNullOrEmpty(kopf) Then Return False
        If Not nameNoetig Then Return True
        ' Whitespace is removed from both header and LT name before searching for "," + LT +
        ' "per", so line wraps or changed spacing in older text still match: an LT "X Y" is
        ' searched as ",XYper".
        Return OhneLeerraum(kopf).IndexOf("," & OhneLeerraum(lt) & "per", StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>Ob ein Absatz unsere Uebertragszeile enthaelt.</summary>
    Public Function IstUebertragAbsatz(ByVal absatz As String, ByVal lt As String, ByVal nameNoetig As Boolean) As Boolean
        If String.IsNullOrEmpty(absatz) Then Return False
        ' Matches the line written in Rueckmeldungsabsatz from UebertragMerkmal. With nameNoetig,
        ' the LT name and "-Buchungen mit " must follow directly.
        Return absatz.IndexOf(UebertragMerkmal & If(nameNoetig, lt & "-Buchungen mit ", ""), StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>Der Text ohne Leerzeichen, Umbrueche und Tabs.</summary>
    Private Function OhneLeerraum(ByVal text As String) As String
        ' Char.IsWhiteSpace removes every Unicode whitespace, not only spaces, line breaks and
        ' tabs. Nothing becomes "".
        Return New String((If(text, "")).Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
    End Function

    ''' <summary>
    ''' Je LT (sortiert) der Saldo laut Palettenkonto zum Stichtag und die Zahlen, die der
    ''' Partner in seinen Korrekturen zu diesem LT nennt.
    ''' </summary>
    Private Sub Saldozeilen(ByVal welt As Weltbild, ByVal zeilen As List(Of String), ByVal z As Bestaetigung,
                            ByVal ltKeys As IEnumerable(Of Long), ByVal korrekturen As IEnumerable(Of Pruefergebnis))
        Dim fa As String = welt.Firma(welt.EigenfirmaTpKey)
        Dim fb As String = welt.Firma(z.TpKey)
        ' LT keys are de-duplicated and ordered numerically, so each LT gets its lines once, in
        ' key order, even when callers pass repeats.
        For Each l As Long In ltKeys.Distinct().OrderBy(Function(x) x)
            ' The balance at the cutoff date comes from the account. When Saldo returns no value,
            ' the account line is skipped but the partner's figures are still listed.
            Dim saldoA As Decimal? = welt.Saldo(z.Stichtag, z.TpKey, l)
            If saldoA.HasValue Then _
                zeilen.Add("Laut Palettenkonto: " & SaldoSatz(saldoA.Value, welt.SaldoRichtung, fa, fb, welt.Lt(l)) & ".")
            For Each p As Pruefergebnis In korrekturen
                ' Only corrections for this LT that carry an amount produce a "nennt" line.
                If p.Zeile.LtKey <> l OrElse Not p.Zeile.KorrekturMenge.HasValue Then Continue For
                ' The row's own direction wins over the global one. The amount is negated before
                ' SaldoSatz, so KorrekturMenge 500 with r = 1 gives wert -500 and the line "fb
                ' nennt: fb schuldet fa 500 Stück X".
                Dim r As Integer = If(p.Zeile.SaldoRichtung.HasValue, p.Zeile.SaldoRichtung.Value, welt.SaldoRichtung)
                zeilen.Add(fb & " nennt: " & SaldoSatz(-p.Zeile.KorrekturMenge.Value, r, fa, fb, welt.Lt(l)) & ".")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Die Begruendungszeilen aus den Kommentaren einer Quellenliste: je LT die erste
    ''' Begruendung; sind alle gleich, eine Zeile ohne LT-Namen.
    ''' </summary>
    Private Sub Begruendungszeilen(ByVal welt As Weltbild, ByVal zeilen As List(Of String), ByVal b As String,
                                   ByVal quellen As IEnumerable(Of Pruefergebnis))
        ' Keyed by LT key in a SortedDictionary, so per-LT lines come out in key order. Only the
        ' first non-empty comment per LT is kept, following the order the caller passes in.
        Dim begruendungen As New SortedDictionary(Of Long, String)()
        For Each p As Pruefergebnis In quellen
            Dim t As String = If(p.Zeile.Kommentar, "").Trim()
            If t <> "" AndAlso Not begruendungen.ContainsKey(p.Zeile.LtKey) Then begruendungen(p.Zeile.LtKey) = t
        Next
        ' Comparing the distinct texts decides the layout. Two LTs with the same comment collapse
        ' into one line without LT names, different comments give one line per LT, and no comments
        ' add nothing.
        Dim unterschied As List(Of String) = begruendungen.Values.Distinct().ToList()
        If unterschied.Count = 1 Then
            zeilen.Add("Begründung von " & b & ": " & Zitat(unterschied(0)))
        ElseIf unterschied.Count > 1 Then
            For Each eintrag As KeyValuePair(Of Long, String) In begruendungen
                zeilen.Add("Begründung von " & b & " zu " & welt.Lt(eintrag.Key) & ": " & Zitat(eintrag.Value))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Der Querverweis in einem Rueckmeldungsabsatz: die Belege der anderen Zettel und die
    ''' Anzahl der weiteren zugestimmten Buchungen derselben Rueckmeldung, die noch nicht
    ''' gezeigt sind. Leer, wenn es nichts zu nennen gibt.
    ''' </summary>
    Public Function Querverweis(ByVal welt As Weltbild, ByVal vorgang As String, ByVal kopfKey As Long,
                                ByVal andereZettel As IEnumerable(Of Long), ByVal b As String,
                                ByVal gezeigt As ICollection(Of Long)) As String
        Dim satz As New List(Of String)()
        Dim andereBelege As New List(Of String)()
        ' Other notes are de-duplicated, sorted by key, and exclude the current header and keys of
        ' 0 or below.
        For Each k As Long In andereZettel.Distinct().OrderBy(Function(x) x)
            If k <> kopfKey AndAlso k > 0 Then andereBelege.Add(Beleg(welt.Kopf(k), k))
        Next
        If andereBelege.Count > 0 Then satz.Add("Widerspruch auch an " & BelegListe(andereBelege))
        ' Zustimmungen zu weiteren Buchungen desselben Vorgangs, ohne die schon gezeigten
        Dim weitereBuchungen As New List(Of String)()
        For Each l As Long In welt.LadungstraegerDer(vorgang)
            ' For each LT of the process, confirmed rows that name a booking and are not already
            ' shown in this paragraph are counted. The decision is compared with the literal
            ' "confirmed".
            Dim anders As Integer = welt.Rueckmeldung(vorgang, l).Where(
                Function(r) r.BewegungKey > 0 AndAlso r.Decision = "confirmed" AndAlso
                            Not gezeigt.Contains(r.BewegungKey)).Count()
            ' Two remaining rows give "2 weiteren X-Buchungen". BelegListe then joins several LTs
            ' with "und".
            If anders > 0 Then weitereBuchungen.Add(anders.ToString(CultureInfo.InvariantCulture) & " weiteren " &
                welt.Lt(l) & If(anders = 1, "-Buchung", "-Buchungen"))
        Next
        If weitereBuchungen.Count > 0 Then satz.Add("Zustimmung von " & b & " zu " & BelegListe(weitereBuchungen))
        ' Both parts go into one sentence separated by "; ". Empty when neither other notes nor
        ' further approvals exist.
        Return If(satz.Count = 0, "", "Zur selben Rückmeldung: " & String.Join("; ", satz) & ".")
    End Function

    ''' <summary>
    ''' Der Rueckmeldungsabsatz eines Zettels: Kopfzeile mit der Kurzform, die einzelnen
    ''' Buchungen, die spaeten Zustimmungen ueber den Uebertrag, die Zeilen zu Saldo und
    ''' Uebertrag, die Salden, Querverweis und Begruendung, dann Schlusssatz und Vorgang.
    ''' </summary>
    Public Function Rueckmeldungsabsatz(ByVal welt As Weltbild, ByVal kopfKey As Long, ByVal zeilen As List(Of Pruefergebnis),
                                        ByVal andereZettel As IEnumerable(Of Long), ByVal heute As Date) As Zettelabsatz
        ' zeilen must hold at least one result. Its first row supplies partner, feedback date,
        ' cutoff date, time and process number for the whole paragraph.
        Dim erste As Bestaetigung = zeilen(0).Zeile
        Dim b As String = welt.Firma(erste.TpKey)
        Dim bestaetigtAm As String = Datum(erste.BestaetigtUmZeit, heute)
        Dim stichtagText As String = Stichtag(erste.Stichtag)
        ' Rows are partitioned by verdict. spaet holds approvals to bookings with an earlier
        ' objection, and spurBuchungen keeps those of them that sit on this header and whose
        ' earlier objection concerned a carry-over; the latter are reported in grouped carry-over
        ' lines instead of per booking.
        Dim alleWidersprueche As List(Of Pruefergebnis) = zeilen.Where(
            Function(p) p.Urteil = Urteil.Widerspruch).ToList()
        Dim alleKorrekturen As List(Of Pruefergebnis) = zeilen.Where(
            Function(p) p.Urteil = Urteil.Korrektur).ToList()
        Dim widerspruchZumSaldo As List(Of Pruefergebnis) = zeilen.Where(
            Function(p) p.Urteil = Urteil.WiderspruchZumSaldo).ToList()
        ' spaete Zustimmungen zu Buchungen, denen frueher widersprochen wurde
        Dim spaet As List(Of Pruefergebnis) = zeilen.Where(
            Function(p) (p.Urteil = Urteil.WirdGruen OrElse p.Urteil = Urteil.BereitsBestaetigt) AndAlso
                        p.FruehererWiderspruchUm.HasValue).ToList()
        Dim gegenUebertrag As List(Of Pruefergebnis) = zeilen.Where(
            Function(p) p.Urteil = Urteil.WiderspruchZumUebertrag).ToList()
        ' davon die, deren frueherer Widerspruch den Uebertrag betraf und die an diesem Zettel stehen
        Dim spurBuchungen As List(Of Pruefergebnis) = spaet.Where(
            Function(p) p.SpaetOrt = kopfKey AndAlso UebertragDesWiderspruchs(p) <> "").ToList()
        ' True only for exactly one carry-over objection, no booking objections, and an account
        ' balance at the carry-over end. The sum then goes into the short form and is not repeated
        ' below the carry-over line.
        Dim uebertragIstOk As Boolean = gegenUebertrag.Count = 1 AndAlso alleWidersprueche.Count = 0 AndAlso
                                        UebertragSumme(welt, gegenUebertrag(0).Zeile) <> ""
        ' satz collects what the partner objects to. The parts are joined by BelegListe, so two
        ' booking objections and a balance objection give "b widerspricht 2 Buchungen und dem
        ' Saldo X".
        Dim satz As New List(Of String)()
        If alleWidersprueche.Count > 0 Then satz.Add(Anzahl(alleWidersprueche.Count, "Buchung", "Buchungen"))
        If widerspruchZumSaldo.Count > 0 Then satz.Add("dem Saldo " & LtNamen(welt, widerspruchZumSaldo))
        If gegenUebertrag.Count > 0 Then
            Dim erster As Bestaetigung = gegenUebertrag(0).Zeile
            ' The carry-over part adds either the sum (when uebertragIstOk) or, for a single
            ' carry-over without booking objections but without a balance, its end date; otherwise
            ' nothing.
            satz.Add("dem Übertrag " & LtNamen(welt, gegenUebertrag) &
                If(uebertragIstOk, " (" & UebertragSumme(welt, erster) & ")",
                   If(gegenUebertrag.Count = 1 AndAlso alleWidersprueche.Count = 0,
                      " bis " & Stichtag(erster.UebertragBis), "")))
        End If
        ' Corrections plus carry-over objections that carry an amount. These sources trigger
        ' "nennt eine andere Zahl", provide LT keys for the balance lines and list the partner's
        ' figures.
        Dim quellen As List(Of Pruefergebnis) = alleKorrekturen.Concat(gegenUebertrag.Where(Function(p) p.Zeile.KorrekturMenge.HasValue)).ToList()
        Dim kurz As String
        ' The short form has three shapes: objections first, then corrections alone, otherwise
        ' approvals only.
        If satz.Count > 0 Then
            kurz = b & " widerspricht " & BelegListe(satz) &
                If(quellen.Count > 0, " und nennt eine andere Zahl", "")
        ElseIf alleKorrekturen.Count > 0 Then
            ' Reached with corrections but no objection of any kind.
            kurz = b & " nennt eine andere Zahl für den Saldo " & LtNamen(welt, alleKorrekturen)
        Else
            ' nur Zustimmungen: die einzelnen Buchungen und die ueber den Uebertrag getrennt nennen
            Dim einzeln As Integer = spaet.Count - spurBuchungen.Count
            Dim teile As New List(Of String)()
            ' The individual count is written when positive or when no carry-over group exists. A
            ' paragraph with neither therefore reads "b hat 0 Buchungen zugestimmt".
            If einzeln > 0 OrElse spurBuchungen.Count = 0 Then _
                teile.Add(Anzahl(einzeln, "Buchung", "Buchungen"))
            If spurBuchungen.Count > 0 Then teile.Add("dem Übertrag " & LtNamen(welt, spurBuchungen))
            kurz = b & " hat " & BelegListe(teile) & " zugestimmt"
        End If

        Dim t As New List(Of String)()
        ' The header line carries the feedback date, the short form and the formatted cutoff date.
        t.Add(Kopfzeile(bestaetigtAm, kurz, stichtagText))
        ' die einzelnen Buchungen, nach LT und Zeit sortiert
        Dim buchungen As List(Of Pruefergebnis) = zeilen.Where(
            Function(x) x.Zeile.IstBuchungsgenau AndAlso Not spurBuchungen.Contains(x)).OrderBy(
            Function(x) welt.Lt(x.Zeile.LtKey), StringComparer.Ordinal).ThenBy(
            Function(x) If(x.Zeile.SollZeit.HasValue, x.Zeile.SollZeit.Value, 0D)).ToList()
        ' Booking rows are ordered by LT name (ordinal), then by shipped time, with a missing time
        ' sorting as 0, and rows in spurBuchungen are left out because they appear in the grouped
        ' lines.
        For Each p As Pruefergebnis In buchungen
            ' A row whose target header differs from this note's header is prefixed with its
            ' receipt, so the reader sees where the booking actually sits.
            Dim prefix As String = If(p.ZielKopfKey > 0 AndAlso p.ZielKopfKey <> kopfKey,
                                      BelegGenannt(welt.Kopf(p.ZielKopfKey), p.ZielKopfKey) & ": ", "")
            t.Add(prefix & Buchungszeile(welt, p, heute))
            ' The change sentence follows only objections whose booking was changed after
            ' shipping.
            If p.Urteil = Urteil.Widerspruch AndAlso p.Geaendert Then t.Add(Aenderungssatz(welt, p.Zeile, p.Ist, heute))
        Next
        ' spaete Zustimmungen ueber den Uebertrag: eine Zeile je LT, Uebertrag und frueherem Widerspruch
        For Each uebertrag As IGrouping(Of String, Pruefergebnis) In spurBuchungen.GroupBy(
            Function(p) welt.Lt(p.Zeile.LtKey) & "|" & UebertragDesWiderspruchs(p) & "|" &
                        p.FruehererWiderspruchUm.Value.ToString(CultureInfo.InvariantCulture))
            ' Each group shares LT name, carry-over end and earlier objection time.
            ' FruehererWiderspruchUm.Value in the key cannot be empty because spaet only keeps
            ' rows that have it.
            Dim vorgruen As List(Of Pruefergebnis) = uebertrag.ToList()
            Dim erster As Pruefergebnis = vorgruen(0)
            ' Rows that turn green now and rows that were already green are counted separately, so
            ' one line can say "2 Buchungen sind jetzt grün, 1 Buchung war bereits grün und bleibt
            ' es".
            Dim sofort As Integer = vorgruen.Where(Function(p) p.Urteil = Urteil.WirdGruen).Count()
            Dim spaeter As Integer = vorgruen.Where(Function(p) p.Urteil = Urteil.BereitsBestaetigt).Count()
            Dim teile As New List(Of String)()
            If sofort > 0 Then teile.Add(Anzahl(sofort, "Buchung ist", "Buchungen sind") & " jetzt grün")
            If spaeter > 0 Then teile.Add(Anzahl(spaeter, "Buchung war", "Buchungen waren") & " bereits grün und " &
                If(spaeter = 1, "bleibt", "bleiben") & " es")
            Dim belege As New List(Of String)()
            ' Target headers are listed oldest first by header time (0 when missing), each once.
            For Each ziel As Long In vorgruen.OrderBy(Function(p) KopfZeit(welt, p.ZielKopfKey)).Select(
                Function(p) p.ZielKopfKey).Distinct()
                belege.Add(Beleg(welt.Kopf(ziel), ziel))
            Next
            t.Add("Übertrag " & welt.Lt(erster.Zeile.LtKey) &
                  " bis " & Stichtag(UebertragDesWiderspruchs(erster)) & ": " &
                  "zugestimmt (hatte am " & Datum(erster.FruehererWiderspruchUm, heute) &
                  " widersprochen); " & String.Join(", ", teile) & " (" & BelegListe(belege) & ").")
        Next
        ' ein Widerspruch zum Saldo betrifft alle Buchungen des LT, nicht nur diesen Beleg
        For Each widerspruch As Pruefergebnis In widerspruchZumSaldo
            ' One line per balance objection, so two of them for the same LT repeat the line.
            t.Add("Betrifft alle " & welt.Lt(widerspruch.Zeile.LtKey) & "-Buchungen mit " & b &
                  ", nicht nur diesen Beleg.")
        Next
        ' ein Widerspruch, der den Uebertrag nennt, erklaert, welcher Uebertrag es ist
        For Each widerspruch As Pruefergebnis In gegenUebertrag
            Dim z As Bestaetigung = widerspruch.Zeile
            Dim lt As String = welt.Lt(z.LtKey)
            ' This wording is what IstUebertragAbsatz later recognises, so it must keep
            ' UebertragMerkmal followed by "<LT>-Buchungen mit ".
            t.Add(UebertragMerkmal & lt & "-Buchungen mit " & b &
                  " bis " & Stichtag(z.UebertragBis) & ", nicht nur diesen Beleg.")
            ' The account sum appears here only when the short form did not already show it.
            If Not uebertragIstOk AndAlso UebertragSumme(welt, z) <> "" Then _
                t.Add("Übertrag " & lt & " laut Palettenkonto: " & UebertragSumme(welt, z) & ".")
        Next

        ' Any objection or correction means the paragraph gets balance lines and the closing
        ' sentence. Paragraphs of approvals only have neither.
        Dim hatSaldozeile As Boolean = alleWidersprueche.Count > 0 OrElse alleKorrekturen.Count > 0 OrElse
                                       widerspruchZumSaldo.Count > 0 OrElse gegenUebertrag.Count > 0
        If hatSaldozeile Then
            ' LT keys come from objections, corrections, balance objections and the
            ' amount-carrying sources. A carry-over objection without an amount adds no LT of its
            ' own.
            Dim ltKeys As New List(Of Long)()
            For Each p As Pruefergebnis In alleWidersprueche
                ltKeys.Add(p.Zeile.LtKey)
            Next
            For Each p As Pruefergebnis In alleKorrekturen
                ltKeys.Add(p.Zeile.LtKey)
            Next
            For Each p As Pruefergebnis In widerspruchZumSaldo
                ltKeys.Add(p.Zeile.LtKey)
            Next
            For Each p As Pruefergebnis In quellen
                ltKeys.Add(p.Zeile.LtKey)
            Next
            Saldozeilen(welt, t, erste, ltKeys, quellen)
        End If

        ' Booking keys already listed in this paragraph, both individual and grouped, are excluded
        ' from the further-approvals count in Querverweis.
        Dim bewegungen As IEnumerable(Of Pruefergebnis) = buchungen.Concat(spurBuchungen)
        Dim gezeigt As New HashSet(Of Long)(bewegungen.Select(Function(p) p.Zeile.BewegungKey))
        Dim verweis As String = Querverweis(welt, erste.CloudConfirmationId, kopfKey, andereZettel, b, gezeigt)
        If verweis <> "" Then t.Add(verweis)
        ' Comments are taken in this order, so for one LT an objection's comment wins over a
        ' correction's.
        Begruendungszeilen(welt, t, b, alleWidersprueche.Concat(alleKorrekturen).Concat(widerspruchZumSaldo).Concat(gegenUebertrag))
        If hatSaldozeile Then t.Add(Schlusssatz(b))
        ' Added last so Spur can find this paragraph by its closing line.
        t.Add(Vorgangszeile(erste.CloudConfirmationId))
        ' Quelle repeats the feedback date and the cutoff suffix. It is shown in the preview and
        ' in multi-paragraph notes.
        Return New Zettelabsatz() With {
            .Zeitpunkt = erste.Zeitpunkt, .PartnerTpKey = erste.TpKey, .Vorgang = erste.CloudConfirmationId,
            .Kurz = kurz, .Quelle = "Rückmeldung vom " & bestaetigtAm & If(stichtagText = "", "", " (per " & stichtagText & ")"),
            .Text = String.Join(Umbruch, t)}
    End Function

    ''' <summary>
    ''' Der Sammelabsatz, wenn der Partner den Buchungen eines LT widerspricht und keiner
    ''' zustimmt: ein Absatz mit allen betroffenen Belegen.
    ''' </summary>
    Public Function Sammelabsatz(ByVal welt As Weltbild, ByVal kopfKey As Long, ByVal widersprueche As List(Of Pruefergebnis),
                                 ByVal korrekturen As List(Of Pruefergebnis), ByVal anzahl As Integer,
                                 ByVal andereZettel As IEnumerable(Of Long), ByVal heute As Date) As Zettelabsatz
        ' widersprueche must be non-empty. The count in the short form comes from the anzahl
        ' parameter, not from the list length.
        Dim erster As Bestaetigung = widersprueche(0).Zeile
        Dim a As String = welt.Firma(welt.EigenfirmaTpKey)
        Dim b As String = welt.Firma(erster.TpKey)
        Dim lt As String = welt.Lt(erster.LtKey)
        Dim bestaetigtAm As String = Datum(erster.BestaetigtUmZeit, heute)
        Dim stichtagText As String = Stichtag(erster.Stichtag)
        ' die Kurzform nennt die Anzahl der widersprochenen Buchungen
        Dim kurz As String = b & " widerspricht " & anzahl.ToString(CultureInfo.InvariantCulture) & SammelMerkmal(lt) &
                          a & If(korrekturen.Count > 0, ", nennt eine andere Zahl", "") & SammelKeiner
        ' The short form, for example "b widerspricht 7 X-Buchungen mit a und stimmt in dieser
        ' Rückmeldung keiner zu", with ", nennt eine andere Zahl" inserted before the end when
        ' corrections exist, is exactly what IstSammelabsatz detects.
        Dim teile As New List(Of String)()
        teile.Add(Kopfzeile(bestaetigtAm, kurz, stichtagText))
        Dim belege As New List(Of String)()
        ' Receipts are listed newest header first, the reverse of the grouped carry-over lines in
        ' Rueckmeldungsabsatz.
        For Each ziel As Long In widersprueche.OrderByDescending(Function(p) KopfZeit(welt, p.ZielKopfKey)).Select(Function(p) p.ZielKopfKey).Distinct()
            belege.Add(Beleg(welt.Kopf(ziel), ziel))
        Next
        teile.Add("Betroffene Belege: " & BelegListe(belege) & ".")
        ' Singular and plural are written out in full here instead of going through Anzahl, to get
        ' agreement across the whole sentence.
        Dim bereitsBestaetigt As Integer = widersprueche.Where(Function(p) p.WarSchonGruen).Count()
        If bereitsBestaetigt = 1 Then teile.Add("Darunter 1 Buchung, die bereits bestätigt war; sie bleibt grün.")
        If bereitsBestaetigt > 1 Then teile.Add("Darunter " & bereitsBestaetigt & " Buchungen, die bereits bestätigt waren; sie bleiben grün.")
        Dim geaendert As Integer = widersprueche.Where(Function(p) p.Geaendert).Count()
        If geaendert = 1 Then teile.Add("Darunter 1 Buchung, die nach dem Versand geändert wurde.")
        If geaendert > 1 Then teile.Add("Darunter " & geaendert & " Buchungen, die nach dem Versand geändert wurden.")
        ' Balance lines cover only the first row's LT, because this paragraph concerns a single
        ' LT.
        Saldozeilen(welt, teile, erster, {erster.LtKey}, korrekturen)
        ' All objected booking keys count as shown, so only approvals to other bookings appear in
        ' the cross-reference.
        Dim verweis As String = Querverweis(
            welt, erster.CloudConfirmationId, kopfKey, andereZettel, b,
            New HashSet(Of Long)(widersprueche.Select(Function(p) p.Zeile.BewegungKey)))
        If verweis <> "" Then teile.Add(verweis)
        Begruendungszeilen(welt, teile, b, widersprueche.Concat(korrekturen))
        ' The closing sentence is always present because this paragraph always contains
        ' objections.
        teile.Add(Schlusssatz(b))
        teile.Add(Vorgangszeile(erster.CloudConfirmationId))
        Return New Zettelabsatz() With {
            .Zeitpunkt = erster.Zeitpunkt, .PartnerTpKey = erster.TpKey, .Vorgang = erster.CloudConfirmationId,
            .Kurz = kurz, .Quelle = "Rückmeldung vom " & bestaetigtAm & If(stichtagText = "", "", " (per " & stichtagText & ")"),
            .Text = String.Join(Umbruch, teile)}
    End Function

    ''' <summary>
    ''' Builds a note paragraph for a notice: header line without a "per" part, the trimmed notice
    ''' text, the cutoff sentence when a cutoff exists, and the support-number line with the
    ''' notice's own ID, so Spur finds notice paragraphs the same way.
    ''' </summary>
    Public Function Hinweisabsatz(ByVal welt As Weltbild, ByVal h As Hinweis, ByVal heute As Date) As Zettelabsatz
        Dim erkanntAm As String = Datum(h.ErkanntUmZeit, heute)
        Dim kurz As String = HinweisKurz(welt, h)
        Dim teile As New List(Of String)()
        teile.Add(Kopfzeile(erkanntAm, kurz, ""))
        If Not String.IsNullOrWhiteSpace(h.Text) Then teile.Add(h.Text.Trim())
        If Not String.IsNullOrWhiteSpace(h.Stichtag) Then teile.Add("Betrifft die Bestätigung per " & Stichtag(h.Stichtag) & ".")
        teile.Add(Vorgangszeile(h.CloudHinweisId))
        Return New Zettelabsatz() With {
            .Zeitpunkt = h.Zeitpunkt, .PartnerTpKey = h.TpKey, .Vorgang = h.CloudHinweisId,
            .Kurz = kurz, .Quelle = "Mail-Hinweis vom " & erkanntAm,
            .Text = String.Join(Umbruch, teile)}
    End Function

    ''' <summary>
    ''' The kind is compared case-insensitively with "mail_bounce". Any other kind gets the generic
    ''' "Hinweis zu" text.
    ''' </summary>
    Public Function HinweisKurz(ByVal welt As Weltbild, ByVal h As Hinweis) As String
        Dim b As String = welt.Firma(h.TpKey)
        If String.Equals(h.Art, "mail_bounce", StringComparison.OrdinalIgnoreCase) Then _
            Return "Die Mail an " & b & If(String.IsNullOrWhiteSpace(h.BetrifftEmail), "", " (" & h.BetrifftEmail.Trim() & ")") & " kam nicht an"
        Return "Hinweis zu " & b
    End Function

    ''' <summary>Der Saldo laut Palettenkonto bis zum Ende des Uebertrags als Satz; leer ohne Saldo.</summary>
    Public Function UebertragSumme(ByVal welt As Weltbild, ByVal z As Bestaetigung) As String
        ' The balance is taken at the carry-over end, not at the cutoff date. Rueckmeldungsabsatz
        ' relies on "" to mean no balance.
        Dim saldoA As Decimal? = welt.Saldo(z.UebertragBis, z.TpKey, z.LtKey)
        If Not saldoA.HasValue Then Return ""
        Return "Summe aller Buchungen bis " & Stichtag(z.UebertragBis) & ": " &
               SaldoSatz(saldoA.Value, welt.SaldoRichtung, welt.Firma(welt.EigenfirmaTpKey), welt.Firma(z.TpKey), welt.Lt(z.LtKey))
    End Function

    ''' <summary>Die LT-Namen eines Ergebnis-Satzes, nach LT-Key sortiert, ohne Doppelte, als Liste verbunden.</summary>
    Private Function LtNamen(ByVal welt As Weltbild, ByVal zeilen As IEnumerable(Of Pruefergebnis)) As String
        ' Ordering by key happens before de-duplicating names, so two keys with the same name
        ' collapse into one entry at the position of the smaller key.
        Dim namen As List(Of String) = zeilen.OrderBy(Function(p) p.Zeile.LtKey).Select(
            Function(p) welt.Lt(p.Zeile.LtKey)).Distinct().ToList()
        Return BelegListe(namen)
    End Function

    ''' <summary>Die Zeit eines Beleg-Kopfstandes; bei einem fehlenden Kopf null.</summary>
    Private Function KopfZeit(ByVal welt As Weltbild, ByVal kopfKey As Long) As Decimal
        ' A missing header sorts as 0, ahead of every header with a positive time.
        Dim k As Kopfstand = welt.Kopf(kopfKey)
        Return If(k Is Nothing, 0D, k.Zeit)
    End Function

    ''' <summary>
    ''' Builds the remark for one booking row. Whether the partner objected to anything in this
    ''' process and LT decides between "balance confirmed" and "booking approved, balance not
    ''' confirmed".
    ''' </summary>
    Public Function Bemerkung(ByVal welt As Weltbild, ByVal p As Pruefergebnis, ByVal zettelKoepfe As IEnumerable(Of Long), ByVal heute As Date) As String
        Dim z As Bestaetigung = p.Zeile
        Dim a As String = welt.Firma(welt.EigenfirmaTpKey)
        Dim b As String = welt.Firma(z.TpKey)
        Dim lt As String = welt.Lt(z.LtKey)
        Dim d As String = Datum(z.BestaetigtUmZeit, heute)
        Dim stichtagText As String = Stichtag(z.Stichtag)
        ' Empty when there is no earlier objection. It is added as a hint in either branch.
        Dim w As String = If(p.FruehererWiderspruchUm.HasValue, "hatte am " & Datum(p.FruehererWiderspruchUm, heute) & " widersprochen", "")
        Dim uebertrag As String = If(z.IstUebertrag, Stichtag(z.UebertragBis), "")
        Dim nachher As List(Of Rueckmeldungszeile) = welt.Rueckmeldung(z.CloudConfirmationId, z.LtKey)
        ' Any row of this process and LT whose decision is not "confirmed" counts as an objection.
        Dim widerspruchNachher As Boolean = nachher.Any(Function(r) r.Decision <> "confirmed")
        Dim satz As String
        If Not widerspruchNachher Then
            Dim hinweise As New List(Of String)()
            If uebertrag <> "" Then hinweise.Add("diese Buchung als Teil des Übertrags bis " & uebertrag)
            If w <> "" Then hinweise.Add(w)
            satz = "Confirm: " & b & " hat am " & d & " den Saldo " & lt & " per " & stichtagText & " bestätigt" &
                   If(hinweise.Count = 0, "", " (" & String.Join("; ", hinweise) & ")")
            ' The shipped balance on the row takes precedence, otherwise the account balance at
            ' the cutoff date. With neither, the sentence ends without a balance clause.
            Dim saldoA As Decimal? = If(z.SollSaldo.HasValue, z.SollSaldo, welt.Saldo(z.Stichtag, z.TpKey, z.LtKey))
            If saldoA.HasValue Then
                Dim r As Integer = If(z.SaldoRichtung.HasValue, z.SaldoRichtung.Value, welt.SaldoRichtung)
                satz &= ": " & SaldoSatz(saldoA.Value, r, a, b, lt)
            End If
        Else
            ' With an objection, the text names either this booking or the carry-over that
            ' contains it, and then states that the balance was not confirmed.
            satz = If(uebertrag = "",
                      "Confirm: " & b & " hat am " & d & " dieser Buchung zugestimmt" & If(w <> "", " (" & w & ")", ""),
                      "Confirm: " & b & " hat am " & d & " dem Übertrag " & lt & " bis " & uebertrag & " zugestimmt (Summe aller Buchungen bis dahin" & If(w <> "", "; " & w, "") & "); diese Buchung ist darin enthalten, einzeln wurde sie " & b & " in Confirm nicht vorgelegt") &
                   ". Den Saldo " & lt & " per " & stichtagText & " hat " & b & " nicht bestätigt"
            Dim belege As New List(Of String)()
            ' Headers from the caller are de-duplicated, sorted and restricted to keys above 0.
            ' When none remain, the cross-reference is left out.
            For Each k As Long In zettelKoepfe.Distinct().OrderBy(Function(x) x)
                If k > 0 Then belege.Add(Beleg(welt.Kopf(k), k))
            Next
            If belege.Count > 0 Then satz &= ": Widerspruch zu " & BelegListe(belege) & " (Wiedervorlage dort)"
        End If
        ' Always ends with the process number.
        Return satz & ". Vorgangsnummer: " & z.CloudConfirmationId
    End Function

    ''' <summary>
    ''' Builds one sentence for a row that could not be taken over. The partner's trimmed comment is
    ''' appended to every objection sentence.
    ''' </summary>
    Public Function NichtUebernommenText(ByVal welt As Weltbild, ByVal p As Pruefergebnis, ByVal heute As Date) As String
        Dim z As Bestaetigung = p.Zeile
        Dim b As String = welt.Firma(z.TpKey)
        Dim lt As String = welt.Lt(z.LtKey)
        Dim begruendung As String = If(String.IsNullOrWhiteSpace(z.Kommentar), "", " Begründung von " & b & ": " & Zitat(z.Kommentar.Trim()))
        ' Booking-exact rows describe the booking itself. Approvals get a short fixed sentence
        ' without the comment.
        If z.IstBuchungsgenau Then
            Dim angaben As String = AngabenLautVersand(welt, z, p.Ist, heute)
            If z.IstZustimmung Then Return "Zustimmung zu einer Buchung, die es nicht mehr gibt (" & angaben & ")."
            ' The receipt comes from the current state if it exists, otherwise from the shipped
            ' header, otherwise 0.
            Dim belegKey As Long = If(p.Ist IsNot Nothing, p.Ist.KopfKey, If(z.SollKopfKey.HasValue, z.SollKopfKey.Value, 0L))
            ' A header that still exists means the booking no longer sits between the two
            ' companies. Without a header, the receipt itself is gone.
            If welt.Kopf(belegKey) IsNot Nothing Then _
                Return "Widerspruch zu einer Buchung, deren " & BelegGenannt(welt.Kopf(belegKey), belegKey) & " inzwischen nicht mehr zwischen " & welt.Firma(welt.EigenfirmaTpKey) & " und " & b & " gebucht ist (" & angaben & ")." & begruendung
            Return "Widerspruch zu einer Buchung, deren Beleg es nicht mehr gibt (" & angaben & ")." & begruendung
        End If
        Dim stichtagText As String = Stichtag(z.Stichtag)
        ' A carry-over objection names its end date both as the scope and as the missing common
        ' receipt date.
        If z.IstUebertrag Then
            Dim bis As String = Stichtag(z.UebertragBis)
            Dim menge As String = ""
            ' The amount is negated with the same direction rule as in Saldozeilen, so the
            ' sentence shows the partner's figure.
            If z.KorrekturMenge.HasValue Then
                Dim r As Integer = If(z.SaldoRichtung.HasValue, z.SaldoRichtung.Value, welt.SaldoRichtung)
                menge = " (" & b & " nennt: " & SaldoSatz(-z.KorrekturMenge.Value, r, welt.Firma(welt.EigenfirmaTpKey), b, lt) & ")"
            End If
            Return b & " widerspricht dem Übertrag " & lt & " bis " & bis & menge & ", aber es gibt keinen gemeinsamen Beleg bis zum " & bis & "." & begruendung
        End If
        ' A correction without a common receipt still shows the partner's figure when it carries
        ' an amount.
        If z.IstKorrektur Then
            Dim menge As String = ""
            If z.KorrekturMenge.HasValue Then
                Dim r As Integer = If(z.SaldoRichtung.HasValue, z.SaldoRichtung.Value, welt.SaldoRichtung)
                menge = " (" & b & " nennt: " & SaldoSatz(-z.KorrekturMenge.Value, r, welt.Firma(welt.EigenfirmaTpKey), b, lt) & ")"
            End If
            Return b & " nennt eine andere Zahl für den Saldo " & lt & menge & ", aber es gibt keinen gemeinsamen Beleg bis zum " & stichtagText & "." & begruendung
        End If
        ' Any remaining row is a plain balance objection.
        Return b & " widerspricht dem Saldo " & lt & ", aber es gibt keinen gemeinsamen Beleg bis zum " & stichtagText & "." & begruendung
    End Function

    ''' <summary>
    ''' Rebuilds the preview from scratch. Rows are grouped under sort prefixes 1 (notes), 2 (not
    ''' taken over), 3 (undeliverable notices) and 4 (settled by themselves), and one ordinal sort
    ''' at the end puts the groups in that order.
    ''' </summary>
    Public Sub Vorschau(ByVal welt As Weltbild, ByVal erg As Importergebnis, ByVal heute As Date)
        erg.Vorschauzeilen.Clear()
        For Each z As Zettelauftrag In erg.Zettel
            ' First() requires every note job to hold at least one paragraph. The newest paragraph
            ' gives the feedback text, and all short forms are listed newest first.
            Dim letzter As Zettelabsatz = z.Absaetze.OrderByDescending(Function(x) x.Zeitpunkt).First()
            erg.Vorschauzeilen.Add(New Vorschauzeile() With {
                .Bereich = Vorschaubereich.BitteAnsehen, .Partner = welt.Firma(z.PartnerTpKey),
                .Rueckmeldung = If(z.Absaetze.Count = 1, letzter.Quelle, Anzahl(z.Absaetze.Count, "Meldung", "Meldungen") & ", zuletzt " & letzter.Quelle),
                .Beleg = z.Belegnr, .KopfKey = z.KopfKey, .Zettel = If(z.Neu, "neu", "ergänzt"),
                .Text = String.Join(" / ", z.Absaetze.OrderByDescending(Function(x) x.Zeitpunkt).Select(Function(x) x.Kurz)),
                .Zetteltext = z.Block, .Sortierung = "1|" & welt.Firma(z.PartnerTpKey) & "|" & z.Belegnr})
        Next
        ' Rows that were not taken over are grouped per partner and process, so one preview row
        ' covers one feedback.
        For Each g As IGrouping(Of String, Pruefergebnis) In erg.Ergebnisse.Where(Function(p) p.Urteil = Urteil.NichtUebernommen).GroupBy(
                Function(p) p.Zeile.TpKey & "|" & p.Zeile.CloudConfirmationId)
            Dim alle As List(Of Pruefergebnis) = g.ToList()
            Dim z As Bestaetigung = alle(0).Zeile
            Dim saetze As List(Of String) = alle.Select(Function(p) NichtUebernommenText(welt, p, heute)).ToList()
            ' One sentence is shown as is. Several give a count, the first three sentences and a
            ' double-click hint, and the full list goes into Zetteltext.
            Dim text As String = If(saetze.Count = 1, saetze(0),
                Anzahl(saetze.Count, "Meldung", "Meldungen") & " ohne passenden Beleg: " & String.Join(" ", saetze.Take(3)) & If(saetze.Count > 3, " … (Doppelklick zeigt alle " & saetze.Count & ")", ""))
            erg.Vorschauzeilen.Add(New Vorschauzeile() With {
                .Bereich = Vorschaubereich.BitteAnsehen, .Partner = welt.Firma(z.TpKey),
                .Rueckmeldung = RueckmeldungText(z, heute),
                .Beleg = "", .Zettel = "", .Text = "Nichts übernommen, nur zur Kenntnis: " & text,
                .Zetteltext = If(saetze.Count > 1, String.Join(Umbruch, saetze), ""),
                .Sortierung = "2|" & welt.Firma(z.TpKey) & "|" & z.Zeitpunkt.ToString(CultureInfo.InvariantCulture)})
        Next
        ' Only notices that could not be placed on a note appear here.
        For Each r As Hinweisergebnis In erg.Hinweise.Where(Function(x) Not x.Zustellbar)
            Dim h As Hinweis = r.Hinweis
            erg.Vorschauzeilen.Add(New Vorschauzeile() With {
                .Bereich = Vorschaubereich.BitteAnsehen, .Partner = welt.Firma(h.TpKey),
                .Rueckmeldung = "Mail-Hinweis vom " & Datum(h.ErkanntUmZeit, heute),
                .Beleg = "", .Zettel = "", .Text = "Nur zur Kenntnis: " & HinweisKurz(welt, h) & ". Es gibt keinen gemeinsamen Beleg, an den ein Zettel passt. " & If(h.Text, "").Trim(),
                .Sortierung = "3|" & welt.Firma(h.TpKey)})
        Next
        ' Groups every result of the import by partner and process. Each verdict type produces at
        ' most one row, and its sub-key |1 to |4 fixes the order within the feedback.
        For Each g As IGrouping(Of String, Pruefergebnis) In erg.Ergebnisse.GroupBy(Function(p) p.Zeile.TpKey & "|" & p.Zeile.CloudConfirmationId)
            Dim alle As List(Of Pruefergebnis) = g.ToList()
            Dim z As Bestaetigung = alle(0).Zeile
            Dim b As String = welt.Firma(z.TpKey)
            Dim zeit As String = "4|" & b & "|" & z.Zeitpunkt.ToString(CultureInfo.InvariantCulture)
            Dim gruen As Integer = alle.Where(Function(p) p.Urteil = Urteil.WirdGruen).Count()
            If gruen > 0 Then erg.Vorschauzeilen.Add(Erledigt(b, z, heute, zeit & "|1", Anzahl(gruen, "Buchung wird", "Buchungen werden") & " grün."))
            Dim schon As Integer = alle.Where(Function(p) p.Urteil = Urteil.BereitsBestaetigt).Count()
            If schon > 0 Then
                ' Counts already-confirmed rows that the own company marked itself. The wording
                ' distinguishes one row in total, one of several, and several of several.
                Dim versand As Integer = alle.Where(Function(p) p.Urteil = Urteil.BereitsBestaetigt AndAlso p.VonASelbst).Count()
                Dim eigene As String = welt.Firma(welt.EigenfirmaTpKey)
                Dim text As String = Anzahl(schon, "Buchung ist", "Buchungen sind") & " bereits bestätigt – nichts zu tun."
                If versand > 0 Then
                    If schon = 1 Then
                        text &= " " & eigene & " hatte sie selbst als bestätigt markiert, nicht über Confirm."
                    ElseIf versand = 1 Then
                        text &= " Eine davon hatte " & eigene & " selbst als bestätigt markiert, nicht über Confirm."
                    Else
                        text &= " " & versand & " davon hatte " & eigene & " selbst als bestätigt markiert, nicht über Confirm."
                    End If
                End If
                erg.Vorschauzeilen.Add(Erledigt(b, z, heute, zeit & "|2", text))
            End If
            ' Changed bookings are split into individual ones (|3) and carry-over ones (|4)
            ' because the outlook for the partner differs.
            Dim geaend As Integer = alle.Where(Function(p) p.Urteil = Urteil.InzwischenGeaendert AndAlso Not p.Zeile.IstUebertrag).Count()
            If geaend > 0 Then erg.Vorschauzeilen.Add(Erledigt(b, z, heute, zeit & "|3",
                Anzahl(geaend, "Zustimmung betrifft eine Buchung, die", "Zustimmungen betreffen Buchungen, die") & " inzwischen geändert " & If(geaend = 1, "wurde. Sie wird", "wurden. Sie werden") & " nicht grün, " & "und " & b & " bekommt sie mit der nächsten Aufstellung neu."))
            Dim geaendUe As Integer = alle.Where(Function(p) p.Urteil = Urteil.InzwischenGeaendert AndAlso p.Zeile.IstUebertrag).Count()
            If geaendUe > 0 Then erg.Vorschauzeilen.Add(Erledigt(b, z, heute, zeit & "|4",
                Anzahl(geaendUe, "Zustimmung betrifft eine Buchung", "Zustimmungen betreffen Buchungen") & " aus dem Übertrag. " & If(geaendUe = 1, "Sie wird nicht grün, weil sie nach der Zustimmung geändert wurde. ", "Sie werden nicht grün, weil sie nach der Zustimmung geändert wurden. ") & b & " bekommt den Übertrag nur als Summe vorgelegt."))
        Next
        ' The ordinal comparison of the composite keys makes the numeric prefixes decide the group
        ' order first.
        erg.Vorschauzeilen.Sort(Function(x, y) String.CompareOrdinal(x.Sortierung, y.Sortierung))
    End Sub

    ''' <summary>
    ''' A row for the settled area. Receipt and note fields keep their defaults.
    ''' </summary>
    Private Function Erledigt(ByVal b As String, ByVal z As Bestaetigung, ByVal heute As Date, ByVal sort As String, ByVal text As String) As Vorschauzeile
        Return New Vorschauzeile() With {.Bereich = Vorschaubereich.ErledigtSichVonSelbst, .Partner = b,
            .Rueckmeldung = RueckmeldungText(z, heute), .Text = text, .Sortierung = sort}
    End Function

    ''' <summary>
    ''' Same wording as the Quelle of feedback paragraphs, so preview rows for one feedback read
    ''' alike.
    ''' </summary>
    Public Function RueckmeldungText(ByVal z As Bestaetigung, ByVal heute As Date) As String
        Dim s As String = Stichtag(z.Stichtag)
        Return "Rückmeldung vom " & Datum(z.BestaetigtUmZeit, heute) & If(s = "", "", " (per " & s & ")")
    End Function

    ''' <summary>
    ''' geschrieben switches between future and past tense and adds "Fertig." in front.
    ''' </summary>
    Public Function Zusammenfassung(ByVal erg As Importergebnis, ByVal geschrieben As Boolean) As String
        If erg.Leer Then Return "Keine offenen Rückmeldungen und keine Hinweise."
        Dim teile As New List(Of String)()
        Dim gruen As Integer = erg.Anzahl(Urteil.WirdGruen)
        If gruen > 0 Then teile.Add(If(geschrieben, Anzahl(gruen, "Buchung ist", "Buchungen sind") & " jetzt grün", Anzahl(gruen, "Buchung wird", "Buchungen werden") & " grün"))
        Dim schon As Integer = erg.Anzahl(Urteil.BereitsBestaetigt)
        If schon > 0 Then teile.Add(Anzahl(schon, If(geschrieben, "Buchung war", "Buchung ist"), If(geschrieben, "Buchungen waren", "Buchungen sind")) & " bereits bestätigt")
        Dim geaend As Integer = erg.Anzahl(Urteil.InzwischenGeaendert)
        If geaend > 0 Then teile.Add(Anzahl(geaend, "Zustimmung betrifft eine inzwischen geänderte Buchung", "Zustimmungen betreffen inzwischen geänderte Buchungen"))
        Dim neue As Integer = erg.AnzahlNeueZettel
        Dim ergaenzte As Integer = erg.AnzahlErgaenzteZettel
        ' New and extended notes share one phrase when both exist, for example "1 neuer und 2
        ' ergänzte Zettel".
        If neue > 0 AndAlso ergaenzte > 0 Then
            teile.Add(neue & If(neue = 1, " neuer", " neue") & " und " & ergaenzte & If(ergaenzte = 1, " ergänzter Zettel", " ergänzte Zettel"))
        ElseIf neue > 0 Then
            teile.Add(Anzahl(neue, "neuer Zettel", "neue Zettel"))
        ElseIf ergaenzte > 0 Then
            teile.Add(Anzahl(ergaenzte, "ergänzter Zettel", "ergänzte Zettel"))
        End If
        Dim nurZurKenntnis As Integer = erg.AnzahlNurZurKenntnis
        If nurZurKenntnis > 0 Then teile.Add(Anzahl(nurZurKenntnis, "Meldung", "Meldungen") & " nur zur Kenntnis (nichts übernommen)")
        ' Guarantees a non-empty list, so s always has at least one character before the
        ' capitalisation below.
        If teile.Count = 0 Then teile.Add("nichts zu übernehmen")
        Dim s As String = String.Join(", ", teile) & "."
        ' Only the first character is upper-cased; the rest stays as written.
        Return If(geschrieben, "Fertig. ", "") & Char.ToUpper(s(0), CultureInfo.InvariantCulture) & s.Substring(1)
    End Function

    ''' <summary>Ob ein Text unveraendert durch die Windows-1252-Grenze von Confirm geht.</summary>
    Public Function IstWin1252(ByVal text As String) As Boolean
        ' True exactly when FremdeZeichen finds nothing, including for Nothing.
        Return FremdeZeichen(text) = ""
    End Function

    ''' <summary>
    ''' Die Zeichen eines Textes, die jenseits von Windows-1252 liegen; leer, wenn der Text
    ''' ganz in der Confirm-Grenze bleibt.
    ''' </summary>
    Public Function FremdeZeichen(ByVal text As String) As String
        ' Nothing yields "" and therefore counts as fitting.
        If text Is Nothing Then Return ""
        Dim fremd As New StringBuilder()
        For Each c As Char In text
            Dim code As Integer = Convert.ToInt32(c)
            ' Everything below 128 passes, control characters included.
            If code < 128 Then Continue For                                      ' Steuer- und US-ASCII
            ' Codes 160 to 255 pass directly because they are kept as single bytes in
            ' Windows-1252.
            If code >= 160 AndAlso code <= 255 Then Continue For                 ' Westeuropa (incl. Umlaute)
            ' Codes 128 to 159 and everything above 255 pass only when listed in Win1252Extra; all
            ' others are collected.
            If Win1252Extra.IndexOf(c) >= 0 Then Continue For                    ' im CP1252 anders belegte Zeichen
            fremd.Append(c)
        Next
        ' Each offending character is appended once per occurrence, so repeats appear repeatedly
        ' in the result.
        Return fremd.ToString()
    End Function
End Module
