Imports System.Data
Imports System.Text
Imports Npgsql

''' <summary>
''' Durchführung eines Imports in die Buchungsliste: Vorbedingungen, Vorschau, Schreiben.
''' Lädt die offenen Rückmeldungen und Hinweise, baut das Weltbild, lässt den Planer den Plan
''' erstellen und führt ihn aus. Das Schreiben läuft in einer einzigen Transaktion; eine
''' Teilausführung darf es nicht geben.
''' </summary>
Public Class Importlauf

  ''' <summary>Wie viele Male ein Schreiben versucht wird, bevor es als durch einen Kollegen belegt gilt.</summary>
  Public Const Wiederholungen As Integer = 5

  ''' <summary>Pause zwischen zwei Versuchen, üblicherweise 1 Sekunde.</summary>
  Public Property Pause As TimeSpan = TimeSpan.FromSeconds(1)

  ''' <summary>Zeitlimit der Datenbank für einen einzelnen Befehl in Sekunden.</summary>
  Public Property Zeitlimit As Integer = 10

  ''' <summary>
  ''' ImportLaeuftText strips this prefix to show a colleague's workstation, so both must use the
  ''' same text. A name without it gives the generic message.
  ''' </summary>
  Private Const Namensvorsatz As String = "PktoImport "

  ''' <summary>Die Vorschau: Zählung, Weltbild, Planer – ohne zu schreiben.</summary>
  Public Function Vorschau(kontext As IImportKontext) As Importergebnis
    Dim eigenfirma As Long
    Dim fehler As String = Vorbedingungen(kontext, eigenfirma)
    If fehler = "" Then fehler = kontext.PruefeDatenbank()
    If fehler <> "" Then Return New Importergebnis With {.Fehler = fehler}

    Dim con = kontext.Verbindung
    ' Nothing for the keys and the transaction: the preview loads every open entry, outside any
    ' transaction.
    Dim offene = Datenzugriff.LadeOffeneBestaetigungen(con, kontext.LtKey, Nothing, Nothing)
    Dim hinweise = Datenzugriff.LadeOffeneHinweise(con, Nothing, Nothing)
    Dim weltbild = Datenzugriff.LadeWeltbild(con, Nothing, eigenfirma, offene, hinweise)

    Dim plan = Planer.Planen(offene, hinweise, weltbild, Date.Now)
    AuswahlHinweis(kontext, plan)
    Return plan
  End Function

  ''' <summary>
  ''' Schreibt. Baut den Plan unter Sperre erneut und vergleicht mit der gezeigten Vorschau:
  ''' weicht das Ergebnis ab, wird nichts geschrieben und eine neue Vorschau geliefert.
  ''' </summary>
  Public Function Schreiben(kontext As IImportKontext, gezeigt As Importergebnis) As Importergebnis
    Dim eigenfirma As Long
    Dim fehler As String = Vorbedingungen(kontext, eigenfirma)
    If fehler = "" Then fehler = kontext.PruefeDatenbank()
    If fehler <> "" Then Return New Importergebnis With {.Fehler = fehler}

    Dim con = kontext.Verbindung
    ' Erste Fassung der Zählung ausserhalb der Sperre nur, um zu sehen ob etwas zu schreiben ist.
    Dim offene = Datenzugriff.LadeOffeneBestaetigungen(con, kontext.LtKey, gezeigt.ZeilenKeys, Nothing)
    Dim hinweise = Datenzugriff.LadeOffeneHinweise(con, gezeigt.HinweisKeys, Nothing)
    Dim plan = Planer.Planen(offene, hinweise, Datenzugriff.LadeWeltbild(con, Nothing, eigenfirma, offene, hinweise), Date.Now)

    ' This cheap comparison runs before any lock is taken. The same comparison is repeated under
    ' the lock.
    If plan.Signatur <> gezeigt.Signatur Then
      ' Die Datenbank hat sich seit der gezeigten Vorschau geändert – das Gezeigte gilt nicht mehr.
      Return NeueVorschau(kontext)
    End If

    ' There is nothing to write, so the result counts as written without opening a transaction or
    ' taking a lock.
    If plan.Leer Then
      plan.Geschrieben = True
      plan.Zusammenfassung = Texte.Zusammenfassung(plan, True)
      Return plan
    End If

    ' This is set before the locks are tried. WerImportiert's result is handed to ImportLaeuftText
    ' as an application name.
    SetzeAnwendungsname(kontext)

    Dim sperre As Stopwatch = Nothing
    Dim versuche = 0
    ' Finally disposes this transaction unless it was set to Nothing after an early rollback.
    Dim transaktion = con.BeginTransaction()
    Try
      Try
        ' A blocked command fails after Zeitlimit seconds (default 10) and lands in the Catch,
        ' which rolls back.
        Schreibzugriff.SetzeZeitlimit(con, transaktion, Zeitlimit)

        ' Ein Kollege darf nicht gleichzeitig importieren.
        If Not Schreibzugriff.VersucheImportSperre(con, transaktion) Then
          transaktion.Rollback()
          Return New Importergebnis With {.Fehler = ImportLaeuftText(Schreibzugriff.WerImportiert(con))}
        End If

        versuche = 0
        ' With the defaults this makes 6 attempts and 5 pauses, so about 5 seconds of waiting
        ' before giving up.
        Do Until Schreibzugriff.VersucheTabellensperre(con, transaktion)
          versuche += 1
          If versuche > Wiederholungen Then
            transaktion.Rollback()
            Return New Importergebnis With {.Fehler = "Ein Kollege speichert gerade, bitte gleich noch einmal."}
          End If
          Threading.Thread.Sleep(Pause)
        Loop

        ' This is started only once the lock is held, so SperrdauerMs is the time the lock is held
        ' until commit, not the waiting time.
        sperre = Stopwatch.StartNew()

        ' Nach dem Greifen der Sperre alles neu laden und prüfen – die einzig gültige Fassung.
        offene = Datenzugriff.LadeOffeneBestaetigungen(con, kontext.LtKey, gezeigt.ZeilenKeys, transaktion)
        hinweise = Datenzugriff.LadeOffeneHinweise(con, gezeigt.HinweisKeys, transaktion)
        ' The transaction is passed to every load, so the plan reflects the locked state.
        plan = Planer.Planen(offene, hinweise, Datenzugriff.LadeWeltbild(con, transaktion, eigenfirma, offene, hinweise), Date.Now)

        If plan.Signatur <> gezeigt.Signatur Then
          ' Etwas ist seit der Vorschau eingetroffen. Nicht halb durchschreiben.
          transaktion.Rollback()
          transaktion.Dispose()
          ' This prevents a second Dispose in Finally. NeueVorschau then loads outside any
          ' transaction.
          transaktion = Nothing
          Return NeueVorschau(kontext)
        End If

        ' Any count mismatch in Ausfuehren throws. The Catch rolls back, so no partial write is
        ' committed.
        Ausfuehren(kontext, transaktion, plan)

        transaktion.Commit()
        plan.SperrdauerMs = sperre.ElapsedMilliseconds
        plan.SperrWiederholungen = versuche
        plan.Geschrieben = True
      Catch ex As Exception
        ' Errors from the rollback itself are swallowed so that the original message is returned.
        Try : transaktion.Rollback() : Catch : End Try
        Return New Importergebnis With {.Fehler = ex.Message}
      End Try
    Finally
      If transaktion IsNot Nothing Then transaktion.Dispose()
    End Try

    ' This is reached only after a successful commit.
    plan.Zusammenfassung = Texte.Zusammenfassung(plan, True)

    ' Hinweis auf inzwischen neu eingetroffene Rückmeldungen.
    Try
      AuswahlHinweis(kontext, plan)
      ' Failures from here on are ignored because the write is already committed.
      Dim neu = Datenzugriff.ZaehleNeueOffene(con, kontext.LtKey, gezeigt.ZeilenKeys, gezeigt.HinweisKeys)
      If neu > 0 Then
        plan.Saetze.Add(If(neu = 1, _
                           "1 Rückmeldung ist inzwischen neu eingetroffen, sie kommt beim nächsten Import dran.", _
                           neu & " Rückmeldungen sind inzwischen neu eingetroffen, sie kommen beim nächsten Import dran."))
      End If
    Catch
      ' Kein Abbruchgrund für einen längst erledigten Schreibvorgang.
    End Try

    Return plan
  End Function

  ''' <summary>Führt den Plan in der gegebenen Transaktion aus. Alles oder nichts.</summary>
  Private Sub Ausfuehren(kontext As IImportKontext, transaktion As NpgsqlTransaction, plan As Importergebnis)
    Dim con = kontext.Verbindung
    Dim jetzt = Zeit.JetztWanduhr()
    Dim heute = Zeit.AlsWanduhr(Date.Now.Date)
    Dim benutzer = kontext.BenutzerName

    If plan.Zettel.Count > 0 Then
      Schreibzugriff.SetzeAenderungssignal(con, transaktion)
    End If

    ' Je Rückmeldung der Key des für sie geschriebenen grünen Buchungssatzes, für die Verkettung.
    Dim bewegungskeys As New Dictionary(Of Pruefergebnis, Long)

    ' Grüne Bestätigungen zuerst.
    For Each auftrag In plan.Gruen
      ' Each order gets one green record. Every row of the order maps to its key for the status
      ' and link steps below.
      Dim bk As Long = Schreibzugriff.LegeValidatedAn(con, transaktion, auftrag.CreateUser, auftrag.CreateTime, auftrag.Bemerkung)
      For Each p In auftrag.Zeilen
        bewegungskeys(p) = bk
      Next
    Next

    ' Dann die Zettelaufträge.
    For Each zettel In plan.Zettel
      zettel.Neu = Schreibzugriff.SchreibeZettel(con, transaktion, zettel.KopfKey, zettel.Block, benutzer, jetzt, heute)
    Next

    ' Dann alle Rückmeldungen abschließen.
    Dim n = plan.Ergebnisse.Count
    ' These parallel arrays share index i. With n = 0 they are empty and 0 is expected back.
    Dim keys = New Long(n - 1) {}
    Dim staende = New String(n - 1) {}
    Dim bks = New Long(n - 1) {}
    For i = 0 To n - 1
      Dim p = plan.Ergebnisse(i)
      keys(i) = p.Zeile.Key
      staende(i) = p.NeuerStatus
      Dim bk As Long = 0
      ' Rows without a green record keep 0.
      bewegungskeys.TryGetValue(p, bk)
      bks(i) = bk
    Next
    Dim anzahl = Schreibzugriff.SetzeStatus(con, transaktion, keys, staende, bks, jetzt, benutzer)
    ' The rollback in Schreiben makes "nothing changed" true.
    If anzahl <> n Then Throw New InvalidOperationException(anzahl & " von " & n & " Rückmeldungen ließen sich abschließen. Es wurde nichts geändert. Bitte den Import noch einmal öffnen.")

    ' Die Hinweise laufen unabhängig von den Rückmeldungen.
    Dim hkeys = plan.Hinweise.Select(Function(h) h.Hinweis.Key).ToArray()
    Dim hanzahl = Schreibzugriff.SetzeHinweisStatus(con, transaktion, hkeys, jetzt, benutzer)
    If hanzahl <> hkeys.Length Then Throw New InvalidOperationException(hanzahl & " von " & hkeys.Length & " Hinweisen ließen sich abschließen. Es wurde nichts geändert. Bitte den Import noch einmal öffnen.")

    ' Die Verkettung: Bewegung an den frisch geschriebenen grünen Buchungssatz.
    Dim verlinkt = bewegungskeys.Keys.ToList()
    ' Both arrays come from the same list verlinkt, so their positions pair up.
    Dim bpks = verlinkt.Select(Function(p) p.Zeile.BewegungKey).ToArray()
    Dim bbks = verlinkt.Select(Function(p) bewegungskeys(p)).ToArray()
    Dim bverlinkt = Schreibzugriff.HaengeBuchungenAn(con, transaktion, bpks, bbks)
    If bverlinkt <> bpks.Length Then Throw New InvalidOperationException(bverlinkt & " von " & bpks.Length & " Buchungen ließen sich grün machen. Es wurde nichts geändert. Bitte den Import noch einmal öffnen.")
  End Sub

  ' Vorbedingungen: Importrecht, passender Schemastand und eingerichtete Eigenfirma.
  Private Function Vorbedingungen(kontext As IImportKontext, ByRef eigenfirma As Long) As String
    ' A failed check leaves 0 rather than a stale value.
    eigenfirma = 0
    If Not kontext.HatImportRecht() Then Return "Keine Berechtigung für den Import."
    Dim fehler = Schemastand.Bewerten(Datenzugriff.LadeExtSchemaVersion(kontext.Verbindung))
    If fehler <> "" Then Return fehler
    eigenfirma = Datenzugriff.LadeEigenfirma(kontext.Verbindung, Nothing)
    ' A value of zero or less counts as not configured.
    If eigenfirma <= 0 Then Return "In dieser Datenbank ist nicht eingerichtet, für welche Firma Confirm arbeitet (Eintrag owner_tp_key fehlt). Bitte den Confirm-Support fragen."
    Return ""
  End Function

  ' Hinweis wenn im Palettenkonto gerade eine andere Firma ausgewählt ist als die Eigenfirma –
  ' der Import arbeitet immer auf der Eigenfirma und lässt die Auswahl unverändert.
  Private Sub AuswahlHinweis(kontext As IImportKontext, erg As Importergebnis)
    Dim aktive = If(kontext.Auswahl Is Nothing, New List(Of Long), kontext.Auswahl.Where(Function(k) k > 0).ToList())
    If aktive.Count = 0 Then Return
    ' There is no hint when only the own firm is selected. For example, with own firm 42 the
    ' selection {0, 42} stays silent.
    If aktive.Count = 1 AndAlso aktive(0) = erg.EigenfirmaTpKey Then Return
    Dim namen = Datenzugriff.LadeFirmen(kontext.Verbindung, aktive, Nothing)
    Dim liste As New List(Of String)
    For Each key In aktive
      Dim name As String = Nothing
      ' This label is used when the name is missing or empty.
      liste.Add(If(namen.TryGetValue(key, name) AndAlso name <> "", name, "Tauschpartner " & key))
    Next
    erg.Saetze.Add("Im Palettenkonto " & If(liste.Count = 1, "ist", "sind") & " gerade " & Texte.BelegListe(liste) & " ausgewählt. Der Import arbeitet für " & erg.EigenfirmaName & ".")
  End Sub

  Private Function NeueVorschau(kontext As IImportKontext) As Importergebnis
    Dim erg = Vorschau(kontext)
    erg.NeueVorschau = True
    erg.Saetze.Insert(0, "Seit der Vorschau hat sich etwas geändert. Es wurde nichts geschrieben – bitte die Liste noch einmal ansehen.")
    Return erg
  End Function

  Public Shared Function ImportLaeuftText(anwendungsname As String) As String
    Dim arbeitsplatz = If(anwendungsname, "").Trim()
    ' An ordinal comparison is used. For example, "PktoImport PC7 / user" yields "PC7 / user".
    If arbeitsplatz.StartsWith(Namensvorsatz, StringComparison.Ordinal) Then
      arbeitsplatz = arbeitsplatz.Substring(Namensvorsatz.Length).Trim()
    Else
      arbeitsplatz = ""
    End If
    Return "Ein Import läuft gerade" & If(arbeitsplatz = "", " an einem anderen Arbeitsplatz", " (Arbeitsplatz " & arbeitsplatz & ")") & ". Bitte in einer Minute noch einmal."
  End Function

  Private Shared Sub SetzeAnwendungsname(kontext As IImportKontext)
    Dim name = NurAscii(Namensvorsatz & Environment.MachineName & " / " & kontext.BenutzerName)
    ' PostgreSQL keeps at most 63 bytes of application_name. NurAscii makes characters equal
    ' bytes.
    If name.Length > 63 Then name = name.Substring(0, 63)
    Schreibzugriff.SetzeAnwendungsname(kontext.Verbindung, name)
  End Sub

  ' Öffentlich für den Test.
  Public Shared Function NurAscii(text As String) As String
    Dim buch As New StringBuilder()
    For Each z In (If(text, ""))
      Select Case z
        ' Umlauts and ß are spelled out, for example "Größe" becomes "Groesse". Every other
        ' character outside 32–126, including tabs, is dropped.
        Case "ä"c : buch.Append("ae")
        Case "ö"c : buch.Append("oe")
        Case "ü"c : buch.Append("ue")
        Case "Ä"c : buch.Append("Ae")
        Case "Ö"c : buch.Append("Oe")
        Case "Ü"c : buch.Append("Ue")
        Case "ß"c : buch.Append("ss")
        Case Else
          Dim code = Convert.ToInt32(z)
          If code >= 32 AndAlso code < 127 Then buch.Append(z)
      End Select
    Next
    Return buch.ToString()
  End Function
End Class
