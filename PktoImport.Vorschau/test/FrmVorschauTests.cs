/*
 * Tests the preview window FrmVorschau against the shared test database by reading its private
 * controls through reflection. Each test creates a Testdatenbank, seeds feedback rows, builds the
 * window with a context, and then checks list rows, group headers, colours, labels and whether the
 * import button is enabled. Fensterkontext adds the preview interfaces to Testkontext and records
 * which keys the window asks to open instead of opening anything. The assembly attribute runs the
 * tests one after another because they all use the same database.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Npgsql;
using PktoImport.Tests;
using Xunit;

// Alle Tests teilen die eine Testdatenbank, also nacheinander.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PktoImport.Vorschau.Tests
{
    /// <summary>Das Vorschaufenster mit einem Kontext, wie ihn das Programm reicht, auf der Testdatenbank.</summary>
    public class FrmVorschauTests
    {
        /// <summary>
        /// BelegOeffnen only appends the key to Geoeffnet, so a test can check what a double-click
        /// passed; the two hints are fixed texts that the first test expects to find in the labels.
        /// </summary>
        private sealed class Fensterkontext : Testkontext, IBelegOeffnen, IVorschauKontext
        {
            public readonly List<long> Geoeffnet = new List<long>();
            public Fensterkontext(NpgsqlConnection verbindung) : base(verbindung) { }
            public void BelegOeffnen(long kopfKey) { Geoeffnet.Add(kopfKey); }
            public string Rechtehinweis { get { return "Angemeldet als anna."; } }
            public string Datenbankhinweis { get { return "Testdatenbank"; } }
            public bool KontoNeuLaden() { return false; }
        }

        /// <summary>
        /// If a field is renamed, GetField returns null and the following GetValue call throws
        /// NullReferenceException, so the test fails instead of silently reading the wrong control.
        /// </summary>
        private static T Feld<T>(FrmVorschau fenster, string name)
        {
            return (T)typeof(FrmVorschau).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(fenster);
        }

        /// <summary>Zustimmung und Widerspruch zu B-1, dazu eine Zustimmung zu einer Buchung, die es nicht mehr gibt.</summary>
        private static long[] Rueckmeldungen(Testdatenbank db)
        {
            long[] b = db.Beleg("B-1", 5, 0, 0, 3);
            db.Antwort("V-1", b[1], "confirmed");
            db.Antwort("V-1", b[2], "rejected");
            long[] weg = db.Beleg("B-2", 1, 0);
            db.Antwort("V-2", weg[1], "confirmed");
            // Deleting the confirmed booking leaves a reply that points to a row that no longer
            // exists, which the window reports only for information.
            db.Wert("DELETE FROM bewegungen WHERE key = @p0", weg[1]);
            // The keys of B-1 are returned so the double-click test can compare b[0] with the key
            // that was opened.
            return b;
        }

        [Fact]
        public void Das_Fenster_oeffnet_mit_der_Vorschau()
        {
            using (var db = new Testdatenbank())
            {
                Rueckmeldungen(db);
                using (var fenster = new FrmVorschau(new Fensterkontext(db.Verbindung)))
                {
                    var zeilen = Feld<ListView>(fenster, "_liste").Items.Cast<ListViewItem>().ToList();
                    // Three rows are expected in this order: two under "Bitte ansehen", then one
                    // under "Erledigt sich von selbst".
                    Assert.Equal(new[] { "Bitte ansehen", "Bitte ansehen", "Erledigt sich von selbst" }, zeilen.Select(z => z.Group.Header));
                    Assert.Equal(new[] { "B-1", "neu" }, new[] { zeilen[0].SubItems[2].Text, zeilen[0].SubItems[3].Text });
                    Assert.Equal(Color.DarkGoldenrod, zeilen[0].ForeColor);
                    Assert.StartsWith("Nichts übernommen, nur zur Kenntnis: Zustimmung zu einer Buchung, die es nicht mehr gibt", zeilen[1].SubItems[4].Text);
                    Assert.Equal(Color.Firebrick, zeilen[1].ForeColor);
                    Assert.Equal("1 Buchung wird grün.", zeilen[2].SubItems[4].Text);

                    // The summary must count the same outcomes as the rows: one booking turning
                    // green, one new slip and one message for information only.
                    Assert.StartsWith("1 Buchung wird grün, 1 neuer Zettel, 1 Meldung nur zur Kenntnis (nichts übernommen).", Feld<Label>(fenster, "_lblSumme").Text);
                    Assert.True(Feld<Button>(fenster, "_btnImport").Enabled);
                    Assert.Equal("Import " + typeof(IImportKontext).Assembly.GetName().Version.ToString(3), Feld<Label>(fenster, "_lblFassung").Text);
                    var warnung = Feld<Label>(fenster, "_lblWarnung");
                    Assert.Equal("Testdatenbank", warnung.Text);
                    // The database hint must stand out: its text comes from Datenbankhinweis, and
                    // it is shown bold in Firebrick.
                    Assert.True(warnung.Font.Bold);
                    Assert.Equal(Color.Firebrick, warnung.ForeColor);
                    Assert.Equal("Angemeldet als anna.", Feld<Label>(fenster, "_lblOben").Text);
                }
            }
        }

        [Fact]
        public void Eine_verweigerte_oder_leere_Vorschau_laesst_Importieren_aus()
        {
            using (var db = new Testdatenbank())
            {
                // With schema_version set to 1.3, the window must report an older database in
                // Firebrick and keep import disabled.
                db.Wert("UPDATE pkto_ext.config SET value = '1.3' WHERE key = 'schema_version'");
                using (var fenster = new FrmVorschau(new Testkontext(db.Verbindung)))
                {
                    var summe = Feld<Label>(fenster, "_lblSumme");
                    Assert.StartsWith("Die Datenbank ist auf einem älteren Stand als dieser Import.", summe.Text);
                    Assert.Equal(Color.Firebrick, summe.ForeColor);
                    Assert.False(Feld<Button>(fenster, "_btnImport").Enabled);
                }
                // With 1.4 the database is accepted, but nothing is open, so import stays disabled
                // for an empty preview.
                db.Wert("UPDATE pkto_ext.config SET value = '1.4' WHERE key = 'schema_version'");
                using (var fenster = new FrmVorschau(new Testkontext(db.Verbindung)))
                {
                    Assert.Equal("Keine offenen Rückmeldungen und keine Hinweise.", Feld<Label>(fenster, "_lblSumme").Text);
                    Assert.False(Feld<Button>(fenster, "_btnImport").Enabled);
                }
            }
        }

        [Fact]
        public void Doppelklick_oeffnet_den_Beleg_des_Zettels()
        {
            using (var db = new Testdatenbank())
            {
                long[] b = Rueckmeldungen(db);
                var kontext = new Fensterkontext(db.Verbindung);
                using (var fenster = new FrmVorschau(kontext))
                {
                    fenster.Show();
                    var liste = Feld<ListView>(fenster, "_liste");
                    liste.Items[0].Selected = true;
                    // OnDoubleClick is protected on Control, so reflection raises the list's
                    // DoubleClick as a user click would, with the first row selected.
                    typeof(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance)
                                   .Invoke(liste, new object[] { System.EventArgs.Empty });
                    // The first row belongs to B-1, so its key b[0] must be passed exactly once,
                    // and the list must still hold all three rows afterwards.
                    Assert.Equal(new[] { b[0] }, kontext.Geoeffnet);
                    Assert.Equal(3, liste.Items.Count);
                    fenster.Close();
                }
            }
        }
    }
}
