/*
 * Ein kurzes Beispiel für das Programm, das das Vorschaufenster sonst öffnet (das
 * Palettenkonto). Es tut nur dessen Teil: Verbindung öffnen, Kontext reichen, Fenster zeigen.
 *
 * Einstellungen (Umgebungsvariablen): PKTO_DB (Verbindungstext, nötig), PKTO_AUSWAHL (Keys der
 * gewählten Firmen, mit Komma), PKTO_LT (Ladungsträger), PKTO_RECHTEHINWEIS, PKTO_DATENBANKHINWEIS.
 */

using System;
using System.Windows.Forms;
using Npgsql;
using PktoImport.Vorschau;

namespace PktoImport.Beispiel
{
    internal static class Programm
    {
        [STAThread]
        private static int Main()
        {
            string verbindungstext = Environment.GetEnvironmentVariable("PKTO_DB");
            if (string.IsNullOrWhiteSpace(verbindungstext))
            {
                Console.Error.WriteLine("Die Einstellung PKTO_DB fehlt: der Verbindungstext zur Datenbank, "
                                        + "etwa Host=127.0.0.1;Port=55432;Username=postgres;Database=pkto");
                return 1;
            }
            Application.EnableVisualStyles();
            try
            {
                using (var verbindung = new NpgsqlConnection(verbindungstext))
                {
                    verbindung.Open();
                    using (var fenster = new FrmVorschau(new Beispielkontext(verbindung)))
                        fenster.ShowDialog();
                }
                return 0;
            }
            catch (Exception ex)
            {
                MessageBox.Show(Meldungen.Uebersetzen(ex), Vorschautitel, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return 1;
            }
        }

        internal const string Vorschautitel = "Palettenkonto";
    }
}
