Imports Npgsql

' Alle Tests teilen die eine Testdatenbank, also nacheinander.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Die Testdatenbank aus PKTO_TEST_DB (scripts/test.sh legt sie an), vor jedem Test geleert:
''' Eigenfirma 1 "Eigen", Partner 2 "Partner", Ladungsträger 10 "Europalette", Schema 1.4.
''' </summary>
Public Class Testdatenbank
    Implements IDisposable

    Public Shared ReadOnly Property Verbindungstext As String =
        If(Environment.GetEnvironmentVariable("PKTO_TEST_DB"), "Host=127.0.0.1;Port=55432;Username=postgres;Database=pkto_test")

    ''' <summary>Der 10.11.2026 als Wanduhr: die Zeit der Buchungen.</summary>
    Public Shared ReadOnly Property Buchungstag As Long = Zeit.AlsWanduhr(New Date(2026, 11, 10))

    Public ReadOnly Property Verbindung As New NpgsqlConnection(Verbindungstext)

    Public Sub New()
        Verbindung.Open()
        Wert("TRUNCATE wiedervorlage, bewegungen, bewegungen_kopf, validated, tauschpartner, ladungstraeger," &
             " pkto_ext.saldo_bestaetigung, pkto_ext.hinweis, pkto_ext.config RESTART IDENTITY")
        Wert("INSERT INTO pkto_ext.config (key, value) VALUES ('schema_version', '1.4'), ('owner_tp_key', '1')")
        Wert("INSERT INTO tauschpartner (key, kurzbez) VALUES (1, 'Eigen'), (2, 'Partner')")
        Wert("INSERT INTO ladungstraeger (key, kurzbez) VALUES (10, 'Europalette')")
    End Sub

    ''' <summary>Führt einen Befehl mit den Werten @p0, @p1 … aus und gibt den ersten Wert zurück.</summary>
    Public Function Wert(sql As String, ParamArray werte() As Object) As Object
        Using c As New NpgsqlCommand(sql, Verbindung)
            For i = 0 To werte.Length - 1
                c.Parameters.AddWithValue("p" & i, werte(i))
            Next
            Return c.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Ein Kopf zwischen Eigenfirma und Partner am Buchungstag, mit einer Bewegung je Paar (Eingang, Ausgang der Eigenfirma) in LT 10.</summary>
    Public Function Beleg(belegnr As String, ParamArray mengen() As Integer) As Long()
        Dim kopf = CLng(Wert("INSERT INTO bewegungen_kopf (tp1_key, tp2_key, zeit, belegnr) VALUES (1, 2, @p0, @p1) RETURNING key",
                             CDec(Buchungstag), belegnr))
        Dim keys As New List(Of Long) From {kopf}
        For i = 0 To mengen.Length - 1 Step 2
            keys.Add(CLng(Wert("INSERT INTO bewegungen (bewegungen_kopf_key, lt_key, tp1_lt, tp2_lt) VALUES (@p0, 10, @p1, @p2) RETURNING key",
                               kopf, mengen(i), mengen(i + 1))))
        Next
        Return keys.ToArray()
    End Function

    ''' <summary>Eine offene Antwort des Partners zu einer Bewegung, mit den Soll-Angaben, wie die Buchung jetzt steht.</summary>
    Public Function Antwort(vorgang As String, bewegungKey As Long, decision As String, Optional tag As Integer = 1) As Long
        Return CLng(Wert("INSERT INTO pkto_ext.saldo_bestaetigung (cloud_confirmation_id, stichtag, tp_key, lt_key, bewegung_key," &
                         " decision, bestaetigt_von, bestaetigt_um_zeit, soll_kopf_key, soll_tp1_key, soll_tp2_key, soll_tp1_lt, soll_tp2_lt, soll_zeit)" &
                         " SELECT @p0, '2026-11-30', 2, b.lt_key, b.key, @p1, 'web', @p2, k.key, k.tp1_key, k.tp2_key, b.tp1_lt, b.tp2_lt, k.zeit" &
                         " FROM bewegungen b JOIN bewegungen_kopf k ON k.key = b.bewegungen_kopf_key WHERE b.key = @p3 RETURNING key",
                         vorgang, decision, CDec(Buchungstag + tag * 86400), bewegungKey))
    End Function

    ''' <summary>Eine offene Antwort des Partners ohne Buchung: zum Saldo per 30.11.2026 oder zum Übertrag bis uebertragBis.</summary>
    Public Function Saldoantwort(vorgang As String, decision As String, Optional uebertragBis As String = Nothing,
                                 Optional korrektur As Decimal? = Nothing) As Long
        Return CLng(Wert("INSERT INTO pkto_ext.saldo_bestaetigung (cloud_confirmation_id, stichtag, tp_key, lt_key, bewegung_key," &
                         " decision, bestaetigt_von, bestaetigt_um_zeit, uebertrag_bis, korrektur_menge)" &
                         " VALUES (@p0, '2026-11-30', 2, 10, 0, @p1, 'web', @p2, @p3, @p4) RETURNING key",
                         vorgang, decision, CDec(Buchungstag + 86400), If(uebertragBis, CObj(DBNull.Value)),
                         If(korrektur.HasValue, CObj(korrektur.Value), DBNull.Value)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Verbindung.Dispose()
    End Sub
End Class

''' <summary>Der Kontext, den sonst das Programm reicht.</summary>
Public Class Testkontext
    Implements IImportKontext

    Private ReadOnly _verbindung As NpgsqlConnection
    Public Sub New(verbindung As NpgsqlConnection)
        _verbindung = verbindung
    End Sub

    Public Property ImportRecht As Boolean = True
    Public Property Pruefung As String = ""
    Public Property Gewaehlt As New List(Of Long)

    Public ReadOnly Property Verbindung As NpgsqlConnection Implements IImportKontext.Verbindung
        Get
            Return _verbindung
        End Get
    End Property
    Public ReadOnly Property BenutzerName As String = "anna" Implements IImportKontext.BenutzerName
    Public ReadOnly Property Auswahl As IList(Of Long) Implements IImportKontext.Auswahl
        Get
            Return Gewaehlt
        End Get
    End Property
    Public ReadOnly Property LtKey As Long Implements IImportKontext.LtKey
    Public Function HatImportRecht() As Boolean Implements IImportKontext.HatImportRecht
        Return ImportRecht
    End Function
    Public Function PruefeDatenbank() As String Implements IImportKontext.PruefeDatenbank
        Return Pruefung
    End Function
End Class
