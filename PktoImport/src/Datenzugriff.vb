' Reads pending confirmations and notices from the pkto_ext transport tables, and collects the
' current stock that a batch of them is checked against, without writing anything.
' LadeOffeneBestaetigungen and LadeOffeneHinweise produce the batch. LadeWeltbild then passes it
' through a fixed chain of private loaders. Each loader fills one part of a shared Weltbild, and
' later loaders build their key sets from what earlier ones stored. Key sets travel as PostgreSQL
' arrays built by LangListe and are matched with ANY. Small reader helpers map NULL columns to
' empty strings, zero or Nothing, depending on whether the caller must tell NULL apart from zero.
Option Strict On
Option Explicit On

Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Liest alles, was die Annahme aus der eigenen Datenhaltung braucht -
''' nur lesend.
''' 
''' LadeOffeneBestaetigungen holt die offenen Saldenbestaetigungen aus
''' dem Transportbereich pkto_ext.saldo_bestaetigung.
''' 
''' LadeWeltbild traegt zu einem Bestaetigungsstapel den Ist-Bestand
''' zusammen.
''' </summary>
Public Module Datenzugriff

    ' Namensliste der Transportspalten: kein SELECT * - erwarteter
    ' Bestand wird benannt.
    Private Const SpaltenBestaetigung As String =
        "key, command_id, cloud_confirmation_id, snapshot_id, periode, stichtag, " &
        "tp_key, lt_key, bewegung_key, decision, korrektur_menge, kommentar, " &
        "bestaetigt_von, bestaetigt_um_zeit, saldo_richtung, " &
        "source_counter_bewegungen, source_counter_bewegungen_kopf, " &
        "soll_tp1_lt, soll_tp1_lt_multi, soll_tp2_lt, soll_tp2_lt_multi, " &
        "soll_zeit, soll_kopf_key, soll_tp1_key, soll_tp2_key, soll_saldo, " &
        "status, uebertrag_bis"

    ''' <summary>
    ''' Column list for pkto_ext.hinweis. LadeOffeneHinweise reads these columns by name through
    ''' GetOrdinal, so a column renamed here must also be renamed in that reader.
    ''' </summary>
    Private Const SpaltenHinweis As String =
        "key, command_id, cloud_hinweis_id, art, tp_key, lt_key, snapshot_id, " &
        "periode, stichtag, betrifft_email, text, detail, erkannt_um_zeit, status"

    ''' <summary>
    ''' Die offenen Saldenbestaetigungen eines Ladungstraegers. Ohne
    ''' lt-Wahl (lt = 0) die aller Ladungstraeger, nach Vorgang und
    ''' Schluessel sortiert.
    ''' </summary>
    Public Function LadeOffeneBestaetigungen(verbindung As NpgsqlConnection,
                                             ltKey As Long,
                                             Optional nurKeys As ICollection(Of Long) = Nothing,
                                             Optional transaktion As NpgsqlTransaction = Nothing) _
        As List(Of Bestaetigung)
        ' Rows are appended in the query's ORDER BY. Rows of one Vorgang (cloud_confirmation_id)
        ' therefore come out next to each other and in key order.
        Dim ergebnis As New List(Of Bestaetigung)
        ' The keys filter is added to the SQL only when nurKeys is given. An empty nurKeys still
        ' adds it, and ANY over an empty array matches nothing, so the result is an empty list
        ' rather than all pending rows.
        Dim befehl As String =
          "SELECT " & SpaltenBestaetigung &
          "  FROM pkto_ext.saldo_bestaetigung" &
          " WHERE status = 'pending'" &
          "   AND (@lt = 0 OR lt_key = @lt)" &
          If(nurKeys Is Nothing, "", "   AND key = ANY(@keys)") &
          " ORDER BY cloud_confirmation_id, key"
        ' transaktion may be Nothing. Npgsql then runs the command outside an explicit
        ' transaction.
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            ' @lt is always bound. A value of 0 makes the first half of "(@lt = 0 OR lt_key =
            ' @lt)" true, so no filter on the load carrier applies. For example, ltKey 0 returns
            ' pending rows of every lt_key, while ltKey 7 returns only rows with lt_key 7.
            c.Parameters.AddWithValue("lt", NpgsqlDbType.Bigint, ltKey)
            ' LangListe binds the collection as a bigint array under the name the SQL uses in
            ' ANY(@keys).
            If nurKeys IsNot Nothing Then LangListe(c, "keys", nurKeys)
            ' The reader lives only inside this Using. Each row is turned into a Bestaetigung at
            ' once, before the next Read moves on.
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' One Bestaetigung per row, in the order the query returned.
                    ergebnis.Add(LiesBestaetigung(leser))
                End While
            End Using
        End Using
        ' The list is empty when no pending row matches; it is never Nothing.
        Return ergebnis
    End Function

    ''' <summary>
    ''' Maps one reader row to a Bestaetigung. Columns are looked up by name, so their order in
    ''' SpaltenBestaetigung does not matter. The key columns (key, tp_key, lt_key, bewegung_key) are
    ''' read with GetInt64 and no NULL check. Text columns turn NULL into "". The Nullbare helpers
    ''' keep NULL as Nothing, so an unset soll_* value stays distinct from a stored 0.
    ''' </summary>
    Private Function LiesBestaetigung(leser As NpgsqlDataReader) As Bestaetigung
        ' Text maps NULL to "", so the final Trim always has a string to work on. UebertragBis is
        ' the only field trimmed here. This matches the trim(uebertrag_bis) that
        ' LadeUebertragWidersprueche applies in SQL, so both sides compare the same trimmed text.
        Return New Bestaetigung() With {
            .Key = leser.GetInt64(leser.GetOrdinal("key")),
            .CommandId = Text(leser, "command_id"),
            .CloudConfirmationId = Text(leser, "cloud_confirmation_id"),
            .SnapshotId = Text(leser, "snapshot_id"),
            .Periode = Text(leser, "periode"),
            .Stichtag = Text(leser, "stichtag"),
            .TpKey = leser.GetInt64(leser.GetOrdinal("tp_key")),
            .LtKey = leser.GetInt64(leser.GetOrdinal("lt_key")),
            .BewegungKey = leser.GetInt64(leser.GetOrdinal("bewegung_key")),
            .Decision = Text(leser, "decision"),
            .KorrekturMenge = NullbareZahl(leser, "korrektur_menge"),
            .Kommentar = Text(leser, "kommentar"),
            .BestaetigtVon = Text(leser, "bestaetigt_von"),
            .BestaetigtUmZeit = NullbareZahl(leser, "bestaetigt_um_zeit"),
            .SaldoRichtung = NullbareGanzzahl(leser, "saldo_richtung"),
            .CounterBewegungen = NullbareLangzahl(leser, "source_counter_bewegungen"),
            .CounterBewegungenKopf = NullbareLangzahl(leser, "source_counter_bewegungen_kopf"),
            .SollTp1Lt = NullbareGanzzahl(leser, "soll_tp1_lt"),
            .SollTp1LtMulti = NullbareGanzzahl(leser, "soll_tp1_lt_multi"),
            .SollTp2Lt = NullbareGanzzahl(leser, "soll_tp2_lt"),
            .SollTp2LtMulti = NullbareGanzzahl(leser, "soll_tp2_lt_multi"),
            .SollZeit = NullbareZahl(leser, "soll_zeit"),
            .SollKopfKey = NullbareLangzahl(leser, "soll_kopf_key"),
            .SollTp1Key = NullbareLangzahl(leser, "soll_tp1_key"),
            .SollTp2Key = NullbareLangzahl(leser, "soll_tp2_key"),
            .SollSaldo = NullbareZahl(leser, "soll_saldo"),
            .Status = Text(leser, "status"),
            .UebertragBis = Text(leser, "uebertrag_bis").Trim()
        }
    End Function

    ''' <summary>
    ''' Die offenen Hinweise im Transportbereich.
    ''' </summary>
    Public Function LadeOffeneHinweise(verbindung As NpgsqlConnection,
                                       Optional nurKeys As ICollection(Of Long) = Nothing,
                                       Optional transaktion As NpgsqlTransaction = Nothing) _
        As List(Of Hinweis)
        ' Result in key order. As with the confirmations, an empty but non-Nothing nurKeys yields
        ' an empty list.
        Dim ergebnis As New List(Of Hinweis)
        ' Unlike the confirmation query, this one has no load-carrier filter: all pending notices
        ' are returned.
        Dim befehl As String =
          "SELECT " & SpaltenHinweis &
          "  FROM pkto_ext.hinweis" &
          " WHERE status = 'pending'" &
          If(nurKeys Is Nothing, "", "   AND key = ANY(@keys)") &
          " ORDER BY key"
        ' Only the keys array is bound, and only when nurKeys is given. Without it the SQL
        ' contains no parameter.
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            If nurKeys IsNot Nothing Then LangListe(c, "keys", nurKeys)
            ' Each row becomes a Hinweis straight away. Text, key and time columns follow the same
            ' NULL rules as LiesBestaetigung.
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ergebnis.Add(New Hinweis() With {
                        .Key = leser.GetInt64(leser.GetOrdinal("key")),
                        .CommandId = Text(leser, "command_id"),
                        .CloudHinweisId = Text(leser, "cloud_hinweis_id"),
                        .Art = Text(leser, "art"),
                        .TpKey = leser.GetInt64(leser.GetOrdinal("tp_key")),
                        .LtKey = leser.GetInt64(leser.GetOrdinal("lt_key")),
                        .SnapshotId = Text(leser, "snapshot_id"),
                        .Periode = Text(leser, "periode"),
                        .Stichtag = Text(leser, "stichtag"),
                        .BetrifftEmail = Text(leser, "betrifft_email"),
                        .Text = Text(leser, "text"),
                        .Detail = Text(leser, "detail"),
                        .ErkanntUmZeit = NullbareZahl(leser, "erkannt_um_zeit"),
                        .Status = Text(leser, "status")
                    })
                End While
            End Using
        End Using
        ' Possibly empty list, never Nothing.
        Return ergebnis
    End Function

    ''' <summary>
    ''' Zaehlt die offenen Vorgaenge und Hinweise, die zum Stand des
    ''' letzten Laufs (Zeilenschluessel) hinzugekommen sind.
    ''' </summary>
    Public Function ZaehleNeueOffene(verbindung As NpgsqlConnection,
                                     ltKey As Long,
                                     bekannteZeilen As ICollection(Of Long),
                                     bekannteHinweise As ICollection(Of Long)) As Integer
        ' Confirmation rows are counted by distinct cloud_confirmation_id, so a new Vorgang counts
        ' once however many rows it has. Notices count per row, and the load-carrier filter
        ' applies only to confirmations. Example: 3 unknown pending rows in 2 Vorgaenge plus 1
        ' unknown notice give 2 + 1 = 3. Known keys are excluded through NOT (key = ANY(...)).
        ' With an empty known set, ANY is false, so every pending row counts as new.
        Const befehl As String =
            "SELECT (SELECT count(DISTINCT cloud_confirmation_id) FROM pkto_ext.saldo_bestaetigung" &
            "         WHERE status = 'pending' AND (@lt = 0 OR lt_key = @lt) AND NOT (key = ANY(@z)))" &
            "     + (SELECT count(*) FROM pkto_ext.hinweis" &
            "         WHERE status = 'pending' AND NOT (key = ANY(@h)))"
        ' Runs without a transaction. The count reflects whatever is committed at the moment of
        ' the call.
        Using c As New NpgsqlCommand(befehl, verbindung)
            ' The same @lt = 0 convention as in LadeOffeneBestaetigungen applies to the
            ' confirmation half only.
            c.Parameters.AddWithValue("lt", NpgsqlDbType.Bigint, ltKey)
            ' Both known sets are passed as bigint arrays. An empty collection gives a zero-length
            ' array, not NULL, so NOT ANY stays true for every row.
            LangListe(c, "z", bekannteZeilen)
            LangListe(c, "h", bekannteHinweise)
            ' PostgreSQL returns the sum of two bigint counts as bigint, and Convert.ToInt32
            ' narrows it to Integer.
            Return Convert.ToInt32(c.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Der Schluessel der eigenen Firma - aus der Konfiguration
    ''' (owner_tp_key).
    ''' </summary>
    Public Function LadeEigenfirma(verbindung As NpgsqlConnection,
                                   Optional transaktion As NpgsqlTransaction = Nothing) As Long
        ' The owner key is stored as text under config key 'owner_tp_key' and is parsed here.
        Using befehl As New NpgsqlCommand(
                "SELECT value FROM pkto_ext.config WHERE key = 'owner_tp_key'",
                verbindung, transaktion)
            ' ExecuteScalar gives Nothing when no config row exists and DBNull when the value is
            ' NULL. Both lead to 0.
            Dim wert As Object = befehl.ExecuteScalar()
            ' 0 stands for "no own firm configured" and is returned instead of throwing.
            If wert Is Nothing OrElse wert Is DBNull.Value Then Return 0
            Dim schluessel As Long
            ' Surrounding blanks are tolerated, and only positive integers count. Example: " 42 "
            ' gives 42, while "-5", "0" or "abc" fall through and give 0.
            If Long.TryParse(CStr(wert).Trim(), schluessel) AndAlso schluessel > 0 Then
                Return schluessel
            End If
            ' Reached for unparsable or non-positive values.
            Return 0
        End Using
    End Function

    ''' <summary>
    ''' Die nutzbaren Bezeichnungen der Firmen - Kurzbezeichnung vor Name
    ''' 1, fuer Meldungen an den Nutzer.
    ''' </summary>
    Public Function LadeFirmen(verbindung As NpgsqlConnection,
                               tpKeys As ICollection(Of Long),
                               Optional transaktion As NpgsqlTransaction = Nothing) _
        As Dictionary(Of Long, String)
        ' Keys that have no row in tauschpartner get no entry. Callers must handle a missing key
        ' as well as an empty label.
        Dim ergebnis As New Dictionary(Of Long, String)
        ' The label is the trimmed short name if that is not blank, otherwise the trimmed bez1,
        ' otherwise "". Example: kurzbez "  " with bez1 " Nord " gives "Nord".
        Using befehl As New NpgsqlCommand(
                "SELECT key, COALESCE(NULLIF(trim(kurzbez), ''), trim(bez1), '') " &
                "FROM tauschpartner WHERE key = ANY(@k)",
                verbindung, transaktion)
            ' Every requested key travels in one array, so one query serves the whole set.
            LangListe(befehl, "k", tpKeys)
            ' Each row is read by position: column 0 is the key, column 1 the label.
            Using leser As NpgsqlDataReader = befehl.ExecuteReader()
                While leser.Read()
                    ' Assigned by index, so a key listed twice in the input still yields one entry
                    ' and no exception.
                    ergebnis(leser.GetInt64(0)) =
                        If(leser.IsDBNull(1), "", leser.GetString(1))
                End While
            End Using
        End Using
        ' Dictionary from partner key to display label; possibly empty.
        Return ergebnis
    End Function

    ''' <summary>
    ''' Das Weltbild zum gegebenen Bestaetigungsstapel: Ist-Salden zum
    ''' Stichtag, Ist-Buchungen zu den bestaetigten Positionen,
    ''' Bezugskoepfe der Bestandslisten, Kopfstaende und die
    ''' Wiedervorlage-Zettel, die Bezeichnungen der Partner und
    ''' der Ladungstraeger, das Vorzeichenformat und die eigenen valid_key -
    ''' nur lesend.
    ''' </summary>
    Public Function LadeWeltbild(verbindung As NpgsqlConnection,
                                 transaktion As NpgsqlTransaction,
                                 eigenfirma As Long,
                                 zeilen As IList(Of Bestaetigung),
                                 hinweise As IList(Of Hinweis)) As Weltbild
        ' The own firm key is set before any loader runs, because LadeBezugskopf and LadeSalden
        ' read it from w. The order of the following steps matters. Earlier loads decide which
        ' keys the later ones ask for: previous decisions feed the replies, replies feed bookings
        ' and heads, heads feed notes.
        Dim w As New Weltbild() With {.EigenfirmaTpKey = eigenfirma}
        ' Stored as -1 or +1 only; see LadeSaldoRichtung.
        w.SaldoRichtung = LadeSaldoRichtung(verbindung, transaktion)

        ' Fruehere Entscheidungen je Position. Der Decision-Vergleich ist
        ' case-sensitiv und auf den exakten Wert 'confirmed': alles
        ' andere zaehlt als Widerspruch.
        Dim positionen As New HashSet(Of Long)()
        ' Only rows that point at a position (BewegungKey > 0) have previous per-position
        ' decisions. Whole-balance rows carry 0 and are left out.
        For Each b In zeilen
            If b.BewegungKey > 0 Then positionen.Add(b.BewegungKey)
        Next
        ' Fills w.FruehereEntscheidungen. It must run before the reply step below, which reads the
        ' Vorgang of each earlier objection from it.
        LadeFruehereEntscheidungen(verbindung, transaktion, positionen, w)

        ' Partner der zugestimmten Positionen: deren fruehere
        ' Uebertragswidersprueche und -zustimmungen.
        Dim uebertragPartner As New HashSet(Of Long)()
        ' Only partners of consenting rows that point at a position are searched for earlier
        ' objections to an Uebertrag. Rows that disagree, and rows without a position, add no
        ' partner here.
        For Each b In zeilen
            If b.IstZustimmung AndAlso b.BewegungKey > 0 Then uebertragPartner.Add(b.TpKey)
        Next
        ' Fills w.UebertragWidersprueche and, if any exist, w.UebertragZustimmungen.
        ' BelegeMitNummer and LadeZetteltexte below read both.
        LadeUebertragWidersprueche(verbindung, transaktion, uebertragPartner, w)

        ' Rueckmeldungen zu den Vorgaengen des Stapels und zu den
        ' frueheren Widerspruechen.
        Dim vorgangsbelege As New HashSet(Of String)()
        ' Every Vorgang of the batch is asked for, so all of its rows are loaded, whatever their
        ' status.
        For Each b In zeilen
            vorgangsbelege.Add(b.CloudConfirmationId)
        Next
        ' The Vorgaenge of earlier objections are added too, so their rows are loaded along with
        ' the batch's own.
        For Each entscheidungen In w.FruehereEntscheidungen.Values
            For Each t In entscheidungen
                If t.IstWiderspruch Then vorgangsbelege.Add(t.Vorgang)
            Next
        Next
        ' Fills w.Rueckmeldungen, grouped by Vorgang and load carrier. The next two steps read it.
        LadeRueckmeldungen(verbindung, transaktion, vorgangsbelege, w)

        ' Buchungsstaende der Positionen des Stapels und der nicht
        ' zugestimmten Rueckmeldungen.
        Dim unerledigte As New HashSet(Of Long)()
        ' Positions whose booking state is needed: those in the batch, plus those from replies
        ' that did not consent.
        For Each b In zeilen
            If b.BewegungKey > 0 Then unerledigte.Add(b.BewegungKey)
        Next
        For Each rueckmeldungen As List(Of Rueckmeldungszeile) In w.Rueckmeldungen.Values
            For Each r In rueckmeldungen
                ' Exact, case-sensitive comparison. Any decision other than the literal
                ' "confirmed" counts as not consented, and its position is loaded too.
                If r.BewegungKey > 0 AndAlso r.Decision <> "confirmed" Then
                    unerledigte.Add(r.BewegungKey)
                End If
            Next
        Next
        ' Fills w.Buchungen. It must come before the head step, which takes KopfKey from each
        ' loaded booking, and before LadeEigeneValidKeys.
        LadeBuchungen(verbindung, transaktion, unerledigte, w)

        ' Bezugskoepfe: je Gegenstelle und Ladungstraeger, fuer die
        ' Zeilen ohne Position und fuer die Hinweise des Stapels.
        Dim partner As New HashSet(Of Long) From {eigenfirma}
        Dim ladungstraeger As New HashSet(Of Long)()
        For Each b In zeilen
            partner.Add(b.TpKey)
            ladungstraeger.Add(b.LtKey)
            ' A row without a position (BewegungKey 0) is checked against a stock list. For an
            ' Uebertrag the head is looked up before UebertragBis, otherwise before the Stichtag.
            If b.BewegungKey = 0 Then
                LadeBezugskopf(verbindung, transaktion, w, b.TpKey,
                               b.LtKey, If(b.IstUebertrag, b.UebertragBis, b.Stichtag))
            End If
        Next
        ' Every notice gets a reference head. A notice with LtKey 0 searches heads of any load
        ' carrier, and only LtKey > 0 adds a load carrier for labelling.
        For Each h In hinweise
            partner.Add(h.TpKey)
            If h.LtKey > 0 Then ladungstraeger.Add(h.LtKey)
            LadeBezugskopf(verbindung, transaktion, w, h.TpKey, h.LtKey, h.Stichtag)
        Next

        ' Koepfe: je Position der Buchungskopf, die Soll-Koepfe, die
        ' Koepfe der nicht zugestimmten Rueckmeldungen und die Bezugskoepfe.
        Dim koepfe As New HashSet(Of Long)()
        ' Heads to load: the head of each loaded booking, each stored target head, the heads of
        ' non-consenting replies, and each reference head found.
        For Each bewegung As Buchungsstand In w.Buchungen.Values
            koepfe.Add(bewegung.KopfKey)
        Next
        For Each b In zeilen
            If b.SollKopfKey.HasValue Then koepfe.Add(b.SollKopfKey.Value)
        Next
        ' Replies use KopfKey 0 when soll_kopf_key is NULL, so the > 0 check keeps these out. The
        ' same "confirmed" rule as above applies.
        For Each rueckmeldungen As List(Of Rueckmeldungszeile) In w.Rueckmeldungen.Values
            For Each r In rueckmeldungen
                If r.KopfKey > 0 AndAlso r.Decision <> "confirmed" Then
                    koepfe.Add(r.KopfKey)
                End If
            Next
        Next
        ' Bezugskoepfe stores 0 when no head was found, and such entries are skipped here.
        For Each kopfKey In w.Bezugskoepfe.Values
            If kopfKey > 0 Then koepfe.Add(kopfKey)
        Next
        ' Dazu die Koepfe, in deren Wiedervorlagetexten die Vorgaenge der
        ' Uebertragswidersprueche genannt sind.
        koepfe.UnionWith(BelegeMitNummer(verbindung, transaktion, w.UebertragWidersprueche.Select(
            Function(f) f.Vorgang)))
        ' 0 only ever means "no head". It is removed so the head loaders query real keys only.
        koepfe.Remove(0)
        ' The three head loaders use the same key set. LadeZetteltexte also needs the Vorgaenge
        ' filled earlier by the decision and Uebertrag steps.
        LadeKoepfe(verbindung, transaktion, koepfe, w)
        LadeZettel(verbindung, transaktion, koepfe, w)
        LadeZetteltexte(verbindung, transaktion, koepfe, w)

        ' Salden zu den Stichtagen der Vorgaenge; eine Zustimmung mit
        ' gespeichertem soll_saldo braucht ihren Stichtag nicht. Bei einem
        ' nicht zugestimmten Uebertrag auch der Saldo zum Uebertragsdatum.
        Dim stichtage As New HashSet(Of String)()
        ' A row needs the balance on its Stichtag unless it consents and already carries
        ' soll_saldo. Example: a consenting row with soll_saldo 12 adds no date. A non-consenting
        ' row adds its Stichtag and, if it is an Uebertrag, its UebertragBis as well.
        For Each b In zeilen
            If Not b.IstZustimmung OrElse Not b.SollSaldo.HasValue Then
                stichtage.Add(b.Stichtag)
            End If
            If b.IstUebertrag AndAlso Not b.IstZustimmung Then
                stichtage.Add(b.UebertragBis)
            End If
        Next
        ' One balance query per distinct date, each covering every partner. Blank or unusable
        ' dates are dropped inside LadeSalden.
        For Each stichtag As String In stichtage
            LadeSalden(verbindung, transaktion, w, stichtag, partner)
        Next

        ' Bezeichnungen der Firmen und der Ladungstraeger.
        For Each partnerFirma In LadeFirmen(verbindung, partner, transaktion)
            ' Labels are copied into w.Firmen by key. Partners without a tauschpartner row get no
            ' entry.
            w.Firmen(partnerFirma.Key) = partnerFirma.Value
        Next
        ' Load carriers named in replies are labelled too, not just those of the batch and its
        ' notices.
        For Each rueckmeldungen As List(Of Rueckmeldungszeile) In w.Rueckmeldungen.Values
            For Each r In rueckmeldungen
                ladungstraeger.Add(r.LtKey)
            Next
        Next
        ' Fills w.Ladungstraeger with labels, using the same short-name-first rule as LadeFirmen.
        LadeLadungstraeger(verbindung, transaktion, ladungstraeger, w)

        ' Must be last among the loaders, because its candidates come from w.Buchungen.
        LadeEigeneValidKeys(verbindung, transaktion, w)
        ' The returned Weltbild holds everything loaded. Every query ran through the caller's
        ' connection and transaktion.
        Return w
    End Function

    ''' <summary>
    ''' Das Vorzeichenformat nach den Metadaten.
    ''' </summary>
    Private Function LadeSaldoRichtung(verbindung As NpgsqlConnection,
                                       transaktion As NpgsqlTransaction) As Integer
        ' Reads one value from the view. Only its sign is kept.
        Using befehl As New NpgsqlCommand(
                "SELECT saldo_richtung FROM pkto_ext.v_systeminfo",
                verbindung, transaktion)
            ' Nothing (no row) and DBNull (NULL value) both fall back to +1.
            Dim wert As Object = befehl.ExecuteScalar()
            If wert Is Nothing OrElse wert Is DBNull.Value Then Return 1
            ' Any negative value becomes -1 and everything else +1. Example: -3 gives -1, while 0
            ' and 5 give 1.
            Return If(Convert.ToInt32(wert) < 0, -1, 1)
        End Using
    End Function

    ''' <summary>
    ''' Alle Zeilen der gegebenen Vorgaenge, je Vorgang und
    ''' Ladungstraeger gesammelt.
    ''' </summary>
    Private Sub LadeRueckmeldungen(verbindung As NpgsqlConnection,
                                   transaktion As NpgsqlTransaction,
                                   vorgaenge As ICollection(Of String),
                                   w As Weltbild)
        ' With no Vorgaenge the query is skipped and w.Rueckmeldungen stays as it was.
        If vorgaenge.Count = 0 Then Return
        ' All rows of the given Vorgaenge, pending or settled. soll_kopf_key NULL is read as 0,
        ' and callers treat that as "no head". ORDER BY key keeps each group's list in key order.
        Const befehl As String =
            "SELECT key, cloud_confirmation_id, lt_key, bewegung_key, decision, COALESCE(soll_kopf_key, 0), status" &
            "  FROM pkto_ext.saldo_bestaetigung" &
            " WHERE cloud_confirmation_id = ANY(@v)" &
            " ORDER BY key"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            ' Vorgaenge are strings, so they are bound as a text array rather than through
            ' LangListe.
            c.Parameters.AddWithValue("v", NpgsqlDbType.Array Or NpgsqlDbType.Text, vorgaenge.ToArray())
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Fields are read by position in the SELECT list: column 1
                    ' (cloud_confirmation_id) is used for the group key only and is not stored in
                    ' the row. decision and status are read with GetString and no NULL check.
                    Dim r As New Rueckmeldungszeile() With {
                        .StagingKey = leser.GetInt64(0),
                        .LtKey = leser.GetInt64(2),
                        .BewegungKey = leser.GetInt64(3),
                        .Decision = leser.GetString(4),
                        .KopfKey = leser.GetInt64(5),
                        .Status = leser.GetString(6)
                    }
                    ' Rows are grouped by Vorgang and load carrier. One Vorgang spanning two load
                    ' carriers gives two lists.
                    Dim schluessel As String =
                        Weltbild.RueckmeldungSchluessel(leser.GetString(1), r.LtKey)
                    Dim rueckmeldungen As List(Of Rueckmeldungszeile) = Nothing
                    ' The list for a group is created on its first row and reused for the rows
                    ' after it.
                    If Not w.Rueckmeldungen.TryGetValue(schluessel, rueckmeldungen) Then
                        rueckmeldungen = New List(Of Rueckmeldungszeile)()
                        w.Rueckmeldungen(schluessel) = rueckmeldungen
                    End If
                    rueckmeldungen.Add(r)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Die Buchungsstaende zu den gegebenen Positionen.
    ''' </summary>
    Private Sub LadeBuchungen(verbindung As NpgsqlConnection,
                              transaktion As NpgsqlTransaction,
                              keys As ICollection(Of Long),
                              w As Weltbild)
        ' No positions means no query, and w.Buchungen is left as it was.
        If keys.Count = 0 Then Return
        ' Inner join with the head. A position without a matching head row, or a key missing from
        ' bewegungen, gets no entry. Callers see this as an absent key in w.Buchungen.
        Const befehl As String =
            "SELECT b.key, b.bewegungen_kopf_key, b.lt_key, b.tp1_lt, b.tp1_lt_multi," &
            "       b.tp2_lt, b.tp2_lt_multi, b.valid_key," &
            "       k.tp1_key, k.tp2_key, k.zeit, k.belegnr" &
            "  FROM bewegungen b" &
            "  JOIN bewegungen_kopf k ON k.key = b.bewegungen_kopf_key" &
            " WHERE b.key = ANY(@k)"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            ' Position keys are passed as one bigint array.
            LangListe(c, "k", keys)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Gefunden is set on every loaded entry. Quantity columns that are NULL become
                    ' 0, a NULL valid_key becomes 0, and LadeEigeneValidKeys skips 0. A NULL zeit
                    ' becomes 0D and a NULL belegnr becomes "".
                    Dim b As New Buchungsstand() With {
                        .Gefunden = True,
                        .BewegungKey = leser.GetInt64(0),
                        .KopfKey = leser.GetInt64(1),
                        .LtKey = leser.GetInt64(2),
                        .Tp1Lt = GanzOderNull(leser, 3),
                        .Tp1LtMulti = GanzOderNull(leser, 4),
                        .Tp2Lt = GanzOderNull(leser, 5),
                        .Tp2LtMulti = GanzOderNull(leser, 6),
                        .ValidKey = If(leser.IsDBNull(7), 0L, leser.GetInt64(7)),
                        .Tp1Key = leser.GetInt64(8),
                        .Tp2Key = leser.GetInt64(9),
                        .Zeit = If(leser.IsDBNull(10), 0D, leser.GetDecimal(10)),
                        .Belegnr = If(leser.IsDBNull(11), "", leser.GetString(11))
                    }
                    ' Keyed by position. A later row with the same key would overwrite the earlier
                    ' one.
                    w.Buchungen(b.BewegungKey) = b
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Die frueheren eigenen Entscheidungen zu den gegebenen Positionen
    ''' (Zustimmung oder Widerspruch).
    ''' </summary>
    Private Sub LadeFruehereEntscheidungen(verbindung As NpgsqlConnection,
                                           transaktion As NpgsqlTransaction,
                                           keys As ICollection(Of Long),
                                           w As Weltbild)
        ' No positions means no query.
        If keys.Count = 0 Then Return
        ' Only settled rows (not 'pending') that have a decision time count as earlier decisions.
        ' There is no ORDER BY, so each list keeps the order the database returns.
        Const befehl As String =
            "SELECT bewegung_key, bestaetigt_um_zeit, cloud_confirmation_id, lt_key, decision, tp_key" &
            "  FROM pkto_ext.saldo_bestaetigung" &
            " WHERE bewegung_key = ANY(@k) AND status <> 'pending'" &
            "   AND bestaetigt_um_zeit IS NOT NULL"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            LangListe(c, "k", keys)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Several earlier decisions on one position are collected in one list.
                    Dim positionsKey As Long = leser.GetInt64(0)
                    Dim entscheidungen As List(Of FruehererWiderspruch) = Nothing
                    If Not w.FruehereEntscheidungen.TryGetValue(positionsKey, entscheidungen) Then
                        entscheidungen = New List(Of FruehererWiderspruch)()
                        w.FruehereEntscheidungen(positionsKey) = entscheidungen
                    End If
                    ' A single entry type holds both consents and objections. IstWiderspruch is
                    ' true for every decision other than the exact text "confirmed".
                    ' bestaetigt_um_zeit is read with GetDecimal, which the NOT NULL filter
                    ' guarantees a value for.
                    entscheidungen.Add(New FruehererWiderspruch() With {
                        .Zeit = leser.GetDecimal(1),
                        .Vorgang = leser.GetString(2),
                        .LtKey = leser.GetInt64(3),
                        .IstWiderspruch = leser.GetString(4) <> "confirmed",
                        .TpKey = leser.GetInt64(5)
                    })
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Der Kopf einer Bestandsliste der Eigenfirma bei der Gegenstelle:
    ''' der letzte vor der Grenze des Stichtags, bei lt-Wahl nur unter den
    ''' Koepfen mit Bewegungen dieses Ladungstraegers.
    ''' </summary>
    Private Sub LadeBezugskopf(verbindung As NpgsqlConnection,
                               transaktion As NpgsqlTransaction,
                               w As Weltbild,
                               partner As Long,
                               ltKey As Long,
                               stichtag As String)
        ' The cache key is partner, load carrier and date. Each combination is looked up once per
        ' Weltbild, and a miss is stored too.
        Dim schluessel As String = Weltbild.BezugSchluessel(partner, ltKey, stichtag)
        If w.Bezugskoepfe.ContainsKey(schluessel) Then Return
        ' The load-carrier clause is inserted only for ltKey > 0. Heads between the own firm and
        ' the partner are matched in either tp1/tp2 order. The newest head strictly before the
        ' limit wins, with the higher key breaking ties on equal zeit.
        Dim befehl As String =
            "SELECT k.key FROM bewegungen_kopf k" &
            If(ltKey > 0,
               " WHERE EXISTS (SELECT 1 FROM bewegungen b WHERE b.bewegungen_kopf_key = k.key AND b.lt_key = @lt) AND",
               " WHERE") &
            " ((k.tp1_key = @a AND k.tp2_key = @b) OR (k.tp1_key = @b AND k.tp2_key = @a))" &
            "   AND (CAST(@grenze AS numeric) IS NULL OR k.zeit < @grenze)" &
            " ORDER BY k.zeit DESC, k.key DESC LIMIT 1"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            ' @lt is bound even when the SQL has no load-carrier clause; Npgsql leaves an
            ' unreferenced parameter unused.
            c.Parameters.AddWithValue("lt", NpgsqlDbType.Bigint, ltKey)
            c.Parameters.AddWithValue("a", NpgsqlDbType.Bigint, w.EigenfirmaTpKey)
            c.Parameters.AddWithValue("b", NpgsqlDbType.Bigint, partner)
            ' A date that Zeit.StichtagGrenze cannot turn into a limit is sent as NULL.
            ' CAST(@grenze AS numeric) IS NULL then removes the time limit, and the newest head
            ' overall is chosen.
            Dim grenze As Decimal? = Zeit.StichtagGrenze(stichtag)
            If grenze.HasValue Then
                c.Parameters.AddWithValue("grenze", NpgsqlDbType.Numeric, grenze.Value)
            Else
                c.Parameters.AddWithValue("grenze", NpgsqlDbType.Numeric, DBNull.Value)
            End If
            ' ExecuteScalar returns Nothing when no head qualifies.
            Dim gefunden As Object = c.ExecuteScalar()
            ' 0 is stored for "no head", so later calls with the same key return early, and
            ' LadeWeltbild drops the 0 before loading heads.
            w.Bezugskoepfe(schluessel) =
                If(gefunden Is Nothing OrElse gefunden Is DBNull.Value, 0L, Convert.ToInt64(gefunden))
        End Using
    End Sub

    ''' <summary>
    ''' Die Kopfstaende zu den gegebenen Koepfen.
    ''' </summary>
    Private Sub LadeKoepfe(verbindung As NpgsqlConnection,
                           transaktion As NpgsqlTransaction,
                           keys As ICollection(Of Long),
                           w As Weltbild)
        ' No heads means no query.
        If keys.Count = 0 Then Return
        Const befehl As String =
            "SELECT key, tp1_key, tp2_key, zeit, belegnr FROM bewegungen_kopf WHERE key = ANY(@k)"
        ' All heads are loaded in one round trip.
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            LangListe(c, "k", keys)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' NULL partner keys become 0, NULL zeit becomes 0D and NULL belegnr becomes
                    ' "". Only the head key is read without a NULL check.
                    Dim kopf As New Kopfstand() With {
                        .Key = leser.GetInt64(0),
                        .Tp1Key = If(leser.IsDBNull(1), 0L, leser.GetInt64(1)),
                        .Tp2Key = If(leser.IsDBNull(2), 0L, leser.GetInt64(2)),
                        .Zeit = If(leser.IsDBNull(3), 0D, leser.GetDecimal(3)),
                        .Belegnr = If(leser.IsDBNull(4), "", leser.GetString(4))
                    }
                    ' Keyed by head; requested keys without a row get no entry.
                    w.Koepfe(kopf.Key) = kopf
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Welche dieser Koepfe einen Eintrag in der Wiedervorlage tragen.
    ''' </summary>
    Private Sub LadeZettel(verbindung As NpgsqlConnection,
                           transaktion As NpgsqlTransaction,
                           keys As ICollection(Of Long),
                           w As Weltbild)
        ' No heads means no query, and w.KoepfeMitZettel stays unchanged.
        If keys.Count = 0 Then Return
        ' wiedervorlage.bewegung_kopf_key is compared as numeric, so the bigint array is cast to
        ' numeric[] and the result cast back to bigint. DISTINCT yields one row per head, however
        ' many notes it has.
        Const befehl As String =
            "SELECT DISTINCT CAST(bewegung_kopf_key AS bigint) FROM wiedervorlage" &
            " WHERE bewegung_kopf_key = ANY(CAST(@k AS numeric[]))"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            LangListe(c, "k", keys)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Adding to a set, so a head already present is not counted twice.
                    w.KoepfeMitZettel.Add(leser.GetInt64(0))
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Die Wiedervorlagetexte jener Koepfe, die einen Vorgang eines
    ''' frueheren Widerspruchs nennen.
    ''' </summary>
    Private Sub LadeZetteltexte(verbindung As NpgsqlConnection,
                                transaktion As NpgsqlTransaction,
                                koepfe As ICollection(Of Long),
                                w As Weltbild)
        ' Die Vorgaenge der frueheren Widersprueche je Position.
        Dim vorgangsbelege As New HashSet(Of String)()
        ' Only objections with a non-empty Vorgang are used. strpos(text, '') returns 1 in
        ' PostgreSQL, so an empty search term would match every note text.
        For Each entscheidungen In w.FruehereEntscheidungen.Values
            For Each t As FruehererWiderspruch In entscheidungen
                If t.IstWiderspruch AndAlso t.Vorgang <> "" Then vorgangsbelege.Add(t.Vorgang)
            Next
        Next

        ' Dazu die Vorgaenge der Uebertragswidersprueche.
        For Each widerspruch As FruehererWiderspruch In w.UebertragWidersprueche
            If widerspruch.Vorgang <> "" Then vorgangsbelege.Add(widerspruch.Vorgang)
        Next
        ' Either set empty means no note can qualify, so the query is skipped.
        If vorgangsbelege.Count = 0 OrElse koepfe.Count = 0 Then Return
        ' A note qualifies if it belongs to one of the heads and its text contains at least one
        ' Vorgang as a plain substring (strpos, no pattern matching). Example: a text mentioning
        ' "V-1" matches the Vorgang "V-1" but not "V-2". ORDER BY z.key fixes the order in which
        ' ZettelDazu receives the texts.
        Const befehl As String =
            "SELECT CAST(z.bewegung_kopf_key AS bigint), z.wvtext FROM wiedervorlage z" &
            " WHERE z.bewegung_kopf_key = ANY(CAST(@k AS numeric[]))" &
            "   AND EXISTS (SELECT 1 FROM unnest(CAST(@v AS text[])) AS v WHERE strpos(z.wvtext, v) > 0)" &
            " ORDER BY z.key"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            c.Parameters.AddWithValue("v", NpgsqlDbType.Array Or NpgsqlDbType.Text, vorgangsbelege.ToArray())
            LangListe(c, "k", koepfe)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' One call per qualifying note, possibly several per head, in note key order.
                    w.ZettelDazu(leser.GetInt64(0), leser.GetString(1))
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Die frueheren Widersprueche gegen einen Uebertrag bei den gegebenen
    ''' Partnern und, falls es solche gibt, die letzten Zustimmungen zu
    ''' Positionen eines Uebertrags je Vorgang, Partner und Ladungstraeger.
    ''' </summary>
    Private Sub LadeUebertragWidersprueche(verbindung As NpgsqlConnection,
                                           transaktion As NpgsqlTransaction,
                                           partner As ICollection(Of Long),
                                           w As Weltbild)
        ' Without partners neither query runs.
        If partner.Count = 0 Then Return
        ' Earlier objections to an Uebertrag: whole-balance rows (bewegung_key 0) that did not
        ' consent, are settled, carry a non-blank uebertrag_bis and a decision time, and belong to
        ' one of the partners.
        Dim befehl As String =
            "SELECT bestaetigt_um_zeit, cloud_confirmation_id, tp_key, lt_key, trim(uebertrag_bis)" &
            "  FROM pkto_ext.saldo_bestaetigung" &
            " WHERE bewegung_key = 0 AND decision <> 'confirmed' AND status <> 'pending'" &
            "   AND COALESCE(trim(uebertrag_bis), '') <> '' AND bestaetigt_um_zeit IS NOT NULL" &
            "   AND tp_key = ANY(@t)"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            LangListe(c, "t", partner)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Every entry here has IstWiderspruch True, and UebertragBis holds the trimmed
                    ' text.
                    w.UebertragWidersprueche.Add(New FruehererWiderspruch() With {
                        .Zeit = leser.GetDecimal(0),
                        .Vorgang = leser.GetString(1),
                        .TpKey = leser.GetInt64(2),
                        .LtKey = leser.GetInt64(3),
                        .IstWiderspruch = True,
                        .UebertragBis = leser.GetString(4)
                    })
                End While
            End Using
        End Using
        ' Consents are loaded only when at least one objection exists, so without objections
        ' UebertragZustimmungen stays untouched.
        If w.UebertragWidersprueche.Count = 0 Then Return
        ' For positions of an Uebertrag that were consented to, only the latest decision time per
        ' Vorgang, partner, load carrier and trimmed uebertrag_bis is kept. Example: two consents
        ' in one group at times 10 and 15 yield a single entry with Zeit 15.
        befehl = "SELECT max(bestaetigt_um_zeit), cloud_confirmation_id, tp_key, lt_key, trim(uebertrag_bis)" &
            "  FROM pkto_ext.saldo_bestaetigung" &
            " WHERE bewegung_key > 0 AND decision = 'confirmed' AND status <> 'pending'" &
            "   AND COALESCE(trim(uebertrag_bis), '') <> '' AND bestaetigt_um_zeit IS NOT NULL" &
            "   AND tp_key = ANY(@t) GROUP BY cloud_confirmation_id, tp_key, lt_key, trim(uebertrag_bis)"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            LangListe(c, "t", partner)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Entries here have IstWiderspruch False. They share the objection type so
                    ' both lists carry the same fields.
                    w.UebertragZustimmungen.Add(New FruehererWiderspruch() With {
                        .Zeit = leser.GetDecimal(0),
                        .Vorgang = leser.GetString(1),
                        .TpKey = leser.GetInt64(2),
                        .LtKey = leser.GetInt64(3),
                        .IstWiderspruch = False,
                        .UebertragBis = leser.GetString(4)
                    })
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Die Belege (Koepfe), in deren Wiedervorlagetexten die gegebenen
    ''' Vorgangsnummern stehen.
    ''' </summary>
    Private Function BelegeMitNummer(verbindung As NpgsqlConnection,
                                     transaktion As NpgsqlTransaction,
                                     nummern As IEnumerable(Of String)) As HashSet(Of Long)
        ' Returns an empty set, never Nothing, when no note matches.
        Dim ergebnis As New HashSet(Of Long)()
        ' Empty numbers are dropped because strpos with an empty string would match every note.
        ' Distinct avoids sending the same number twice.
        Dim vorgangsnummern As String() = nummern.Where(
            Function(n As String) n <> "").Distinct().ToArray()
        If vorgangsnummern.Length = 0 Then Return ergebnis
        ' Unlike LadeZetteltexte this searches all notes that have a head, not just a given head
        ' set. Notes without a head are skipped, so every result is a head key.
        Dim befehl As String =
            "SELECT DISTINCT CAST(z.bewegung_kopf_key AS bigint) FROM wiedervorlage z" &
            " WHERE z.bewegung_kopf_key IS NOT NULL" &
            "   AND EXISTS (SELECT 1 FROM unnest(CAST(@v AS text[])) AS v WHERE strpos(z.wvtext, v) > 0)"
        ' Numbers are bound as a text array and unnested in SQL.
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            c.Parameters.AddWithValue("v", NpgsqlDbType.Array Or NpgsqlDbType.Text, vorgangsnummern)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' DISTINCT in the query already avoids duplicates, and the set would absorb
                    ' them anyway.
                    ergebnis.Add(leser.GetInt64(0))
                End While
            End Using
        End Using
        Return ergebnis
    End Function

    ''' <summary>
    ''' Die Salden der eigenen Firma bei jeder der genannten Gegenstellen
    ''' am gegebenen Stichtag.
    ''' </summary>
    Private Sub LadeSalden(verbindung As NpgsqlConnection,
                           transaktion As NpgsqlTransaction,
                           w As Weltbild,
                           stichtag As String,
                           partner As ICollection(Of Long))
        ' A blank date, or one Zeit.StichtagGrenze cannot read, is skipped without a query, so no
        ' balance exists for it in w.Salden.
        If String.IsNullOrWhiteSpace(stichtag) OrElse Not Zeit.StichtagGrenze(stichtag).HasValue Then Return
        ' f_monatssaldo is called with the date text cast to DATE. Only rows for the own firm
        ' against the given partners are kept.
        Const befehl As String =
            "SELECT gegen_tp_key, lt_key, saldo FROM pkto_ext.f_monatssaldo(CAST(@tag AS DATE))" &
            " WHERE tp_key = @a AND gegen_tp_key = ANY(@b)"
        Using c As New NpgsqlCommand(befehl, verbindung, transaktion)
            ' The date is sent as text and converted by PostgreSQL's CAST, not by .NET.
            c.Parameters.AddWithValue("tag", NpgsqlDbType.Text, stichtag)
            c.Parameters.AddWithValue("a", NpgsqlDbType.Bigint, w.EigenfirmaTpKey)
            LangListe(c, "b", partner)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                ' Rows with a NULL balance are skipped. A missing entry in w.Salden therefore
                ' means "no balance", and a stored 0 is a real zero balance.
                While leser.Read()
                    If leser.IsDBNull(2) Then
                        Continue While
                    End If
                    ' Keyed by date, partner and load carrier, so balances for several dates sit
                    ' side by side. Convert.ToDecimal accepts whatever numeric type the function
                    ' returns.
                    w.Salden(Weltbild.SaldoSchluessel(stichtag, leser.GetInt64(0), leser.GetInt64(1))) =
                        Convert.ToDecimal(leser.GetValue(2))
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Labels of load carriers, chosen like firm labels: trimmed short name if not blank, else
    ''' trimmed bez1, else "".
    ''' </summary>
    Private Sub LadeLadungstraeger(verbindung As NpgsqlConnection,
                                   transaktion As NpgsqlTransaction,
                                   keys As ICollection(Of Long),
                                   w As Weltbild)
        ' No keys means no query.
        If keys.Count = 0 Then Return
        Using c As New NpgsqlCommand(
                "SELECT key, COALESCE(NULLIF(trim(kurzbez), ''), trim(bez1), '') " &
                "FROM ladungstraeger WHERE key = ANY(@k)",
                verbindung, transaktion)
            LangListe(c, "k", keys)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                ' Load carriers without a row get no entry in w.Ladungstraeger.
                While leser.Read()
                    w.Ladungstraeger(leser.GetInt64(0)) =
                        If(leser.IsDBNull(1), "", leser.GetString(1))
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Welche valid_key der geladenen Buchungen beim Import vergeben
    ''' wurden - daran werden die eigenen Vorgaenge erkannt.
    ''' </summary>
    Private Sub LadeEigeneValidKeys(verbindung As NpgsqlConnection,
                                    transaktion As NpgsqlTransaction,
                                    w As Weltbild)
        ' Candidates are the non-zero valid_key values of the loaded bookings. A NULL valid_key
        ' was stored as 0 and is therefore excluded.
        Dim kandidaten As New HashSet(Of Long)()
        For Each b As Buchungsstand In w.Buchungen.Values
            If b.ValidKey <> 0 Then kandidaten.Add(b.ValidKey)
        Next
        ' Without candidates there is nothing to look up.
        If kandidaten.Count = 0 Then Return
        ' A candidate is kept only if some confirmation row records it as import_valid_key.
        Using c As New NpgsqlCommand(
                "SELECT DISTINCT import_valid_key " &
                "FROM pkto_ext.saldo_bestaetigung " &
                "WHERE import_valid_key = ANY(@k)",
                verbindung, transaktion)
            LangListe(c, "k", kandidaten)
            Using leser As NpgsqlDataReader = c.ExecuteReader()
                While leser.Read()
                    ' Only keys that matched are added; the rest are absent from
                    ' w.EigeneValidKeys.
                    w.EigeneValidKeys.Add(leser.GetInt64(0))
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns "" when the config entry is missing or NULL, and otherwise the stored text unchanged
    ''' (not trimmed). This runs without a transaction.
    ''' </summary>
    Public Function LadeExtSchemaVersion(verbindung As NpgsqlConnection) As String
        Using c As New NpgsqlCommand(
                "SELECT value FROM pkto_ext.config WHERE key = 'schema_version'",
                verbindung)
            Dim wert As Object = c.ExecuteScalar()
            If wert Is Nothing OrElse wert Is DBNull.Value Then Return ""
            Return CStr(wert)
        End Using
    End Function

    ''' <summary>
    ''' Copies a Long collection into an array and binds it as bigint[]. An empty collection gives
    ''' Dim feld(-1), a zero-length array, so ANY over it matches no row.
    ''' </summary>
    Private Sub LangListe(befehl As NpgsqlCommand, name As String, werte As ICollection(Of Long))
        Dim feld(werte.Count - 1) As Long
        werte.CopyTo(feld, 0)
        befehl.Parameters.AddWithValue(name, NpgsqlDbType.Array Or NpgsqlDbType.Bigint, feld)
    End Sub

    ''' <summary>
    ''' Reads a text column by name, with NULL becoming "".
    ''' </summary>
    Private Function Text(leser As NpgsqlDataReader, spalte As String) As String
        Dim o As Integer = leser.GetOrdinal(spalte)
        If leser.IsDBNull(o) Then Return ""
        Return leser.GetString(o)
    End Function

    ''' <summary>
    ''' Reads an integer column by position, with NULL becoming 0. Callers cannot tell NULL from a
    ''' stored 0.
    ''' </summary>
    Private Function GanzOderNull(leser As NpgsqlDataReader, i As Integer) As Integer
        If leser.IsDBNull(i) Then Return 0
        Return leser.GetInt32(i)
    End Function

    ''' <summary>
    ''' Reads an integer column by name and keeps NULL as Nothing.
    ''' </summary>
    Private Function NullbareGanzzahl(leser As NpgsqlDataReader, spalte As String) As Integer?
        Dim o As Integer = leser.GetOrdinal(spalte)
        If leser.IsDBNull(o) Then Return Nothing
        Return leser.GetInt32(o)
    End Function

    ''' <summary>
    ''' Reads a bigint column by name and keeps NULL as Nothing.
    ''' </summary>
    Private Function NullbareLangzahl(leser As NpgsqlDataReader, spalte As String) As Long?
        Dim o As Integer = leser.GetOrdinal(spalte)
        If leser.IsDBNull(o) Then Return Nothing
        Return leser.GetInt64(o)
    End Function

    ''' <summary>
    ''' Reads a numeric column by name and keeps NULL as Nothing, so an unset value stays distinct
    ''' from 0.
    ''' </summary>
    Private Function NullbareZahl(leser As NpgsqlDataReader, spalte As String) As Decimal?
        Dim o As Integer = leser.GetOrdinal(spalte)
        If leser.IsDBNull(o) Then Return Nothing
        Return leser.GetDecimal(o)
    End Function

End Module
