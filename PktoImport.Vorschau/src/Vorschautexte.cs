/*
 * Die Texte und die Regeln des Vorschaufensters, ohne Fenster.
 */

using System;

namespace PktoImport.Vorschau
{
    internal static class Vorschautexte
    {
        internal static string Titel()
        {
            return "Web-Bestätigungen importieren";
        }

        /// <summary>
        /// Die Fassung des Imports für die Fußzeile.
        /// </summary>
        internal static string Fusszeile(Version fassung)
        {
            // Shows three components, major.minor.build.
            return "Import " + (fassung == null ? "(Fassung unbekannt)" : fassung.ToString(3));
        }

        /// <summary>
        /// Der Kopfsatz, den der Doppelklick öffnet. Null bedeutet: Die Zeile wird als
        /// Zettel gezeigt - ohne Programmoberfläche, die den Beleg öffnen kann, oder
        /// wenn die Zeile zu keinem Beleg gehört.
        /// </summary>
        internal static long BelegZumOeffnen(Vorschauzeile zeile, IBelegOeffnen rueckruf)
        {
            // Zero means "show the note". Keys at or below zero never reach the callback.
            if (rueckruf == null || zeile == null || zeile.KopfKey <= 0) return 0;
            return zeile.KopfKey;
        }

        /// <summary>
        /// Der letzte Satz unter der Liste.
        /// </summary>
        internal static string SatzUnten(bool mitRueckruf)
        {
            // The text changes with the callback because the double-click then opens the document
            // instead of showing the note.
            if (!mitRueckruf) return "Es wurde noch nichts geschrieben. Doppelklick auf eine Zeile zeigt den Zettel.";
            return "Es wurde noch nichts geschrieben. Doppelklick auf eine Zeile mit Zettel öffnet den Beleg, die rechte Maustaste zeigt den Zettel.";
        }

        internal static string MenueZettel()
        {
            return "Zettel anzeigen";
        }

        /// <summary>
        /// Die Meldung, wenn der Beleg nicht zu öffnen war oder die Vorschau danach
        /// nicht neu berechnet werden konnte.
        /// </summary>
        internal static string BelegFehler(string meldung)
        {
            return "Der Beleg ließ sich nicht öffnen, oder die Vorschau ließ sich danach nicht neu berechnen:"
                   + Environment.NewLine + Environment.NewLine + meldung
                   + Environment.NewLine + Environment.NewLine + "Bitte das Fenster schließen und den Import neu öffnen.";
        }
    }
}
