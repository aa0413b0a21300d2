''' <summary>Die Regeln des Planers, wie sie in der Vorschau und in den geschriebenen Zetteln ankommen.</summary>
Public Class PlanerTests

    ''' <summary>
    ''' Gives one "Urteil/NeuerStatus" pair per planned result, sorted by answer key, so expected
    ''' strings follow the order in which answers were inserted.
    ''' </summary>
    Private Shared Function Urteile(erg As Importergebnis) As String
        Return String.Join(",", erg.Ergebnisse.OrderBy(Function(p) p.Zeile.Key).Select(Function(p) p.Urteil.ToString() & "/" & p.NeuerStatus))
    End Function

    ''' <summary>
    ''' Keeps the plan's order within one preview area, so the asserted arrays check both the texts
    ''' and their sequence.
    ''' </summary>
    Private Shared Function Zeilentexte(erg As Importergebnis, bereich As Vorschaubereich) As List(Of String)
        Return erg.Vorschauzeilen.Where(Function(z) z.Bereich = bereich).Select(Function(z) z.Text).ToList()
    End Function

    ''' <summary>
    ''' The head key is passed as Decimal because the tests read bewegung_kopf_key as a numeric
    ''' column.
    ''' </summary>
    Private Shared Function Zettel(db As Testdatenbank, kopf As Long) As String
        Return CStr(db.Wert("SELECT wvtext FROM wiedervorlage WHERE bewegung_kopf_key = @p0", CDec(kopf)))
    End Function

    <Fact>
    Public Sub Zustimmungen_werden_gruen_oder_sind_erledigt()
        Using db As New Testdatenbank()
            ' Eight quantities give four movements, b(1) to b(4), as the loop below uses them.
            Dim b = db.Beleg("B-1", 5, 0, 0, 3, 2, 2, 1, 0)
            ' b(2) hat die Eigenfirma selbst grün gemacht, b(3) ein früherer Import.
            db.Wert("UPDATE bewegungen SET valid_key = 77 WHERE key = @p0", b(2))
            ' Key 88 is also the import_valid_key of the already imported answer V-0, which models
            ' a previous import; b(2)'s 77 has no such answer.
            db.Wert("UPDATE bewegungen SET valid_key = 88 WHERE key = @p0", b(3))
            db.Wert("UPDATE pkto_ext.saldo_bestaetigung SET status = 'imported', import_valid_key = 88, bestaetigt_um_zeit = 0 WHERE key = @p0",
                    db.Antwort("V-0", b(3), "confirmed"))
            ' V-1 confirms all four movements after the V-0 setup, so their answer keys follow
            ' V-0's.
            For i = 1 To 4
                db.Antwort("V-1", b(i), "confirmed")
            Next
            ' Changing tp1_lt after sending gives a Soll/Ist quantity mismatch for b(4).
            db.Wert("UPDATE bewegungen SET tp1_lt = 9 WHERE key = @p0", b(4))
            Dim weg = db.Beleg("B-2", 1, 0)
            db.Antwort("V-1", weg(1), "confirmed")
            ' Deleting the movement means there is no current state to compare with, which
            ' Abweichungen reports as "Buchung gelöscht".
            db.Wert("DELETE FROM bewegungen WHERE key = @p0", weg(1))

            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            Dim erg = lauf.Vorschau(kontext)
            ' Only five results appear: V-0 is no longer pending. Traced in order: b(1) turns
            ' green, b(2) and b(3) are already green, b(4) has changed, and the deleted movement
            ' is cancelled.
            Assert.Equal("WirdGruen/imported,BereitsBestaetigt/imported,BereitsBestaetigt/imported,InzwischenGeaendert/storniert,NichtUebernommen/storniert", Urteile(erg))
            ' Both already green movements are counted together. The remark about Eigen marking
            ' one itself matches b(2), whose 77 came from no imported answer.
            Assert.Equal({"1 Buchung wird grün.",
                          "2 Buchungen sind bereits bestätigt – nichts zu tun. Eine davon hatte Eigen selbst als bestätigt markiert, nicht über Confirm.",
                          "1 Zustimmung betrifft eine Buchung, die inzwischen geändert wurde. Sie wird nicht grün, und Partner bekommt sie mit der nächsten Aufstellung neu."},
                         Zeilentexte(erg, Vorschaubereich.ErledigtSichVonSelbst))
            ' The deleted movement is shown only as a notice, identified by carrier, date,
            ' quantity and direction because there is no Beleg left.
            Assert.Equal({"Nichts übernommen, nur zur Kenntnis: Zustimmung zu einer Buchung, die es nicht mehr gibt (Europalette, 10.11.2026, 1 Stück Eingang)."},
                         Zeilentexte(erg, Vorschaubereich.BitteAnsehen))

            Assert.True(lauf.Schreiben(kontext, erg).Geschrieben)
            ' A single validated record exists, for the one movement that turns green. Its remark
            ' names the answer's date, the balance as of the reference date, and the reference
            ' V-1.
            Assert.Equal("Confirm: Partner hat am 11.11.2026 den Saldo Europalette per 30.11.2026 bestätigt: Eigen schuldet Partner 11 Stück Europalette. Vorgangsnummer: V-1",
                         db.Wert("SELECT bemerkung FROM validated"))
            ' All six rows in key order: V-0 keeps 'imported', b(1) to b(3) become 'imported', and
            ' the changed and deleted ones become 'storniert'.
            Assert.Equal("imported,imported,imported,imported,storniert,storniert", db.Wert("SELECT string_agg(status, ',' ORDER BY key) FROM pkto_ext.saldo_bestaetigung"))
        End Using
    End Sub

    <Fact>
    Public Sub Widersprueche_kommen_auf_den_Zettel_ihres_Belegs()
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            db.Antwort("V-1", b(1), "rejected")
            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            Dim erg = lauf.Vorschau(kontext)
            Assert.Equal("Widerspruch/imported", Urteile(erg))
            Assert.Equal("neu", erg.Vorschauzeilen.Single().Zettel)
            lauf.Schreiben(kontext, erg)
            ' The first note's text is kept so the test can later check that it ends up below the
            ' new block.
            Dim alt = Zettel(db, b(0))

            ' Ein zweiter Widerspruch, nachdem die Buchung geändert wurde; dazu einer zu einem Beleg mit einem anderen Partner.
            db.Antwort("V-2", b(1), "rejected", 3)
            ' The quantity changes from 5 to 6 after V-2 was answered, so the new block reports
            ' both the earlier and the current booking.
            db.Wert("UPDATE bewegungen SET tp1_lt = 6 WHERE key = @p0", b(1))
            Dim c = db.Beleg("B-3", 1, 0)
            db.Antwort("V-3", c(1), "rejected", 3)
            ' Moving head B-3 to tp2_key 5 means the booking is no longer between Eigen and
            ' Partner, so V-3 becomes a notice only.
            db.Wert("UPDATE bewegungen_kopf SET tp2_key = 5 WHERE key = @p0", c(0))
            erg = lauf.Vorschau(kontext)
            Assert.Equal("Widerspruch/imported,NichtUebernommen/storniert", Urteile(erg))
            ' "ergänzt" means an existing note gets the block on top. The empty entry belongs to
            ' the notice, which writes no note.
            Assert.Equal({"ergänzt", ""}, erg.Vorschauzeilen.Select(Function(z) z.Zettel))
            Assert.Equal("Nichts übernommen, nur zur Kenntnis: Widerspruch zu einer Buchung, deren Beleg B-3 inzwischen nicht mehr zwischen Eigen und Partner gebucht ist (Europalette, 10.11.2026, 1 Stück Eingang).",
                         erg.Vorschauzeilen(1).Text)
            lauf.Schreiben(kontext, erg)
            Dim neu = String.Join(Texte.Umbruch,
                "Confirm 13.11.2026 · Partner widerspricht 1 Buchung (Bestätigung per 30.11.2026)",
                "Europalette, 10.11.2026, 5 Stück Eingang: erneut widersprochen am 13.11.2026 (zuvor am 11.11.2026)",
                "Die Buchung wurde nach dem Versand geändert: vorher 10.11.2026, 5 Stück Eingang, jetzt 10.11.2026, 6 Stück Eingang.",
                "Laut Palettenkonto: Eigen schuldet Partner 6 Stück Europalette.",
                "Nach der Klärung die Buchung im Palettenkonto anpassen. Partner bekommt die neue Zahl mit der nächsten Monatsaufstellung zur Bestätigung.",
                "Vorgangsnummer für den Support: V-2")
            ' The update path of SchreibeZettel puts the new block first, then a line break,
            ' "----", a line break and the earlier text.
            Assert.Equal(neu & Texte.Umbruch & "----" & Texte.Umbruch & alt, Zettel(db, b(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Mehrere_Widersprueche_einer_Rueckmeldung_gehen_auf_einen_Sammelzettel()
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            Dim c = db.Beleg("B-2", 0, 3)
            ' Head B-2 now lies 60 later than B-1. The test expects the combined note on c(0),
            ' with B-2 listed before B-1.
            db.Wert("UPDATE bewegungen_kopf SET zeit = zeit + 60 WHERE key = @p0", c(0))
            db.Antwort("V-1", b(1), "rejected")
            db.Antwort("V-1", c(1), "rejected")
            ' A balance rejection with a correction of 7 adds "nennt eine andere Zahl", and the
            ' note states the figure the partner gives.
            db.Saldoantwort("V-1", "rejected", korrektur:=7D)
            Dim erg = New Importlauf().Vorschau(New Testkontext(db.Verbindung))
            Dim zettel = erg.Zettel.Single()
            Assert.Equal(c(0), zettel.KopfKey)
            Assert.Equal("Partner widerspricht 2 Europalette-Buchungen mit Eigen, nennt eine andere Zahl und stimmt in dieser Rückmeldung keiner zu",
                         erg.Vorschauzeilen.Single().Text)
            Assert.Contains("Betroffene Belege: B-2 und B-1.", zettel.Block)
            Assert.Contains("Partner nennt: Partner schuldet Eigen 7 Stück Europalette.", zettel.Block)
        End Using
    End Sub

    <Fact>
    Public Sub Antworten_ohne_Buchung_gehen_an_den_Bezugsbeleg()
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            ' Nach dem Stichtag: zählt weder im Saldo noch als Bezugsbeleg.
            Dim spaet = db.Beleg("B-9", 100, 0)
            ' B-9 is moved to 01.12.2026, after the 30.11.2026 reference date, so its 100 pieces
            ' count neither in the balance nor as target.
            db.Wert("UPDATE bewegungen_kopf SET zeit = @p0 WHERE key = @p1", CDec(Zeit.AlsWanduhr(New Date(2026, 12, 1))), spaet(0))
            db.Saldoantwort("V-1", "rejected")
            db.Saldoantwort("V-2", "rejected", korrektur:=7D)
            ' A carry-over up to 15.11.2026 includes B-1, booked 10.11.2026. Up to 05.11.2026
            ' there is no shared Beleg, so V-4 is cancelled.
            db.Saldoantwort("V-3", "rejected", "2026-11-15")
            db.Saldoantwort("V-4", "rejected", "2026-11-05")
            Dim erg = New Importlauf().Vorschau(New Testkontext(db.Verbindung))
            Assert.Equal("WiderspruchZumSaldo/imported,Korrektur/imported,WiderspruchZumUebertrag/imported,NichtUebernommen/storniert", Urteile(erg))
            ' All three accepted balance and carry-over answers go to B-1's head, the only shared
            ' Beleg within their range.
            Assert.True(erg.Ergebnisse.Take(3).All(Function(p) p.ZielKopfKey = b(0)))
            Assert.Equal({"Partner widerspricht dem Saldo Europalette / Partner nennt eine andere Zahl für den Saldo Europalette / Partner widerspricht dem Übertrag Europalette (Summe aller Buchungen bis 15.11.2026: Eigen schuldet Partner 5 Stück Europalette)",
                          "Nichts übernommen, nur zur Kenntnis: Partner widerspricht dem Übertrag Europalette bis 05.11.2026, aber es gibt keinen gemeinsamen Beleg bis zum 05.11.2026."},
                         Zeilentexte(erg, Vorschaubereich.BitteAnsehen))
            Dim block = erg.Zettel.Single().Block
            ' The balance of 5 confirms that the late B-9 movement was left out of the sum.
            Assert.Contains("Betrifft alle Europalette-Buchungen mit Partner, nicht nur diesen Beleg." & Texte.Umbruch &
                            "Laut Palettenkonto: Eigen schuldet Partner 5 Stück Europalette.", block)
            Assert.Contains("Partner nennt: Partner schuldet Eigen 7 Stück Europalette.", block)
        End Using
    End Sub

    <Fact>
    Public Sub Eine_spaete_Zustimmung_geht_an_den_Zettel_des_frueheren_Widerspruchs()
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            Dim c = db.Beleg("B-2", 0, 3)
            Dim d = db.Beleg("B-3", 2, 0)
            db.Wert("UPDATE bewegungen_kopf SET zeit = zeit + 60 WHERE key = @p0", c(0))
            db.Antwort("V-1", b(1), "rejected")
            db.Antwort("V-1", c(1), "rejected")
            db.Antwort("V-2", d(1), "rejected")
            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            ' This first import writes the combined V-1 note on B-2's head and V-2's own note on
            ' B-3's head.
            lauf.Schreiben(kontext, lauf.Vorschau(kontext))

            ' B-1 stand auf dem Sammelzettel an B-2, B-3 auf seinem eigenen.
            db.Antwort("V-3", b(1), "confirmed", 3)
            db.Antwort("V-3", d(1), "confirmed", 3)
            Dim erg = lauf.Vorschau(kontext)
            Assert.Equal("WirdGruen/imported,WirdGruen/imported", Urteile(erg))
            ' Each late confirmation goes to the note that holds its earlier rejection: b(1) to
            ' c(0) and d(1) to d(0).
            Assert.Equal({c(0), d(0)}, erg.Zettel.Select(Function(z) z.KopfKey))
            Assert.Contains("Beleg B-1: Europalette, 10.11.2026, 5 Stück Eingang: zugestimmt (hatte am 11.11.2026 widersprochen); die Buchung ist jetzt grün", erg.Zettel(0).Block)
            Assert.Contains("Europalette, 10.11.2026, 2 Stück Eingang: zugestimmt (hatte am 11.11.2026 widersprochen); die Buchung ist jetzt grün", erg.Zettel(1).Block)
            Assert.StartsWith("Confirm 13.11.2026 · Partner hat 1 Buchung zugestimmt", erg.Zettel(1).Block)
        End Using
        ' Der frühere Widerspruch galt dem Übertrag: die Zustimmung steht in der Übertrag-Zeile.
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            db.Saldoantwort("V-1", "rejected", "2026-11-15")
            db.Antwort("V-2", b(1), "confirmed", 3)
            Dim kontext As New Testkontext(db.Verbindung)
            Dim erg = New Importlauf().Vorschau(kontext)
            ' Rejection and confirmation are planned in the same preview, and the confirmation is
            ' reported in the carry-over line of that note.
            Assert.Equal("WiderspruchZumUebertrag/imported,WirdGruen/imported", Urteile(erg))
            Assert.Contains("Übertrag Europalette bis 15.11.2026: zugestimmt (hatte am 11.11.2026 widersprochen); 1 Buchung ist jetzt grün (B-1).", erg.Zettel(0).Block)
        End Using
    End Sub

    <Fact>
    Public Sub Hinweise_kommen_an_einen_gemeinsamen_Beleg_oder_nur_zur_Kenntnis()
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            ' Both hints share the booking day. Partner 2 has a shared Beleg with B-1, but partner
            ' 3 has none.
            db.Wert("INSERT INTO pkto_ext.hinweis (cloud_hinweis_id, art, tp_key, stichtag, betrifft_email, text, erkannt_um_zeit)" &
                    " VALUES ('H-1', 'mail_bounce', 2, '2026-11-30', 'p@x.de', 'Postfach voll', @p0), ('H-2', 'mail_bounce', 3, '2026-11-30', 'q@x.de', '', @p0)",
                    CDec(Testdatenbank.Buchungstag))
            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            Dim erg = lauf.Vorschau(kontext)
            Assert.Equal({"Die Mail an Partner (p@x.de) kam nicht an",
                          "Nur zur Kenntnis: Die Mail an Tauschpartner 3 (q@x.de) kam nicht an. Es gibt keinen gemeinsamen Beleg, an den ein Zettel passt. "},
                         Zeilentexte(erg, Vorschaubereich.BitteAnsehen))
            ' Only H-2 is counted as a notice; H-1 produces the one note on B-1's head.
            Assert.Equal(1, erg.AnzahlNurZurKenntnis)
            Assert.Equal(b(0), erg.Zettel.Single().KopfKey)

            Assert.True(lauf.Schreiben(kontext, erg).Geschrieben)
            ' The heading uses the hint's detection day, and the hint's own text follows on the
            ' next line.
            Assert.StartsWith("Confirm 10.11.2026 · Die Mail an Partner (p@x.de) kam nicht an" & Texte.Umbruch & "Postfach voll", Zettel(db, b(0)))
            ' Both hints are marked imported, including the one that was only shown as a notice.
            Assert.Equal("imported,imported", db.Wert("SELECT string_agg(status, ',' ORDER BY key) FROM pkto_ext.hinweis"))
        End Using
    End Sub

    <Fact>
    Public Sub Die_Signatur_folgt_dem_Plan()
        Using db As New Testdatenbank()
            Dim b = db.Beleg("B-1", 5, 0)
            db.Antwort("V-1", b(1), "rejected")
            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            Dim erst = lauf.Vorschau(kontext).Signatur
            ' Two previews with nothing changed in between must give the same signature.
            Assert.Equal(erst, lauf.Vorschau(kontext).Signatur)
            ' This update has no WHERE clause and changes every movement's quantity, which alters
            ' the plan and so its signature.
            db.Wert("UPDATE bewegungen SET tp1_lt = 6")
            Assert.NotEqual(erst, lauf.Vorschau(kontext).Signatur)
        End Using
    End Sub

End Class
