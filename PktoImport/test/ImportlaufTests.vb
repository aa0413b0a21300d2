''' <summary>Die beiden Aufgaben des Imports, wie das Fenster sie ruft: Vorschau und Schreiben.</summary>
Public Class ImportlaufTests

    ''' <summary>Zustimmung zu B-1/1 und Widerspruch zu B-1/2 derselben Rückmeldung.</summary>
    Private Shared Function Zustimmung_und_Widerspruch(db As Testdatenbank) As Long()
        ' The tests use b(0) as the head key, and b(1) and b(2) as the two movement keys the
        ' answers point to.
        Dim b = db.Beleg("B-1", 5, 0, 0, 3)
        db.Antwort("V-1", b(1), "confirmed")
        db.Antwort("V-1", b(2), "rejected")
        Return b
    End Function

    <Fact>
    Public Sub Vorschau_zeigt_gruen_und_neuen_Zettel_ohne_zu_schreiben()
        Using db As New Testdatenbank()
            Zustimmung_und_Widerspruch(db)
            ' The preview gets only the test context, so whatever it plans must stay out of the
            ' database.
            Dim erg = New Importlauf().Vorschau(New Testkontext(db.Verbindung))

            Assert.Equal("", erg.Fehler)
            Dim gruen = Assert.Single(erg.Vorschauzeilen, Function(z) z.Bereich = Vorschaubereich.ErledigtSichVonSelbst)
            Assert.Equal("1 Buchung wird grün.", gruen.Text)
            Dim ansehen = Assert.Single(erg.Vorschauzeilen, Function(z) z.Bereich = Vorschaubereich.BitteAnsehen)
            Assert.Equal("B-1", ansehen.Beleg)
            Assert.Equal("neu", ansehen.Zettel)
            Assert.StartsWith("Partner widerspricht 1 Buchung", ansehen.Text)
            Assert.Equal("1 Buchung wird grün, 1 neuer Zettel.", erg.Zusammenfassung)
            ' The three counts must add up to zero: no note written, no green record created, and
            ' every answer row still 'pending' after a preview.
            Assert.Equal(0L, db.Wert("SELECT count(*) FROM wiedervorlage") + db.Wert("SELECT count(*) FROM validated") +
                         db.Wert("SELECT count(*) FROM pkto_ext.saldo_bestaetigung WHERE status <> 'pending'"))
        End Using
    End Sub

    <Fact>
    Public Sub Schreiben_macht_gruen_schreibt_den_Zettel_und_schliesst_ab()
        Using db As New Testdatenbank()
            Dim b = Zustimmung_und_Widerspruch(db)
            Dim kontext As New Testkontext(db.Verbindung)
            Dim lauf As New Importlauf()
            ' Schreiben receives the plan of a preceding Vorschau on the same context rather than
            ' planning again itself.
            Dim erg = lauf.Schreiben(kontext, lauf.Vorschau(kontext))

            Assert.Equal("", erg.Fehler)
            Assert.Equal("Fertig. 1 Buchung ist jetzt grün, 1 neuer Zettel.", erg.Zusammenfassung)
            Dim gruen = CLng(db.Wert("SELECT key FROM validated"))
            Assert.Equal(erg.Gruen(0).Bemerkung, db.Wert("SELECT bemerkung FROM validated"))
            ' Only the confirmed movement is linked to the new green record. The rejected b(2)
            ' keeps a NULL valid_key.
            Assert.Equal(gruen, db.Wert("SELECT valid_key FROM bewegungen WHERE key = @p0", b(1)))
            Assert.Equal(DBNull.Value, db.Wert("SELECT valid_key FROM bewegungen WHERE key = @p0", b(2)))
            Dim zettel = CStr(db.Wert("SELECT wvtext FROM wiedervorlage WHERE bewegung_kopf_key = @p0", CDec(b(0))))
            ' The head had no note before, so SchreibeZettel took its INSERT path and wvtext
            ' equals the block with no "----" separator.
            Assert.Equal(erg.Zettel(0).Block, zettel)
            Assert.EndsWith("Vorgangsnummer für den Support: V-1", zettel)
            ' Rows come in key order: the confirmation carries the green key, and the rejection
            ' has no import_valid_key, which COALESCE renders as an empty string.
            Assert.Equal("imported|" & gruen & ",imported|", db.Wert(
                "SELECT string_agg(status || '|' || COALESCE(CAST(import_valid_key AS text), ''), ',' ORDER BY key) FROM pkto_ext.saldo_bestaetigung"))
        End Using
    End Sub

End Class
