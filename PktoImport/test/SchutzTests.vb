Imports Npgsql

''' <summary>Wann Importlauf ablehnt oder neu plant, bevor er etwas schreibt.</summary>
Public Class SchutzTests

    ''' <summary>
    ''' The exact first sentence that Schreiben returns when it refuses and asks for a fresh
    ''' preview. It is compared verbatim, so any change to the wording breaks the test.
    ''' </summary>
    Private Const Geaendert As String = "Seit der Vorschau hat sich etwas geändert. Es wurde nichts geschrieben – bitte die Liste noch einmal ansehen."

    ''' <summary>Eine Zustimmung zu B-1/1, gezeigt in einer Vorschau.</summary>
    Private Shared Function ZustimmungGezeigt(db As Testdatenbank, kontext As Testkontext) As Importergebnis
        ' Beleg with the quantities 5 and 0 creates one head and one movement. b(0) is the head
        ' key and b(1) is the movement key, which the confirmation is attached to.
        Dim b = db.Beleg("B-1", 5, 0)
        db.Antwort("V-1", b(1), "confirmed")
        ' This preview result stands for what the user saw. Later calls to Schreiben receive it as
        ' the baseline.
        Return New Importlauf().Vorschau(kontext)
    End Function

    ''' <summary>
    ''' Adds up the four traces a write would leave: validated rows, follow-ups, confirmations whose
    ''' status is no longer pending, and movements carrying a valid_key. The total must be zero.
    ''' </summary>
    Private Shared Sub NichtsGeschrieben(db As Testdatenbank)
        Assert.Equal(0L, db.Wert("SELECT count(*) FROM validated") + db.Wert("SELECT count(*) FROM wiedervorlage") +
                     db.Wert("SELECT count(*) FROM pkto_ext.saldo_bestaetigung WHERE status <> 'pending'") +
                     db.Wert("SELECT count(*) FROM bewegungen WHERE valid_key IS NOT NULL"))
    End Sub

    ''' <summary>
    ''' Each row breaks one precondition after the preview was taken. A new preview and a write of
    ''' the old preview must then report the same message. Both the deleted owner_tp_key and the
    ''' value "0" expect the same text.
    ''' </summary>
    <Theory>
    <InlineData("recht", "", "Keine Berechtigung für den Import.")>
    <InlineData("schema_version", Nothing, "Confirm ist in dieser Datenbank nicht eingerichtet.")>
    <InlineData("schema_version", "eins", "Die Datenbank meldet eine Schemaversion, die dieser Import nicht lesen kann ('eins'). Bitte den Confirm-Support fragen.")>
    <InlineData("schema_version", "1.3", "Die Datenbank ist auf einem älteren Stand als dieser Import. Bitte den Connector aktualisieren oder den Confirm-Support fragen. (Schemaversion der Datenbank: 1.3; dieser Import liest 1.4 oder neuer innerhalb von 1.x)")>
    <InlineData("schema_version", "2.0", "Dieser Import ist zu alt für die Datenbank. Bitte das Palettenkonto aktualisieren. (Schemaversion der Datenbank: 2.0; dieser Import liest 1.4 oder neuer innerhalb von 1.x)")>
    <InlineData("owner_tp_key", Nothing, "In dieser Datenbank ist nicht eingerichtet, für welche Firma Confirm arbeitet (Eintrag owner_tp_key fehlt). Bitte den Confirm-Support fragen.")>
    <InlineData("owner_tp_key", "0", "In dieser Datenbank ist nicht eingerichtet, für welche Firma Confirm arbeitet (Eintrag owner_tp_key fehlt). Bitte den Confirm-Support fragen.")>
    <InlineData("pruefung", "Datenbank ist gesperrt.", "Datenbank ist gesperrt.")>
    Public Sub Vorbedingungen_verweigern_Vorschau_und_Schreiben(was As String, wert As String, meldung As String)
        Using db As New Testdatenbank()
            Dim kontext As New Testkontext(db.Verbindung)
            Dim gezeigt = ZustimmungGezeigt(db, kontext)
            ' "recht" and "pruefung" change the context. Any other value names a config key, which
            ' is deleted and written again only when wert is not Nothing.
            Select Case was
                Case "recht" : kontext.ImportRecht = False
                Case "pruefung" : kontext.Pruefung = wert
                Case Else
                    db.Wert("DELETE FROM pkto_ext.config WHERE key = @p0", was)
                    If wert IsNot Nothing Then db.Wert("INSERT INTO pkto_ext.config (key, value) VALUES (@p0, @p1)", was, wert)
            End Select
            Dim lauf As New Importlauf()
            Assert.Equal(meldung, lauf.Vorschau(kontext).Fehler)
            ' Schreiben gets the preview from before the precondition broke, so this message must
            ' come from the precondition check and not from comparing against the old preview.
            Dim erg = lauf.Schreiben(kontext, gezeigt)
            Assert.Equal(meldung, erg.Fehler)
            Assert.False(erg.Geschrieben)
            NichtsGeschrieben(db)
        End Using
    End Sub

    <Fact>
    Public Sub Nach_einer_Aenderung_seit_der_Vorschau_kommt_eine_neue_Vorschau()
        Using db As New Testdatenbank()
            Dim kontext As New Testkontext(db.Verbindung)
            Dim gezeigt = ZustimmungGezeigt(db, kontext)
            ' Raises the only movement's quantity from 5 to 6 after the preview. The booking then
            ' no longer matches the soll values stored with the confirmation.
            db.Wert("UPDATE bewegungen SET tp1_lt = 6")
            ' Writing with the outdated preview writes nothing and sets NeueVorschau. The changed
            ' line gets the verdict InzwischenGeaendert.
            Dim erg = New Importlauf().Schreiben(kontext, gezeigt)
            Assert.True(erg.NeueVorschau)
            Assert.False(erg.Geschrieben)
            Assert.Equal(Geaendert, erg.Saetze(0))
            Assert.Equal(Urteil.InzwischenGeaendert, erg.Ergebnisse(0).Urteil)
            NichtsGeschrieben(db)
        End Using
    End Sub

    ''' <summary>
    ''' The colleague's application name decides the message. With "PktoImport PC7 / anna", the part
    ''' after "PktoImport " appears as the workstation. With "psql", the generic wording appears.
    ''' </summary>
    <Theory>
    <InlineData("PktoImport PC7 / anna", "Ein Import läuft gerade (Arbeitsplatz PC7 / anna). Bitte in einer Minute noch einmal.")>
    <InlineData("psql", "Ein Import läuft gerade an einem anderen Arbeitsplatz. Bitte in einer Minute noch einmal.")>
    Public Sub Der_Import_eines_Kollegen_sperrt(anwendung As String, meldung As String)
        Using db As New Testdatenbank(), kollege As New NpgsqlConnection(Testdatenbank.Verbindungstext)
            Dim kontext As New Testkontext(db.Verbindung)
            Dim gezeigt = ZustimmungGezeigt(db, kontext)
            kollege.Open()
            Schreibzugriff.SetzeAnwendungsname(kollege, anwendung)
            Using tx = kollege.BeginTransaction()
                ' The colleague takes the import lock inside an open transaction, so the lock is
                ' held until tx ends.
                Assert.True(Schreibzugriff.VersucheImportSperre(kollege, tx))
                Assert.Equal(meldung, New Importlauf().Schreiben(kontext, gezeigt).Fehler)
                NichtsGeschrieben(db)
                ' The refused attempt must leave no advisory lock held by this test's own session.
                Assert.Equal(0L, db.Wert("SELECT count(*) FROM pg_locks WHERE locktype = 'advisory' AND pid = pg_backend_pid()"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Ein_speichernder_Kollege_laesst_warten_bis_er_fertig_ist()
        Using db As New Testdatenbank(), kollege As New NpgsqlConnection(Testdatenbank.Verbindungstext)
            Dim kontext As New Testkontext(db.Verbindung)
            Dim gezeigt = ZustimmungGezeigt(db, kontext)
            Dim lauf As New Importlauf() With {.Pause = TimeSpan.FromMilliseconds(20)}
            kollege.Open()
            Using tx = kollege.BeginTransaction()
                ' This insert stays uncommitted on another connection while the import tries to
                ' write. That pending write is the situation the import has to back off from.
                Using c As New NpgsqlCommand("INSERT INTO wiedervorlage (bewegung_kopf_key, wvtext) VALUES (999, 'Kollege')", kollege, tx)
                    c.ExecuteNonQuery()
                End Using
                Dim uhr = Stopwatch.StartNew()
                Assert.Equal("Ein Kollege speichert gerade, bitte gleich noch einmal.", lauf.Schreiben(kontext, gezeigt).Fehler)
                ' With Pause at 20 ms, the call must last at least Wiederholungen times 20 ms,
                ' which shows every retry waited. It must also finish under 5 seconds, which shows
                ' it gives up instead of blocking.
                Assert.InRange(uhr.ElapsedMilliseconds, Importlauf.Wiederholungen * 20L, 5000L)
                NichtsGeschrieben(db)
                ' Committing ends the colleague's transaction. The same Importlauf with the same
                ' old preview then writes, leaving exactly one validated row.
                tx.Commit()
            End Using
            Assert.True(lauf.Schreiben(kontext, gezeigt).Geschrieben)
            Assert.Equal(1L, db.Wert("SELECT count(*) FROM validated"))
        End Using
    End Sub

    <Fact>
    Public Sub Nach_dem_Schreiben_werden_inzwischen_eingetroffene_Rueckmeldungen_gezaehlt()
        Using db As New Testdatenbank()
            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            ' B-2 gets two movements, 1/0 and 2/0. b(1) and b(2) are their keys, and they are
            ' separate from the B-1 movement created next.
            Dim b = db.Beleg("B-2", 1, 0, 2, 0)
            Dim gezeigt = ZustimmungGezeigt(db, kontext)
            ' This confirmation arrives after the preview. Schreiben handles only what was shown
            ' and counts this one as newly arrived, using the singular sentence.
            db.Antwort("V-2", b(1), "confirmed")
            Assert.Contains("1 Rückmeldung ist inzwischen neu eingetroffen, sie kommt beim nächsten Import dran.", lauf.Schreiben(kontext, gezeigt).Saetze)

            ' A new preview becomes the baseline, so only the two confirmations that follow are
            ' counted, using the plural sentence.
            gezeigt = lauf.Vorschau(kontext)
            db.Antwort("V-3", b(2), "confirmed")
            db.Antwort("V-4", b(2), "rejected")
            Assert.Contains("2 Rückmeldungen sind inzwischen neu eingetroffen, sie kommen beim nächsten Import dran.", lauf.Schreiben(kontext, gezeigt).Saetze)
        End Using
    End Sub

    <Fact>
    Public Sub Eine_andere_Auswahl_im_Palettenkonto_wird_genannt()
        Using db As New Testdatenbank()
            Dim kontext As New Testkontext(db.Verbindung)
            ZustimmungGezeigt(db, kontext)
            ' With 0 and 2 selected, the sentence names Partner (key 2) while the import works for
            ' Eigen, the owner with key 1. The selections {-1, 1} and {0} are each expected to
            ' produce no sentence.
            kontext.Gewaehlt.AddRange({0L, 2L})
            Assert.Contains("Im Palettenkonto ist gerade Partner ausgewählt. Der Import arbeitet für Eigen.", New Importlauf().Vorschau(kontext).Saetze)
            kontext.Gewaehlt.Clear()
            kontext.Gewaehlt.AddRange({-1L, 1L})
            Assert.Empty(New Importlauf().Vorschau(kontext).Saetze)
            kontext.Gewaehlt.Clear()
            kontext.Gewaehlt.Add(0L)
            Assert.Empty(New Importlauf().Vorschau(kontext).Saetze)
        End Using
    End Sub

End Class
