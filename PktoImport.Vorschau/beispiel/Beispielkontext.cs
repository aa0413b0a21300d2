/*
 * Der Kontext, den das Palettenkonto dem Vorschaufenster reicht - hier aus der offenen
 * Verbindung und den Einstellungen des Beispiels.
 */

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Npgsql;
using PktoImport.Vorschau;

namespace PktoImport.Beispiel
{
    /// <summary>
    /// Supplies the preview window with the context the account program would pass, built from an
    /// open Npgsql connection and from environment settings. The constructor reads PKTO_AUSWAHL and
    /// PKTO_LT once, while the two hint properties re-read their variables on every access.
    /// HatImportRecht and BelegOeffnen query through the connection they are given, so it must
    /// already be open when they run; the caller opens it and disposes it.
    /// </summary>
    internal sealed class Beispielkontext : IImportKontext, IBelegOeffnen, IVorschauKontext
    {
        private readonly NpgsqlConnection _verbindung;
        private readonly List<long> _auswahl = new List<long>();

        public Beispielkontext(NpgsqlConnection verbindung)
        {
            _verbindung = verbindung;
            // Blank pieces are skipped, so " 12, ,7" yields 12 and 7, and an unset variable gives
            // an empty list; a non-numeric piece makes long.Parse throw out of the constructor.
            foreach (string teil in Einstellung("PKTO_AUSWAHL").Split(','))
                if (teil.Trim() != "") _auswahl.Add(long.Parse(teil.Trim()));
            string lt = Einstellung("PKTO_LT");
            // An unset or blank PKTO_LT gives 0; any other text must parse as a long or the
            // constructor throws.
            LtKey = lt == "" ? 0 : long.Parse(lt);
        }

        private static string Einstellung(string name)
        {
            // A missing variable becomes an empty string and whitespace is trimmed, so callers
            // never get null.
            return (Environment.GetEnvironmentVariable(name) ?? "").Trim();
        }

        public NpgsqlConnection Verbindung { get { return _verbindung; } }
        public string BenutzerName { get { return Environment.UserName; } }
        public IList<long> Auswahl { get { return _auswahl; } }
        public long LtKey { get; }
        public string Rechtehinweis { get { return Einstellung("PKTO_RECHTEHINWEIS"); } }
        public string Datenbankhinweis { get { return Einstellung("PKTO_DATENBANKHINWEIS"); } }

        /// <summary>Ob diese Anmeldung die Web-Bestätigungen abschließen darf; das sagt die Datenbank.</summary>
        public bool HatImportRecht()
        {
            // has_table_privilege asks PostgreSQL whether the current login may UPDATE that table,
            // and the scalar result is cast to bool.
            using (var c = new NpgsqlCommand("SELECT has_table_privilege('pkto_ext.saldo_bestaetigung', 'UPDATE')", _verbindung))
                return (bool)c.ExecuteScalar();
        }

        public string PruefeDatenbank()
        {
            return "";
        }

        /// <summary>Zeigt, welchen Beleg das Palettenkonto jetzt öffnen würde.</summary>
        public void BelegOeffnen(long kopfKey)
        {
            object belegnr;
            // NULLIF(trim(...), '') turns a blank document number into NULL, so it falls back the
            // same way as a missing row.
            using (var c = new NpgsqlCommand("SELECT NULLIF(trim(belegnr), '') FROM bewegungen_kopf WHERE key = @k", _verbindung))
            {
                c.Parameters.AddWithValue("k", kopfKey);
                belegnr = c.ExecuteScalar();
            }
            // A missing row gives null and a NULL column gives DBNull; neither is a string, so
            // both fall back to the key, for example 42 becomes "Nr. 42".
            string beleg = belegnr is string ? (string)belegnr : "Nr. " + kopfKey;
            MessageBox.Show("Das Palettenkonto öffnet jetzt Beleg " + beleg + ".", Programm.Vorschautitel);
        }

        /// <summary>Das Beispiel hat keine Kontoansicht, die es neu laden könnte.</summary>
        public bool KontoNeuLaden()
        {
            return false;
        }
    }
}
