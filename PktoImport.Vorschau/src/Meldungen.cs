/*
 * Eine Fehlermeldung, der man ansieht, was nicht stimmt.
 *
 * Zum bekannten Zustand der Datenbank steht hier eine Erklärung, und die
 * eigentliche Meldung bleibt in Klammern dahinter.
 */

using System;
using Npgsql;

namespace PktoImport.Vorschau
{
    /// <summary>
    /// Turns exceptions into user messages. For known PostgreSQL SQLSTATE codes, an explanation is
    /// put in front of the server's message.
    /// </summary>
    public static class Meldungen
    {
        /// <summary>
        /// Gives the SQLSTATE of a PostgresException. It returns "" for null, for other exception
        /// types and for a missing state.
        /// </summary>
        public static string Zustand(Exception ex)
        {
            if (ex == null) return "";
            PostgresException postgres = ex as PostgresException;
            return postgres?.SqlState ?? "";
        }

        /// <summary>
        /// A known state yields "explanation (message)". For example, 42P01 gives the text about
        /// Confirm not being set up, followed by the original message in parentheses. Any other
        /// state gives just ex.Message, and null gives "".
        /// </summary>
        public static string Uebersetzen(Exception ex)
        {
            if (ex == null) return "";
            string klaeren = "";
            switch (Zustand(ex))
            {
                case "3D000":
                    klaeren = "Diese Datenbank gibt es auf dem Server nicht.";
                    break;
                case "28P01":
                    klaeren = "Benutzername oder Kennwort der PostgreSQL-Anmeldung, mit der das "
                              + "Palettenkonto arbeitet, stimmen nicht. Das Administrator-Kennwort "
                              + "des Palettenkontos ist hier nicht gemeint. Möglich ist auch, "
                              + "dass es diese Anmeldung auf dem Server gar nicht gibt.";
                    break;
                case "28000":
                    klaeren = "Der Server lässt diesen Rechner mit dieser Anmeldung nicht zu. "
                              + "Das entscheidet die pg_hba.conf auf dem Server.";
                    break;
                case "42P01":
                case "3F000":
                    klaeren = "In dieser Datenbank ist Confirm nicht eingerichtet "
                              + "(falsche Datenbank, oder der Connector fehlt noch).";
                    break;
                case "42501":
                    klaeren = "Die Anmeldung des Palettenkontos darf die Web-Bestätigungen nicht lesen." + Environment.NewLine + "Für die IT: GRANT pkto_app, pkto_desktop TO <Anmeldung>;";
                    break;
                // Here there is no SQLSTATE, so an NpgsqlException that is not a
                // PostgresException, or a TimeoutException, is explained as a lost or unreachable
                // connection.
                case "":
                    if (ex is NpgsqlException || ex is TimeoutException)
                        klaeren = "Keine Verbindung zum Datenbankserver: "
                                  + "Er ist nicht erreichbar, oder die Verbindung ist abgebrochen.";
                    break;
            }
            // Unknown states and other exceptions keep their message unchanged, without
            // parentheses.
            if (klaeren == "") return ex.Message;
            return klaeren + " (" + ex.Message + ")";
        }
    }
}
