Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Turns confirmation rows and notices into one planned import result in fixed passes. The helpers
''' share no module-level state: everything lives in the Importergebnis and in a Buchungszustand
''' created for each call.
''' </summary>
Public Module Planer

    ''' <summary>
    ''' Die Planung: Was passiert mit jeder Rückmeldungszeile, was
    ''' wird gebucht, was wird grün, welcher Zettel geht mit welchen
    ''' Absätzen wohin.
    ''' </summary>
    Public Function Planen(zeilen As IList(Of Bestaetigung),
            hinweise As IList(Of Hinweis), welt As Weltbild, heute As Date) _
            As Importergebnis
        ' The own-company key is copied from the world snapshot, and its name is looked up through
        ' welt.Firma with that same key.
        Dim erg As New Importergebnis With {
            .EigenfirmaTpKey = welt.EigenfirmaTpKey,
            .EigenfirmaName = welt.Firma(welt.EigenfirmaTpKey)
        }
        ' Keys of all input rows and notices are recorded up front in input order, before any
        ' ordering or filtering. ZettelOrte later uses ZeilenKeys to leave out world feedback rows
        ' that this plan already covers.
        For Each z In zeilen
            erg.ZeilenKeys.Add(z.Key)
        Next
        For Each hw In hinweise
            erg.HinweisKeys.Add(hw.Key)
        Next
        ' Chronological order matters because Buchungszustand is updated row by row. A later row
        ' therefore sees the green state and the answers written by earlier rows.
        Dim geordnet = Reihenfolge(zeilen)
        Dim zustand As New Buchungszustand(welt)

        '1. Buchungen in chronologischer Reihenfolge prüfen und den
        '   Zustand der Buchungen dabei fortschreiben.
        For Each z In geordnet
            Dim p As New Pruefergebnis With {.Zeile = z}
            erg.Ergebnisse.Add(p)
            If z.IstBuchungsgenau Then PruefeBuchung(p, welt, zustand)
            ' A carry-over row is recorded at carry-over level only when IstZustimmung equals
            ' IstBuchungsgenau, so only booking-exact consents and non-booking-exact
            ' contradictions qualify. For example, a carry-over consent that is not booking-exact
            ' is skipped.
            If z.IstUebertrag AndAlso z.IstZustimmung = z.IstBuchungsgenau _
                    Then zustand.AntwortetUebertrag(p)
        Next
        '2. Zeilen der Saldo- und Übertrag-Ebene
        For Each p In erg.Ergebnisse
            ' This pass runs after all booking rows because JuengsterWidersprochenerBeleg, reached
            ' from PruefeSaldoebene for corrections, reads the Widerspruch verdicts of the whole
            ' plan.
            If p.Zeile.IstBuchungsgenau Then Continue For
            PruefeSaldoebene(p, welt, erg)
        Next
        '3. Sammelzettel und späte Orte
        Dim sammel = Sammelgruppen(welt, erg)
        ' Sammelgruppen must come first: SpaeteOrte resolves earlier plan contradictions through
        ' ZettelZiel, which reads sammel and the ImSammelzettel flags set there.
        SpaeteOrte(welt, erg, sammel)
        '4. Hinweise
        For Each hw In hinweise.OrderBy(Function(x) x.Key)
            ' Notices are handled in key order, and each one is paired with the reference header
            ' that welt.Bezugskopf finds for its partner, load carrier and cutoff date.
            erg.Hinweise.Add(New Hinweisergebnis(hw,
                welt.Bezugskopf(hw.TpKey, hw.LtKey, hw.Stichtag)))
        Next
        '5. Zettel und die Orte, an denen ein Kopf bearbeitet wird
        Dim orte = ZettelOrte(welt, erg, sammel)
        PlaneZettel(welt, erg, sammel, orte, heute)
        PlaneGruen(welt, erg, orte, heute)
        ' The status is set only after every verdict is final. InzwischenGeaendert and
        ' NichtUebernommen become "storniert", and every other verdict becomes "imported".
        For Each p In erg.Ergebnisse
            p.NeuerStatus = If(p.Urteil = Urteil.InzwischenGeaendert OrElse
                p.Urteil = Urteil.NichtUebernommen, "storniert", "imported")
        Next
        Texte.Vorschau(welt, erg, heute)
        erg.Zusammenfassung = Texte.Zusammenfassung(erg, False)
        ' The signature is computed last so that it covers the statuses, remarks and notes filled
        ' in by the steps above.
        erg.Signatur = Signatur(erg)
        Return erg
    End Function

    ''' <summary>
    ''' Builds a total, repeatable order: by time, then by cutoff date and confirmation id compared
    ''' ordinally, and finally by key. Rows with equal timestamps therefore keep the same sequence,
    ''' and so the same signature, on every run.
    ''' </summary>
    Public Function Reihenfolge(zeilen As IEnumerable(Of Bestaetigung)) _
            As List(Of Bestaetigung)
        Return zeilen.OrderBy(Function(z) z.Zeitpunkt) _
            .ThenBy(Function(z) z.Stichtag, StringComparer.Ordinal) _
            .ThenBy(Function(z) z.CloudConfirmationId, StringComparer.Ordinal) _
            .ThenBy(Function(z) z.Key).ToList()
    End Function

#Region "Buchungszustand"

    ''' <summary>
    ''' Running state of the chronological pass: per-booking green overrides, the bookings turned
    ''' green in this plan, the last answer per booking and partner, and the carry-over answers per
    ''' partner and load carrier.
    ''' </summary>
    Private NotInheritable Class Buchungszustand

        Private ReadOnly _welt As Weltbild
        Private ReadOnly _gruen As New Dictionary(Of Long, Boolean)
        Private ReadOnly _durchConfirm As New HashSet(Of Long)
        Private ReadOnly _letzte As New Dictionary(Of String, Pruefergebnis)
        Private ReadOnly _uebertrag As _
            New Dictionary(Of String, List(Of Uebertragsantwort))
        Private ReadOnly _uebertragGesehen As New HashSet(Of String)

        Public Sub New(welt As Weltbild)
            _welt = welt
        End Sub

        ''' <summary>
        ''' Green state set in this plan wins. Otherwise a booking is green when its current state
        ''' exists with a nonzero ValidKey; a booking missing from _gruen with ValidKey 0 yields
        ''' False.
        ''' </summary>
        Public Function IstGruen(bk As Long, ist As Buchungsstand) As Boolean
            Dim g As Boolean
            If _gruen.TryGetValue(bk, g) Then Return g
            Return ist IsNot Nothing AndAlso ist.ValidKey <> 0
        End Function

        ''' <summary>
        ''' Also remembers that the green came from this plan, so a later consent for the same
        ''' booking becomes BereitsBestaetigt with VonASelbst False.
        ''' </summary>
        Public Sub WirdGruen(bk As Long)
            _gruen(bk) = True
            _durchConfirm.Add(bk)
        End Sub

        ''' <summary>
        ''' True when this plan turned the booking green, or when its current ValidKey is one of the
        ''' world's own valid keys.
        ''' </summary>
        Public Function DurchConfirm(bk As Long, ist As Buchungsstand) As Boolean
            If _durchConfirm.Contains(bk) Then Return True
            Return ist IsNot Nothing AndAlso _welt.EigeneValidKeys.Contains(ist.ValidKey)
        End Function

        ''' <summary>
        ''' Looks for the latest earlier answer to the same booking and partner in up to three
        ''' sources: the world's stored decision, the last answer in this plan and, for consents
        ''' only, carry-over answers. The strictly latest one wins, and it is stored on p only if it
        ''' is a contradiction.
        ''' </summary>
        Public Sub LetzterWiderspruch(p As Pruefergebnis)
            Dim z = p.Zeile
            Dim zeitpunkt = z.Zeitpunkt
            Dim frueh = _welt.LetzteEntscheidungVor(z.BewegungKey, zeitpunkt, z.TpKey)
            Dim imPlan As Pruefergebnis = Nothing
            ' A plan answer counts only if it is strictly earlier than this row; one with an equal
            ' or later timestamp is dropped.
            If Not _letzte.TryGetValue(Schluessel(p), imPlan) OrElse
                imPlan.Zeile.Zeitpunkt >= zeitpunkt Then imPlan = Nothing
            ' Decimal.MinValue as the start means that any candidate found beats it.
            Dim kandidatZeit As Decimal = Decimal.MinValue
            Dim kandidatImport As FruehererWiderspruch = Nothing
            Dim kandidatPlan As Pruefergebnis = Nothing
            Dim kandidatWiderspruch As Boolean = False
            If frueh IsNot Nothing Then
                kandidatZeit = frueh.Zeit
                kandidatImport = frueh
                kandidatWiderspruch = frueh.IstWiderspruch
            End If
            ' A plan answer replaces the world decision only when it is strictly later, so on a
            ' tie the world decision stays.
            If imPlan IsNot Nothing AndAlso imPlan.Zeile.Zeitpunkt > kandidatZeit Then
                kandidatZeit = imPlan.Zeile.Zeitpunkt
                kandidatImport = Nothing
                kandidatPlan = imPlan
                kandidatWiderspruch = Not imPlan.Zeile.IstZustimmung
            End If
            If z.IstZustimmung Then
                'Bei einer Zustimmung zählen auch frühere Antworten der
                'Übertrag-Ebene, deren Grenze nach dem Zeitpunkt der
                'Buchung liegt.
                Dim sollZeit = If(p.Ist IsNot Nothing, p.Ist.Zeit,
                    If(z.SollZeit.HasValue, z.SollZeit.Value, 0D))
                Dim u = _welt.LetzteUebertragAntwortVor(z.TpKey, z.LtKey,
                    sollZeit, zeitpunkt)
                If u IsNot Nothing AndAlso u.Zeit > kandidatZeit Then
                    kandidatZeit = u.Zeit
                    kandidatImport = u
                    kandidatPlan = Nothing
                    kandidatWiderspruch = u.IstWiderspruch
                End If
                Dim liste As List(Of Uebertragsantwort) = Nothing
                If _uebertrag.TryGetValue(PartnerLt(z), liste) Then
                    For Each a In liste
                        Dim az = a.Antwort.Zeile.Zeitpunkt
                        ' A plan carry-over answer counts when it is earlier than this row, later
                        ' than the current candidate, and its boundary lies after the booking
                        ' time. With sollZeit 100, a boundary of 150 qualifies and a boundary of
                        ' 100 does not.
                        If az < zeitpunkt AndAlso az > kandidatZeit AndAlso
                                sollZeit < a.Grenze Then
                            kandidatZeit = az
                            kandidatImport = Nothing
                            kandidatPlan = a.Antwort
                            kandidatWiderspruch = Not a.Antwort.Zeile.IstZustimmung
                        End If
                    Next
                End If
            End If
            ' When the latest earlier answer is a consent, or none was found, nothing is recorded.
            ' A contradiction that was later overridden by a consent therefore does not reach this
            ' row.
            If Not kandidatWiderspruch Then Exit Sub
            ' Only one of FruehererWiderspruch and FruehererImport is set: the plan answer if it
            ' won, otherwise the world answer.
            If kandidatPlan IsNot Nothing Then
                p.FruehererWiderspruch = kandidatPlan
            Else
                p.FruehererImport = kandidatImport
            End If
            p.FruehererWiderspruchUm = kandidatZeit
        End Sub

        ''' <summary>
        ''' Nimmt eine Antwort der Übertrag-Ebene in den chronologischen
        ''' Lauf auf, damit spätere Zustimmungen sie als früheren
        ''' Widerspruch finden. Nur Antworten, deren Übertrag-Stichtag
        ''' eine Grenze ergibt, werden aufgenommen.
        ''' </summary>
        Public Sub AntwortetUebertrag(p As Pruefergebnis)
            Dim z = p.Zeile
            Dim grenze = Zeit.StichtagGrenze(z.UebertragBis)
            ' Rows whose carry-over date yields no boundary are never recorded.
            If Not grenze.HasValue Then Exit Sub
            ' HashSet.Add returns False for a repeat, so each combination of confirmation id,
            ' partner, load carrier, carry-over date and consent-or-contradiction is stored once.
            ' The first occurrence in chronological order is the one kept.
            If Not _uebertragGesehen.Add(z.CloudConfirmationId & "|" &
                    PartnerLt(z) & "|" & z.UebertragBis &
                    "|" & If(z.IstZustimmung, "Z", "W")) Then Exit Sub
            Dim liste As List(Of Uebertragsantwort) = Nothing
            If Not _uebertrag.TryGetValue(PartnerLt(z), liste) Then
                liste = New List(Of Uebertragsantwort)
                _uebertrag(PartnerLt(z)) = liste
            End If
            liste.Add(New Uebertragsantwort With {.Antwort = p,
                .Grenze = grenze.Value})
        End Sub

        ''' <summary>
        ''' Invariant culture keeps the numbers free of culture-specific formatting, so keys built
        ''' in different passes match.
        ''' </summary>
        Private Shared Function PartnerLt(z As Bestaetigung) As String
            Return z.TpKey.ToString(CultureInfo.InvariantCulture) & "|" &
                z.LtKey.ToString(CultureInfo.InvariantCulture)
        End Function

        Private NotInheritable Class Uebertragsantwort
            Public Property Antwort As Pruefergebnis
            Public Property Grenze As Decimal
        End Class

        Public Sub Antwortet(p As Pruefergebnis)
            ' The entry is overwritten, and rows arrive in chronological order, so _letzte holds
            ' the most recent answer for each booking and partner.
            _letzte(Schluessel(p)) = p
        End Sub

        Private Shared Function Schluessel(p As Pruefergebnis) As String
            Return p.Zeile.BewegungKey.ToString(CultureInfo.InvariantCulture) &
                "|" & p.Zeile.TpKey.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

    Private Sub PruefeBuchung(p As Pruefergebnis, welt As Weltbild,
            zustand As Buchungszustand)
        Dim z = p.Zeile
        Dim bk = z.BewegungKey
        ' The booking's current state is kept on p because the checks below and later SollZeit
        ' comparisons read p.Ist.
        Dim ist = welt.Buchung(bk)
        p.Ist = ist
        ' The target header is the booking's current header, else the row's expected header, else
        ' 0. For a contradiction, kopfPasst then requires that header to exist and belong to the
        ' own company and this partner.
        Dim zielKey = If(ist IsNot Nothing, ist.KopfKey,
            If(z.SollKopfKey.HasValue, z.SollKopfKey.Value, 0L))
        Dim kopf = welt.Kopf(zielKey)
        Dim kopfPasst = kopf IsNot Nothing AndAlso
            kopf.GehoertZu(welt.EigenfirmaTpKey, z.TpKey)
        p.Gruende.AddRange(DriftPruefung.Abweichungen(z, ist))
        ' Any drift reason between the row and the booking's current state marks the row as
        ' changed, which later turns a consent into InzwischenGeaendert.
        p.Geaendert = p.Gruende.Count > 0
        ' Green is read before Entscheiden can mark the booking green, so a consent sees the state
        ' left by earlier rows.
        Dim gruen = zustand.IstGruen(bk, ist)
        Entscheiden(p, welt, zustand, ist, zielKey, kopfPasst, gruen)
        ' Recorded after the decision. If it were stored first, LetzterWiderspruch would find p
        ' itself, drop it for its equal timestamp, and lose the previous answer.
        zustand.Antwortet(p)
    End Sub

    Private Sub Entscheiden(p As Pruefergebnis, welt As Weltbild,
            zustand As Buchungszustand, ist As Buchungsstand,
            zielKey As Long, kopfPasst As Boolean, gruen As Boolean)
        Dim z = p.Zeile
        Dim bk = z.BewegungKey
        ' Consent: a missing booking gives NichtUebernommen, drift gives InzwischenGeaendert, an
        ' already green booking gives BereitsBestaetigt, and anything else gives WirdGruen. Only
        ' the last two look for an earlier contradiction.
        If z.IstZustimmung Then
            If ist Is Nothing Then
                p.Urteil = Urteil.NichtUebernommen
                p.ZielKopfKey = 0
            ElseIf p.Geaendert Then
                p.Urteil = Urteil.InzwischenGeaendert
                p.ZielKopfKey = ist.KopfKey
            ElseIf gruen Then
                p.Urteil = Urteil.BereitsBestaetigt
                p.ZielKopfKey = ist.KopfKey
                ' VonASelbst is True when the green came neither from a consent in this plan nor
                ' from one of the own valid keys.
                p.VonASelbst = Not zustand.DurchConfirm(bk, ist)
                zustand.LetzterWiderspruch(p)
            Else
                p.Urteil = Urteil.WirdGruen
                p.ZielKopfKey = ist.KopfKey
                zustand.LetzterWiderspruch(p)
                zustand.WirdGruen(bk)
            End If
        Else
            ' Contradiction: it is kept only if the target header belongs to the own company and
            ' the partner. Otherwise it gets NichtUebernommen with target 0.
            If Not kopfPasst Then
                p.Urteil = Urteil.NichtUebernommen
                p.ZielKopfKey = 0
            Else
                p.Urteil = Urteil.Widerspruch
                p.ZielKopfKey = zielKey
                ' Records whether the booking was already green when the contradiction arrived.
                p.WarSchonGruen = gruen
                zustand.LetzterWiderspruch(p)
            End If
        End If
    End Sub

    Private Sub PruefeSaldoebene(p As Pruefergebnis, welt As Weltbild,
            erg As Importergebnis)
        Dim z = p.Zeile
        Dim ziel As Long = 0
        ' Order of the cases: carry-over contradiction, then correction, then plain consent, then
        ' anything else as a contradiction to the balance. Carry-over contradictions look up the
        ' header for UebertragBis, while the others use Stichtag.
        If z.IstUebertrag AndAlso Not z.IstZustimmung Then
            p.Urteil = Urteil.WiderspruchZumUebertrag
            ziel = welt.Bezugskopf(z.TpKey, z.LtKey, z.UebertragBis)
        ElseIf z.IstKorrektur Then
            p.Urteil = Urteil.Korrektur
            ' A correction goes to the youngest contradicted header of the same process and load
            ' carrier. Only when there is none does it fall back to the header for the cutoff
            ' date.
            ziel = JuengsterWidersprochenerBeleg(welt, erg,
                z.CloudConfirmationId, z.LtKey, z.TpKey)
            If ziel = 0 Then _
                ziel = welt.Bezugskopf(z.TpKey, z.LtKey, z.Stichtag)
        ElseIf z.IstZustimmung Then
            p.Urteil = Urteil.NichtUebernommen
        Else
            p.Urteil = Urteil.WiderspruchZumSaldo
            ziel = welt.Bezugskopf(z.TpKey, z.LtKey, z.Stichtag)
        End If
        ' Covers both a missing target (0) and a negative one. Either way the row ends up with
        ' NichtUebernommen and target 0, which is also the result for every saldo-level consent.
        If ziel <= 0 Then
            p.Urteil = Urteil.NichtUebernommen
            ziel = 0
        End If
        p.ZielKopfKey = ziel
    End Sub

    ''' <summary>
    ''' Der jüngste Kopf, in dem eine Buchung dieses Vorgangs und
    ''' Ladungsträgers widersprochen wurde: im Plan oder in einer
    ''' früheren Rückmeldung.
    ''' </summary>
    Private Function JuengsterWidersprochenerBeleg(welt As Weltbild,
            erg As Importergebnis, vorgang As String, ltKey As Long,
            tpKey As Long) As Long
        ' Collects headers from plan rows judged Widerspruch for this process and load carrier,
        ' and from earlier world feedback rows that have a booking and are not confirmed. For
        ' those, the booking's current header is preferred over the stored one. Partner filtering
        ' is left to Juengster.
        Dim koepfe As New HashSet(Of Long)
        For Each p In erg.Ergebnisse
            If p.Urteil = Urteil.Widerspruch AndAlso p.ZielKopfKey > 0 AndAlso
                    p.Zeile.LtKey = ltKey AndAlso
                    p.Zeile.CloudConfirmationId = vorgang Then
                koepfe.Add(p.ZielKopfKey)
            End If
        Next
        For Each u In welt.Rueckmeldung(vorgang, ltKey)
            If u.BewegungKey > 0 AndAlso u.Decision <> "confirmed" Then
                Dim ist = welt.Buchung(u.BewegungKey)
                koepfe.Add(If(ist IsNot Nothing, ist.KopfKey, u.KopfKey))
            End If
        Next
        Return Juengster(welt, koepfe, tpKey)
    End Function

    Private Function Juengster(welt As Weltbild, koepfe As IEnumerable(Of Long),
            tpKey As Long) As Long
        ' Ignores headers that do not exist or do not belong to the own company and the partner.
        ' It picks the latest Zeit, with ties going to the larger key: Zeit 5 with key 10 against
        ' Zeit 5 with key 12 gives 12. It returns 0 when nothing qualifies.
        Dim best As Kopfstand = Nothing
        For Each bezugsKey In koepfe
            Dim k = welt.Kopf(bezugsKey)
            If k Is Nothing OrElse Not k.GehoertZu(welt.EigenfirmaTpKey,
                    tpKey) Then Continue For
            If best Is Nothing OrElse k.Zeit > best.Zeit OrElse
                    (k.Zeit = best.Zeit AndAlso k.Key > best.Key) Then best = k
        Next
        Return If(best Is Nothing, 0L, best.Key)
    End Function

#End Region

#Region "Sammelzettel und späte Orte"

    ''' <summary>
    ''' Widersprüche, die mit mindestens zwei Buchungen zu derselben
    ''' Rückmeldung gehören, gehen auf einen Sammelzettel zum jüngsten
    ''' widersprochenen Kopf; Korrekturen derselben Rückmeldung gehen mit.
    ''' </summary>
    Private Function Sammelgruppen(welt As Weltbild, erg As Importergebnis) _
            As Dictionary(Of String, Long)
        Dim sammel As New Dictionary(Of String, Long)
        ' Booking-exact rows are grouped by feedback key. A group qualifies with at least two
        ' Widerspruch verdicts, no consent row, no confirmed world decision and a positive
        ' youngest header. For example, two Widerspruch rows plus one NichtUebernommen row
        ' qualify.
        For Each g In erg.Ergebnisse.Where(Function(p) p.Zeile.IstBuchungsgenau) _
                .GroupBy(Function(p) Weltbild.RueckmeldungSchluessel(
                    p.Zeile.CloudConfirmationId, p.Zeile.LtKey))
            Dim zeilen = g.ToList()
            ' The first row represents the group, since the grouping key is built from its
            ' confirmation id and load carrier.
            Dim bestaeg = zeilen(0).Zeile
            If zeilen.Where(Function(p) p.Urteil = Urteil.Widerspruch).Count() < 2 _
                    Then Continue For
            If zeilen.Any(Function(p) p.Zeile.IstZustimmung) Then Continue For
            If welt.Rueckmeldung(bestaeg.CloudConfirmationId, bestaeg.LtKey) _
                    .Any(Function(r) r.Decision = "confirmed") Then Continue For
            Dim ziel = JuengsterWidersprochenerBeleg(welt, erg,
                bestaeg.CloudConfirmationId, bestaeg.LtKey, bestaeg.TpKey)
            If ziel <= 0 Then Continue For
            ' Only Widerspruch rows are flagged. Rejected rows of a qualifying group keep their
            ' own treatment.
            sammel(g.Key) = ziel
            For Each p In zeilen
                If p.Urteil = Urteil.Widerspruch Then p.ImSammelzettel = True
            Next
            ' Corrections from the saldo pass with the same feedback key join the collective note,
            ' and their target is overwritten with the collective header.
            For Each p In erg.Ergebnisse
                If p.Urteil = Urteil.Korrektur AndAlso
                        Weltbild.RueckmeldungSchluessel(p.Zeile.CloudConfirmationId,
                        p.Zeile.LtKey) = g.Key Then
                    p.ImSammelzettel = True
                    p.ZielKopfKey = ziel
                End If
            Next
        Next
        Return sammel
    End Function

    ''' <summary>
    ''' Bestimmt für Zustimmungen nach einem früheren Widerspruch den
    ''' Kopf, an dem dieser Widerspruch bearbeitet wurde; -1, wenn
    ''' keiner gefunden wird.
    ''' </summary>
    Private Sub SpaeteOrte(welt As Weltbild, erg As Importergebnis,
            sammel As Dictionary(Of String, Long))
        ' uebertragOrte caches header searches per feedback key and partner, and gelesen caches
        ' trails per header and process, so repeated consents do not redo the same searches. The
        ' "U|" prefix keeps carry-over entries apart from collective entries in the shared
        ' dictionary.
        Dim uebertragOrte As New Dictionary(Of String, Long)
        Dim gelesen As New Dictionary(Of String, Zettelspur)
        For Each p In erg.Ergebnisse
            If Not p.Zeile.IstZustimmung OrElse Not p.FruehererWiderspruchUm.HasValue _
                    Then Continue For
            Dim zielOrt As Long = 0
            ' Earlier plan contradiction: the consent goes to where that contradiction's note
            ' goes. An earlier world carry-over answer: it goes to the youngest header with a
            ' carry-over paragraph.
            If p.FruehererWiderspruch IsNot Nothing Then
                zielOrt = ZettelZiel(p.FruehererWiderspruch, sammel)
            ElseIf p.FruehererImport IsNot Nothing AndAlso
                    p.FruehererImport.UebertragBis <> "" Then
                Dim frueh = p.FruehererImport
                Dim sp = "U|" & Weltbild.RueckmeldungSchluessel(
                    frueh.Vorgang, frueh.LtKey) & "|" &
                    p.Zeile.TpKey.ToString(CultureInfo.InvariantCulture)
                If Not uebertragOrte.TryGetValue(sp, zielOrt) Then
                    zielOrt = Uebertragsort(welt, gelesen, frueh.Vorgang,
                        frueh.LtKey, p.Zeile.TpKey)
                    uebertragOrte(sp) = zielOrt
                End If
            ElseIf p.FruehererImport IsNot Nothing Then
                ' Any other earlier world answer goes to the youngest collective-paragraph header
                ' if that feedback went onto a collective note. Otherwise it goes to its own
                ' target header when the trail has paragraphs or a matching old contradiction.
                Dim frueh = p.FruehererImport
                Dim lt = welt.Lt(frueh.LtKey)
                Dim spur = LiesSpur(welt, gelesen, p.ZielKopfKey, frueh.Vorgang)
                Dim strittig = StrittigeLts(welt, frueh.Vorgang) > 1
                Dim alterWidersprach = spur IsNot Nothing AndAlso _
                    spur.AlteWidersprueche.Any(Function(k) _
                        Texte.IstAlterWiderspruch(k, lt, strittig))
                If WarSammelzettel(welt, frueh.Vorgang, frueh.LtKey) Then
                    Dim sp = Weltbild.RueckmeldungSchluessel(frueh.Vorgang,
                        frueh.LtKey) & "|" &
                        p.Zeile.TpKey.ToString(CultureInfo.InvariantCulture)
                    If Not uebertragOrte.TryGetValue(sp, zielOrt) Then
                        zielOrt = Sammelabsatzort(welt, gelesen, frueh.Vorgang,
                            frueh.LtKey, p.Zeile.TpKey)
                        uebertragOrte(sp) = zielOrt
                    End If
                    ' When no collective header is found (-1) but an old contradiction matches,
                    ' the consent falls back to its own target header.
                    If zielOrt <= 0 AndAlso alterWidersprach Then zielOrt = p.ZielKopfKey
                ElseIf (spur IsNot Nothing AndAlso spur.Absaetze.Count > 0) OrElse
                        alterWidersprach Then
                    zielOrt = p.ZielKopfKey
                End If
            End If
            ' -1 means "searched but no place found"; Absatzort then falls back to the row's own
            ' target header.
            p.SpaetOrt = If(zielOrt > 0, zielOrt, -1)
        Next
    End Sub

    Private Function StrittigeLts(welt As Weltbild, vorgang As String) As Integer
        ' Counts the process's load carriers that have at least one world feedback row not marked
        ' confirmed.
        Return welt.LadungstraegerDer(vorgang) _
            .Where(Function(l) welt.Rueckmeldung(vorgang, l) _
                .Any(Function(r) r.Decision <> "confirmed")).Count()
    End Function

    ''' <summary>
    ''' Collects, for each unconfirmed feedback row with a booking, both its stored header and the
    ''' booking's current header (0 if the booking is missing), when that header's trail has a
    ''' collective paragraph for this load carrier. strittig is true when more than one load carrier
    ''' of the process went onto a collective note.
    ''' </summary>
    Private Function Sammelabsatzort(welt As Weltbild,
            gelesen As Dictionary(Of String, Zettelspur), vorgang As String,
            ltKey As Long, tpKey As Long) As Long
        Dim lt = welt.Lt(ltKey)
        Dim strittig = welt.LadungstraegerDer(vorgang) _
            .Where(Function(l) WarSammelzettel(welt, vorgang, l)).Count() > 1
        Dim koepfe As New List(Of Long)
        For Each r In welt.Rueckmeldung(vorgang, ltKey)
            If r.BewegungKey <= 0 OrElse r.Decision = "confirmed" Then Continue For
            Dim ist = welt.Buchung(r.BewegungKey)
            For Each k In {r.KopfKey, If(ist Is Nothing, 0L, ist.KopfKey)}
                Dim spur = LiesSpur(welt, gelesen, k, vorgang)
                If spur IsNot Nothing AndAlso _
                        spur.Absaetze.Any(Function(a) _
                            Texte.IstSammelabsatz(a, lt, strittig)) Then _
                    koepfe.Add(k)
            Next
        Next
        Dim bester = Juengster(welt, koepfe, tpKey)
        Return If(bester > 0, bester, -1)
    End Function

    ''' <summary>
    ''' Scans every header that has note texts. strittig is true when the world's carry-over
    ''' contradictions for this process span more than one load carrier.
    ''' </summary>
    Private Function Uebertragsort(welt As Weltbild,
            gelesen As Dictionary(Of String, Zettelspur), vorgang As String,
            ltKey As Long, tpKey As Long) As Long
        Dim lt = welt.Lt(ltKey)
        Dim strittig = welt.UebertragWidersprueche.Where(Function(f) _
            f.Vorgang = vorgang).Select(Function(f) f.LtKey).Distinct().Count() > 1
        Dim koepfe As New List(Of Long)
        For Each bezugsKey In welt.Zetteltexte.Keys
            Dim spur = LiesSpur(welt, gelesen, bezugsKey, vorgang)
            If spur IsNot Nothing AndAlso spur.Absaetze.Any(Function(a) _
                    Texte.IstUebertragAbsatz(a, lt, strittig)) Then _
                koepfe.Add(bezugsKey)
        Next
        Dim bester = Juengster(welt, koepfe, tpKey)
        Return If(bester > 0, bester, -1)
    End Function

    ''' <summary>
    ''' The key is "header|process". A Nothing result is cached as well, so TryGetValue finds it and
    ''' a missing trail is not fetched again.
    ''' </summary>
    Private Function LiesSpur(welt As Weltbild,
            gelesen As Dictionary(Of String, Zettelspur), kopfKey As Long,
            vorgang As String) As Zettelspur
        Dim sp = kopfKey.ToString(CultureInfo.InvariantCulture) & "|" & vorgang
        Dim spur As Zettelspur = Nothing
        If Not gelesen.TryGetValue(sp, spur) Then
            spur = welt.Spur(kopfKey, vorgang)
            gelesen(sp) = spur
        End If
        Return spur
    End Function

    Private Function Absatzort(p As Pruefergebnis) As Long
        ' Late consents with a place search go to the found place, or to their own target header
        ' when the search gave -1. Every other row uses ZielKopfKey.
        If p.Zeile.IstZustimmung AndAlso
                p.FruehererWiderspruchUm.HasValue AndAlso
                p.SpaetOrt <> 0 Then
            Return If(p.SpaetOrt > 0, p.SpaetOrt, p.ZielKopfKey)
        End If
        Return p.ZielKopfKey
    End Function

    ''' <summary>
    ''' Ging die Rückmeldung auf einen Sammelzettel?
    ''' </summary>
    Private Function WarSammelzettel(welt As Weltbild, vorgang As String,
            ltKey As Long) As Boolean
        ' A confirmed decision rules out a collective note. Otherwise at least two rows with a
        ' booking and status "imported" are needed, which mirrors the minimum of two in
        ' Sammelgruppen.
        Dim rueck = welt.Rueckmeldung(vorgang, ltKey)
        If rueck.Any(Function(r) r.Decision = "confirmed") Then Return False
        Return rueck.Where(Function(r) r.BewegungKey > 0 AndAlso
            r.Status = "imported").Count() >= 2
    End Function

    ''' <summary>
    ''' Eine Zustimmung nach einem früheren Widerspruch, für die ein
    ''' später Ort gefunden wurde.
    ''' </summary>
    Private Function IstSpaet(p As Pruefergebnis) As Boolean
        ' Only consents that are green or becoming green, that had an earlier contradiction and
        ' that have a positive late place count; -1 does not.
        If (p.Urteil = Urteil.WirdGruen OrElse
            p.Urteil = Urteil.BereitsBestaetigt) AndAlso
            p.FruehererWiderspruchUm.HasValue Then _
            Return p.SpaetOrt > 0
        Return False
    End Function

#End Region

#Region "Zettel und Orte"

    Private Sub PlaneZettel(welt As Weltbild, erg As Importergebnis,
            sammel As Dictionary(Of String, Long),
            orte As Dictionary(Of String, HashSet(Of Long)), heute As Date)
        ' bestehend holds the headers that get a paragraph from a verdict or a deliverable notice.
        ' Together with the headers that already have notes, hatZettel decides whether a late
        ' consent may add a paragraph to its place.
        Dim bestehend As New HashSet(Of Long)
        For Each p In erg.Ergebnisse
            Dim ziel = ZettelZiel(p, sammel)
            If ziel > 0 Then bestehend.Add(ziel)
        Next
        For Each b In erg.Hinweise
            If b.Zustellbar Then bestehend.Add(b.BezugsKopfKey)
        Next
        Dim hatZettel As New HashSet(Of Long)(welt.KoepfeMitZettel)
        hatZettel.UnionWith(bestehend)
        Dim absaetze As New List(Of Zettelabsatz)
        Dim absaetzeKoepfe As New List(Of Long)
        For Each g In sammel
            ' zeilen(0) exists because Sammelgruppen only adds groups with at least two flagged
            ' Widerspruch rows.
            Dim zeilen = erg.Ergebnisse.Where(Function(p) _
                p.ImSammelzettel AndAlso p.Urteil = Urteil.Widerspruch AndAlso
                Weltbild.RueckmeldungSchluessel(p.Zeile.CloudConfirmationId,
                p.Zeile.LtKey) = g.Key).ToList()
            Dim korrekturen = erg.Ergebnisse.Where(Function(p) _
                p.ImSammelzettel AndAlso p.Urteil = Urteil.Korrektur AndAlso
                Weltbild.RueckmeldungSchluessel(p.Zeile.CloudConfirmationId,
                p.Zeile.LtKey) = g.Key).ToList()
            Dim rueckanz = welt.Rueckmeldung(zeilen(0).Zeile.CloudConfirmationId,
                    zeilen(0).Zeile.LtKey) _
                    .Where(Function(t) t.BewegungKey > 0 AndAlso
                        t.Decision <> "confirmed") _
                    .Select(Function(t) t.BewegungKey).Distinct().Count()
            ' The count of contested bookings is at least the number of non-consent booking-exact
            ' plan rows with the same key: one in the world and three in the plan give 3.
            rueckanz = Math.Max(rueckanz, erg.Ergebnisse.Where(Function(p) _
                p.Zeile.IstBuchungsgenau AndAlso Not p.Zeile.IstZustimmung AndAlso
                Weltbild.RueckmeldungSchluessel(p.Zeile.CloudConfirmationId,
                p.Zeile.LtKey) = g.Key).Count())
            absaetze.Add(Texte.Sammelabsatz(welt, g.Value, zeilen,
                korrekturen, rueckanz, OrteDerRueckmeldung(welt, orte,
                zeilen(0).Zeile.CloudConfirmationId), heute))
            absaetzeKoepfe.Add(g.Value)
        Next
        ' Non-collective rows are grouped by paragraph place and confirmation id. A group is
        ' written only if it holds a contradiction-type verdict, or a late consent whose place has
        ' or will get a note. AndAlso binds tighter than OrElse here.
        For Each g In erg.Ergebnisse.Where(Function(p) Absatzort(p) > 0 AndAlso
                Not p.ImSammelzettel).GroupBy(Function(p) _
                Absatzort(p).ToString(CultureInfo.InvariantCulture) & "|" &
                p.Zeile.CloudConfirmationId)
            Dim zeilen = g.ToList()
            Dim zielOrt = Absatzort(zeilen(0))
            Dim hatUrteil = zeilen.Any(Function(p) _
                p.Urteil = Urteil.Widerspruch OrElse _
                p.Urteil = Urteil.Korrektur OrElse _
                p.Urteil = Urteil.WiderspruchZumSaldo OrElse _
                p.Urteil = Urteil.WiderspruchZumUebertrag OrElse _
                IstSpaet(p) AndAlso hatZettel.Contains(zielOrt))
            If Not hatUrteil Then Continue For
            absaetze.Add(Texte.Rueckmeldungsabsatz(welt, zielOrt, zeilen,
                OrteDerRueckmeldung(welt, orte,
                zeilen(0).Zeile.CloudConfirmationId), heute))
            absaetzeKoepfe.Add(zielOrt)
        Next
        ' absaetze and absaetzeKoepfe are parallel lists: index i pairs a paragraph with its
        ' header. Notices are appended after collective and feedback paragraphs.
        For Each b In erg.Hinweise
            If Not b.Zustellbar Then Continue For
            absaetze.Add(Texte.Hinweisabsatz(welt, b.Hinweis, heute))
            absaetzeKoepfe.Add(b.BezugsKopfKey)
        Next
        ' The SortedDictionary orders notes by header key, while paragraphs keep insertion order.
        ' The first paragraph for a header sets PartnerTpKey, and Neu marks headers that had no
        ' note before.
        Dim zettel As New SortedDictionary(Of Long, Zettelauftrag)
        For i = 0 To absaetze.Count - 1
            Dim kk = absaetzeKoepfe(i)
            Dim za As Zettelauftrag = Nothing
            If Not zettel.TryGetValue(kk, za) Then
                za = New Zettelauftrag With {
                    .KopfKey = kk,
                    .Belegnr = Texte.Beleg(welt.Kopf(kk), kk),
                    .PartnerTpKey = absaetze(i).PartnerTpKey,
                    .Neu = Not welt.KoepfeMitZettel.Contains(kk)
                }
                zettel(kk) = za
            End If
            za.Absaetze.Add(absaetze(i))
        Next
        erg.Zettel.AddRange(zettel.Values)
    End Sub

    Private Function ZettelZiel(p As Pruefergebnis,
            sammel As Dictionary(Of String, Long)) As Long
        ' Collective rows go to their group's header, or 0 if the group is unknown. Other rows
        ' have a note target only for contradiction-type verdicts; consents and rejected rows
        ' return 0.
        If p.ImSammelzettel Then
            Dim ziel As Long
            If sammel.TryGetValue(Weltbild.RueckmeldungSchluessel(
                    p.Zeile.CloudConfirmationId, p.Zeile.LtKey), ziel) Then _
                Return ziel
            Return 0
        End If
        Select Case p.Urteil
            Case Urteil.Widerspruch, Urteil.Korrektur,
                 Urteil.WiderspruchZumSaldo, Urteil.WiderspruchZumUebertrag
                Return p.ZielKopfKey
            Case Else
                Return 0
        End Select
    End Function

    Private Function ZettelOrte(welt As Weltbild, erg As Importergebnis,
            sammel As Dictionary(Of String, Long)) _
            As Dictionary(Of String, HashSet(Of Long))
        ' Maps each feedback key to the headers where it is handled. Plan rows contribute their
        ' note target, and earlier world rows contribute their header.
        Dim orte As New Dictionary(Of String, HashSet(Of Long))
        For Each p In erg.Ergebnisse
            Dim ziel = ZettelZiel(p, sammel)
            If ziel > 0 Then _
                Ort(orte, Weltbild.RueckmeldungSchluessel(
                    p.Zeile.CloudConfirmationId, p.Zeile.LtKey)).Add(ziel)
        Next
        Dim planZeilen As New HashSet(Of Long)(erg.ZeilenKeys)
        For Each g In welt.Rueckmeldungen
            For Each z As Rueckmeldungszeile In g.Value
                ' Skips world rows that are already in this plan, have no booking, or are
                ' confirmed. Only "imported" rows whose header exists and already has a note
                ' count.
                If Not (Not planZeilen.Contains(z.StagingKey) AndAlso
                        z.BewegungKey > 0) OrElse
                        z.Decision = "confirmed" Then Continue For
                If z.Status <> "imported" Then Continue For
                Dim ist = welt.Buchung(z.BewegungKey)
                Dim bezugsKey = If(ist IsNot Nothing, ist.KopfKey, z.KopfKey)
                If welt.Kopf(bezugsKey) Is Nothing OrElse
                        Not welt.KoepfeMitZettel.Contains(bezugsKey) Then _
                    Continue For
                Ort(orte, g.Key).Add(bezugsKey)
            Next
        Next
        Return orte
    End Function

    Private Function Ort(orte As Dictionary(Of String, HashSet(Of Long)),
            schluessel As String) As HashSet(Of Long)
        Dim o As HashSet(Of Long) = Nothing
        If Not orte.TryGetValue(schluessel, o) Then
            o = New HashSet(Of Long)()
            orte(schluessel) = o
        End If
        Return o
    End Function

    Private Function OrteDerRueckmeldung(welt As Weltbild,
            orte As Dictionary(Of String, HashSet(Of Long)), vorgang As String) _
            As IEnumerable(Of Long)
        Dim ergebnis As New HashSet(Of Long)
        ' Builds the key for load carrier 0 and drops its last character. The remaining prefix is
        ' then matched ordinally against every key in orte, and the headers of all matches are
        ' merged.
        Dim praefix = Weltbild.RueckmeldungSchluessel(vorgang, 0)
        praefix = praefix.Substring(0, praefix.Length - 1)
        For Each g In orte
            If g.Key.StartsWith(praefix, StringComparison.Ordinal) Then _
                ergebnis.UnionWith(g.Value)
        Next
        Return ergebnis
    End Function

#End Region

#Region "Grüne Nachtragungen"

    ''' <summary>
    ''' Fasst Zustimmungen, die grün werden, je Rückmeldung und
    ''' Bemerkung zu Grünaufträgen zusammen.
    ''' </summary>
    Private Sub PlaneGruen(welt As Weltbild, erg As Importergebnis,
            orte As Dictionary(Of String, HashSet(Of Long)), heute As Date)
        ' Only WirdGruen rows are handled. Rows that agree on every field in schluessel share one
        ' remark, so Texte.Bemerkung runs once per combination.
        Dim gruen As New Dictionary(Of String, Gruenauftrag)
        Dim bemerkungCache As New Dictionary(Of String, String)
        For Each p In erg.Ergebnisse
            If p.Urteil <> Urteil.WirdGruen Then Continue For
            Dim z = p.Zeile
            Dim schluessel = z.CloudConfirmationId & "|" & z.LtKey & "|" &
                z.Zeitpunkt & "|" & z.Stichtag & "|" & z.UebertragBis & "|" &
                If(z.SollSaldo.HasValue, z.SollSaldo.Value.ToString(
                    CultureInfo.InvariantCulture), "-") & "|" &
                If(z.SaldoRichtung.HasValue, z.SaldoRichtung.Value, 0) & "|" &
                If(p.FruehererWiderspruchUm.HasValue, p.FruehererWiderspruchUm.
                    Value.ToString(CultureInfo.InvariantCulture), "-")
            Dim bemerkung As String = Nothing
            If Not bemerkungCache.TryGetValue(schluessel, bemerkung) Then
                Dim seiten As HashSet(Of Long) = Nothing
                orte.TryGetValue(Weltbild.RueckmeldungSchluessel(
                    z.CloudConfirmationId, z.LtKey), seiten)
                bemerkung = Texte.Bemerkung(welt, p,
                    If(seiten, New HashSet(Of Long)), heute)
                bemerkungCache(schluessel) = bemerkung
            End If
            p.Bemerkung = bemerkung
            ' Orders are grouped per confirmation id, load carrier and remark text. The first row
            ' of a group sets CreateUser and CreateTime, which falls back to the wall-clock time
            ' of heute when no confirmation time is present.
            Dim auftragsKey = z.CloudConfirmationId & "|" & z.LtKey & "|" &
                p.Bemerkung
            Dim a As Gruenauftrag = Nothing
            If Not gruen.TryGetValue(auftragsKey, a) Then
                a = New Gruenauftrag With {
                    .CreateUser = z.BestaetigtVon,
                    .CreateTime = If(z.BestaetigtUmZeit.HasValue,
                        z.BestaetigtUmZeit.Value, Zeit.AlsWanduhr(heute)),
                    .Bemerkung = p.Bemerkung
                }
                gruen(auftragsKey) = a
                erg.Gruen.Add(a)
            End If
            a.Zeilen.Add(p)
        Next
    End Sub

#End Region

#Region "Signatur"

    ''' <summary>
    ''' SHA-256-Signatur des geplanten Ergebnisses: Zeilen, Zettel
    ''' und Hinweise.
    ''' </summary>
    Private Function Signatur(erg As Importergebnis) As String
        ' Rows are hashed in key order, and notes and notices in list order. Each line starts with
        ' Z, K or H, so the three kinds cannot run together.
        Dim text As New StringBuilder()
        For Each p In erg.Ergebnisse.OrderBy(Function(x) x.Zeile.Key)
            text.Append("Z").Append(p.Zeile.Key).Append("|").Append(CInt(p.Urteil)).
                Append("|").Append(p.ZielKopfKey).Append("|").Append(p.NeuerStatus).
                Append("|").Append(p.Bemerkung).Append(ControlChars.Lf)
        Next
        For Each z In erg.Zettel
            text.Append("K").Append(z.KopfKey).Append("|").Append(z.Neu).
                Append("|").Append(z.Block).Append(ControlChars.Lf)
        Next
        For Each b In erg.Hinweise
            text.Append("H").Append(b.Hinweis.Key).Append("|").
                Append(b.BezugsKopfKey).Append(ControlChars.Lf)
        Next
        Using sha = SHA256.Create()
            Dim h = sha.ComputeHash(Encoding.UTF8.GetBytes(text.ToString()))
            ' BitConverter gives dash-separated uppercase hex pairs. Removing the dashes leaves 64
            ' hex characters for the 32-byte hash.
            Return BitConverter.ToString(h).Replace("-", "")
        End Using
    End Function

#End Region

End Module
