Option Strict On
Option Explicit On

Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Schreibt den Plan eines Imports in die eigene Datenhaltung: gruene
''' Saetze, Zettel, Status der Rueckmeldungen und Hinweise, Verkettung der
''' Bewegungen - dazu die Sperren, die ein gleichzeitiges Schreiben
''' verhindern. Alles in der Transaktion, die der Aufrufer fuehrt.
''' </summary>
Public Module Schreibzugriff

    ''' <summary>Der Schluessel der Beratungssperre, die nur ein Import zugleich haelt.</summary>
    Private Const ImportSperre As Long = 1349219439

    ''' <summary>Die Tabellen, in denen der Import schreibt und Kollegen Buchungen und Zettel speichern.</summary>
    Private Const GesperrteTabellen As String = "bewegungen_kopf, bewegungen, wiedervorlage, validated"

    ''' <summary>Der Name der Sitzung, den ein Kollege in WerImportiert liest.</summary>
    Public Sub SetzeAnwendungsname(verbindung As NpgsqlConnection, name As String)
        Using c As New NpgsqlCommand("SELECT set_config('application_name', @n, false)", verbindung)
            c.Parameters.AddWithValue("n", NpgsqlDbType.Text, name)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Das Zeitlimit je Befehl, nur fuer diese Transaktion.</summary>
    Public Sub SetzeZeitlimit(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction, sekunden As Integer)
        Using c As New NpgsqlCommand("SELECT set_config('statement_timeout', @ms, true)", verbindung, transaktion)
            c.Parameters.AddWithValue("ms", NpgsqlDbType.Text, (sekunden * 1000L).ToString(Globalization.CultureInfo.InvariantCulture))
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Die Importsperre bis zum Ende der Transaktion; False, wenn eine andere Sitzung sie haelt.</summary>
    Public Function VersucheImportSperre(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction) As Boolean
        Using c As New NpgsqlCommand("SELECT pg_try_advisory_xact_lock(@k)", verbindung, transaktion)
            c.Parameters.AddWithValue("k", NpgsqlDbType.Bigint, ImportSperre)
            Return CBool(c.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Der Anwendungsname der anderen Sitzung, die die Importsperre haelt; "" ohne eine solche.</summary>
    Public Function WerImportiert(verbindung As NpgsqlConnection) As String
        ' A bigint advisory key shows in pg_locks as classid (high half), objid (low half) and
        ' objsubid 1.
        Using c As New NpgsqlCommand(
                "SELECT a.application_name FROM pg_locks l JOIN pg_stat_activity a ON a.pid = l.pid" &
                " WHERE l.locktype = 'advisory' AND l.granted AND l.objsubid = 1" &
                "   AND CAST(l.classid AS bigint) = @hoch AND CAST(l.objid AS bigint) = @tief" &
                "   AND l.pid <> pg_backend_pid() LIMIT 1", verbindung)
            c.Parameters.AddWithValue("hoch", NpgsqlDbType.Bigint, ImportSperre >> 32)
            c.Parameters.AddWithValue("tief", NpgsqlDbType.Bigint, ImportSperre And &HFFFFFFFFL)
            Dim wert As Object = c.ExecuteScalar()
            If wert Is Nothing OrElse wert Is DBNull.Value Then Return ""
            Return CStr(wert)
        End Using
    End Function

    ''' <summary>
    ''' Sperrt die Tabellen gegen fremdes Schreiben, ohne zu warten. False, wenn eine Sperre
    ''' belegt ist; die Transaktion bleibt dann nutzbar.
    ''' </summary>
    Public Function VersucheTabellensperre(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction) As Boolean
        transaktion.Save("tabellensperre")
        Try
            Using c As New NpgsqlCommand("LOCK TABLE " & GesperrteTabellen & " IN EXCLUSIVE MODE NOWAIT", verbindung, transaktion)
                c.ExecuteNonQuery()
            End Using
            transaktion.Release("tabellensperre")
            Return True
        Catch ex As PostgresException When ex.SqlState = PostgresErrorCodes.LockNotAvailable
            transaktion.Rollback("tabellensperre")
            Return False
        End Try
    End Function

    ''' <summary>Sagt den anderen Arbeitsplaetzen beim Commit, dass sich Zettel geaendert haben.</summary>
    Public Sub SetzeAenderungssignal(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction)
        Using c As New NpgsqlCommand("SELECT pg_notify(@kanal, '')", verbindung, transaktion)
            c.Parameters.AddWithValue("kanal", NpgsqlDbType.Text, "wiedervorlage")
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Legt einen gruenen Satz an und gibt seinen Schluessel zurueck.</summary>
    Public Function LegeValidatedAn(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction,
                                    createUser As String, createTime As Decimal, bemerkung As String) As Long
        Using c As New NpgsqlCommand(
                "INSERT INTO validated (create_user, create_time, bemerkung) VALUES (@u, @t, @b) RETURNING key",
                verbindung, transaktion)
            c.Parameters.AddWithValue("u", NpgsqlDbType.Text, createUser)
            c.Parameters.AddWithValue("t", NpgsqlDbType.Numeric, createTime)
            c.Parameters.AddWithValue("b", NpgsqlDbType.Text, bemerkung)
            Return Convert.ToInt64(c.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Der Zettel am Kopf: ein bestehender bekommt den Block oben, darunter "----" und den
    ''' bisherigen Text (False); sonst wird er neu angelegt (True). Faellig heute.
    ''' </summary>
    Public Function SchreibeZettel(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction,
                                   kopfKey As Long, block As String, benutzer As String,
                                   jetzt As Long, heute As Long) As Boolean
        Using c As New NpgsqlCommand(
                "UPDATE wiedervorlage SET wvtext = @block || @trenner || COALESCE(wvtext, ''), faellig_zeit = @heute," &
                "       benutzer = @benutzer, geaendert_um_zeit = @jetzt" &
                " WHERE key = (SELECT max(key) FROM wiedervorlage WHERE bewegung_kopf_key = @kopf)",
                verbindung, transaktion)
            c.Parameters.AddWithValue("block", NpgsqlDbType.Text, block)
            c.Parameters.AddWithValue("trenner", NpgsqlDbType.Text, Texte.Umbruch & Texte.Trenner & Texte.Umbruch)
            c.Parameters.AddWithValue("heute", NpgsqlDbType.Numeric, CDec(heute))
            c.Parameters.AddWithValue("benutzer", NpgsqlDbType.Text, benutzer)
            c.Parameters.AddWithValue("jetzt", NpgsqlDbType.Numeric, CDec(jetzt))
            c.Parameters.AddWithValue("kopf", NpgsqlDbType.Numeric, CDec(kopfKey))
            If c.ExecuteNonQuery() > 0 Then Return False
        End Using
        Using c As New NpgsqlCommand(
                "INSERT INTO wiedervorlage (bewegung_kopf_key, wvtext, faellig_zeit, benutzer, geaendert_um_zeit)" &
                " VALUES (@kopf, @block, @heute, @benutzer, @jetzt)",
                verbindung, transaktion)
            c.Parameters.AddWithValue("kopf", NpgsqlDbType.Numeric, CDec(kopfKey))
            c.Parameters.AddWithValue("block", NpgsqlDbType.Text, block)
            c.Parameters.AddWithValue("heute", NpgsqlDbType.Numeric, CDec(heute))
            c.Parameters.AddWithValue("benutzer", NpgsqlDbType.Text, benutzer)
            c.Parameters.AddWithValue("jetzt", NpgsqlDbType.Numeric, CDec(jetzt))
            c.ExecuteNonQuery()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Je Index der neue Status einer noch offenen Rueckmeldung und, wo nicht 0, der Schluessel
    ''' ihres gruenen Satzes. Gibt die Zahl der geaenderten Zeilen zurueck.
    ''' </summary>
    Public Function SetzeStatus(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction,
                                keys As Long(), staende As String(), bks As Long(),
                                jetzt As Long, benutzer As String) As Integer
        Using c As New NpgsqlCommand(
                "UPDATE pkto_ext.saldo_bestaetigung s SET status = u.stand, import_valid_key = NULLIF(u.bk, 0)," &
                "       importiert_um_zeit = @jetzt, importiert_von = @benutzer" &
                "  FROM unnest(CAST(@k AS bigint[]), CAST(@s AS text[]), CAST(@v AS bigint[])) AS u(zeile, stand, bk)" &
                " WHERE s.key = u.zeile AND s.status = 'pending'",
                verbindung, transaktion)
            c.Parameters.AddWithValue("k", NpgsqlDbType.Array Or NpgsqlDbType.Bigint, keys)
            c.Parameters.AddWithValue("s", NpgsqlDbType.Array Or NpgsqlDbType.Text, staende)
            c.Parameters.AddWithValue("v", NpgsqlDbType.Array Or NpgsqlDbType.Bigint, bks)
            c.Parameters.AddWithValue("jetzt", NpgsqlDbType.Numeric, CDec(jetzt))
            c.Parameters.AddWithValue("benutzer", NpgsqlDbType.Text, benutzer)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Die noch offenen Hinweise auf 'imported'; gibt ihre Zahl zurueck.</summary>
    Public Function SetzeHinweisStatus(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction,
                                       keys As Long(), jetzt As Long, benutzer As String) As Integer
        Using c As New NpgsqlCommand(
                "UPDATE pkto_ext.hinweis SET status = 'imported', importiert_um_zeit = @jetzt, importiert_von = @benutzer" &
                " WHERE key = ANY(@k) AND status = 'pending'",
                verbindung, transaktion)
            c.Parameters.AddWithValue("k", NpgsqlDbType.Array Or NpgsqlDbType.Bigint, keys)
            c.Parameters.AddWithValue("jetzt", NpgsqlDbType.Numeric, CDec(jetzt))
            c.Parameters.AddWithValue("benutzer", NpgsqlDbType.Text, benutzer)
            Return c.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Haengt die Bewegungen paarweise an ihre gruenen Saetze; gibt die Zahl zurueck.</summary>
    Public Function HaengeBuchungenAn(verbindung As NpgsqlConnection, transaktion As NpgsqlTransaction,
                                      bewegungKeys As Long(), validKeys As Long()) As Integer
        Using c As New NpgsqlCommand(
                "UPDATE bewegungen b SET valid_key = u.vk" &
                "  FROM unnest(CAST(@b AS bigint[]), CAST(@v AS bigint[])) AS u(bk, vk)" &
                " WHERE b.key = u.bk",
                verbindung, transaktion)
            c.Parameters.AddWithValue("b", NpgsqlDbType.Array Or NpgsqlDbType.Bigint, bewegungKeys)
            c.Parameters.AddWithValue("v", NpgsqlDbType.Array Or NpgsqlDbType.Bigint, validKeys)
            Return c.ExecuteNonQuery()
        End Using
    End Function

End Module
