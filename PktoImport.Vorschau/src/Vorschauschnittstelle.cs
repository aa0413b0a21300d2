/*
 * Die Schnittstellen, die ein Kontext zusätzlich zu IImportKontext anbieten kann.
 */

namespace PktoImport.Vorschau
{
    public interface IBelegOeffnen
    {
        /// <summary>
        /// kopfKey is always greater than zero when called from the window.
        /// </summary>
        void BelegOeffnen(long kopfKey);
    }

    public interface IVorschauKontext
    {
        string Rechtehinweis { get; }
        /// <summary>
        /// Shown in bold red above everything and added to the confirmation question.
        /// </summary>
        string Datenbankhinweis { get; }
        /// <summary>
        /// Das Konto nach dem Schreiben neu laden; false, wenn das nicht geschehen ist.
        /// </summary>
        bool KontoNeuLaden();
    }
}
