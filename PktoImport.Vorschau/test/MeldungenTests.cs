/*
 * Checks that Meldungen.Uebersetzen turns database errors into German explanations. For known
 * SQLSTATE codes the text starts with an explanation and ends with the original message in
 * parentheses. An unknown code leaves the message unchanged, and a connection attempt to an
 * unreachable port gets a "no connection" prefix.
 */
using Npgsql;
using Xunit;

namespace PktoImport.Vorschau.Tests
{
    public class MeldungenTests
    {
        [Theory]
        [InlineData("3D000", "Diese Datenbank gibt es auf dem Server nicht.")]
        [InlineData("28P01", "Benutzername oder Kennwort der PostgreSQL-Anmeldung")]
        [InlineData("28000", "Der Server lässt diesen Rechner mit dieser Anmeldung nicht zu.")]
        [InlineData("42P01", "In dieser Datenbank ist Confirm nicht eingerichtet")]
        [InlineData("42501", "Die Anmeldung des Palettenkontos darf die Web-Bestätigungen nicht lesen.")]
        public void Bekannte_Zustaende_werden_erklaert(string zustand, string anfang)
        {
            // The exception is built directly with the SQLSTATE code, so these cases need no
            // running server.
            var ex = new PostgresException("geht nicht", "ERROR", "ERROR", zustand);
            string text = Meldungen.Uebersetzen(ex);
            Assert.StartsWith(anfang, text);
            Assert.EndsWith(" (" + ex.Message + ")", text);
        }

        [Fact]
        public void Ein_unbekannter_Zustand_bleibt_die_Meldung()
        {
            // This code is not among the explained ones, so the result must be exactly ex.Message,
            // with no suffix added.
            var ex = new PostgresException("geht nicht", "ERROR", "ERROR", "22012");
            Assert.Equal(ex.Message, Meldungen.Uebersetzen(ex));
        }

        [Fact]
        public void Ohne_Server_heisst_es_keine_Verbindung()
        {
            // Port 1 with Timeout=2 makes Open fail within seconds, and ThrowsAny also accepts
            // subclasses of NpgsqlException.
            using (var verbindung = new NpgsqlConnection("Host=127.0.0.1;Port=1;Username=postgres;Timeout=2"))
            {
                var ex = Assert.ThrowsAny<NpgsqlException>(() => verbindung.Open());
                Assert.StartsWith("Keine Verbindung zum Datenbankserver:", Meldungen.Uebersetzen(ex));
            }
        }
    }
}
