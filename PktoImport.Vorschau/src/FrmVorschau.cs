/*
 * Das Vorschaufenster.
 *
 * Es zeigt, was der Import tun würde, BEVOR etwas geschrieben wird.
 *
 * Es zeigt zwei Dinge, und sie sind nicht dasselbe:
 *
 *   - Bitte ansehen
 *   - Erledigt sich von selbst
 *
 * Das Fenster arbeitet an IImportKontext. Ob sein Kontext einen Beleg öffnen kann
 * (IBelegOeffnen) oder zusätzliche Hinweise liefert (IVorschauKontext), fragt es
 * einzeln ab.
 */

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace PktoImport.Vorschau
{
    /// <summary>
    /// Builds a preview through Importlauf.Vorschau and lists its lines in two groups. It writes
    /// only after a confirmation, through Importlauf.Schreiben. The result on show lives in
    /// _ergebnis, and every refresh goes through Anzeigen, so the layout is recomputed after the
    /// texts change.
    /// </summary>
    public class FrmVorschau : Form
    {
        /// <summary>
        /// Passed to every Importlauf call. The optional IBelegOeffnen and IVorschauKontext are
        /// probed with "as" or "is" each time they are needed, so nothing about them is cached.
        /// </summary>
        private readonly IImportKontext _kontext;
        private readonly Label _lblWarnung = new Label();
        private readonly Label _lblOben = new Label();
        private readonly ListView _liste = new ListView();
        private readonly Label _lblSumme = new Label();
        private readonly Label _lblFassung = new Label();
        private readonly Button _btnImport = new Button();
        private readonly ListViewGroup _gruppeAnsehen = new ListViewGroup("ansehen", "Bitte ansehen");
        private readonly ListViewGroup _gruppeErledigt = new ListViewGroup("erledigt", "Erledigt sich von selbst");
        /// <summary>
        /// Replaced by Vorschau() and by the outcome of Importieren(). Befuellen also copes with it
        /// being null.
        /// </summary>
        private Importergebnis _ergebnis;
        /// <summary>
        /// Set once opening a Beleg or importing has thrown and never cleared. Befuellen reads it,
        /// so the import button stays off on every later refresh of this window.
        /// </summary>
        private bool _gesperrt;
        private readonly Button _btnZu = new Button();

        public FrmVorschau(IImportKontext kontext)
        {
            _kontext = kontext;
            Text = Vorschautexte.Titel();
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            ClientSize = new Size(1020, 560);
            MinimumSize = new Size(760, 420);

            // Without mnemonics an ampersand in a hint shows as itself instead of underlining the
            // next letter.
            _lblOben.UseMnemonic = false;
            _lblSumme.UseMnemonic = false;
            _lblOben.ForeColor = SystemColors.GrayText;
            Controls.Add(_lblOben);

            _lblWarnung.UseMnemonic = false;
            _lblWarnung.ForeColor = Color.Firebrick;
            // A separate Font object is made here from the form's font; Dispose frees it.
            _lblWarnung.Font = new Font(Font, FontStyle.Bold);
            Controls.Add(_lblWarnung);

            _liste.View = View.Details;
            _liste.ShowItemToolTips = true;
            _liste.FullRowSelect = true;
            _liste.GridLines = true;
            _liste.MultiSelect = false;
            _liste.ShowGroups = true;
            _liste.Groups.Add(_gruppeAnsehen);
            _liste.Groups.Add(_gruppeErledigt);
            _liste.Columns.Add("Partner", 100);
            _liste.Columns.Add("Rückmeldung", 260);
            _liste.Columns.Add("Beleg", 80);
            _liste.Columns.Add("Zettel", 60);
            _liste.Columns.Add("Was", 480);
            // A double-click either opens the row's Beleg or shows its Zettel, depending on the
            // context and the row.
            _liste.DoubleClick += ZeileDoppelklick;

            // Das Menü bietet den Zettel dieser Zeile zum Lesen an.
            var menue = new ContextMenuStrip();
            menue.Items.Add(Vorschautexte.MenueZettel(), null, ZettelGeklickt);
            menue.Opening += MenueOeffnet;
            // The right-button MouseDown selects the row before the menu's Opening handler reads
            // the selection.
            _liste.MouseDown += ListeMausGedrueckt;
            _liste.ContextMenuStrip = menue;
            Controls.Add(_liste);
            Controls.Add(_lblSumme);

            _btnImport.Text = "Importieren";
            _btnImport.Size = new Size(120, 30);
            _btnImport.Click += ImportGeklickt;
            Controls.Add(_btnImport);

            _btnZu.Text = "Schließen";
            _btnZu.Size = new Size(100, 30);
            // Cancel as DialogResult closes a modally shown form without a handler, and
            // CancelButton maps Escape to the same button.
            _btnZu.DialogResult = DialogResult.Cancel;
            Controls.Add(_btnZu);
            CancelButton = _btnZu;

            // KernFassung returns null on failure, which Fusszeile turns into an "unknown" text.
            _lblFassung.Text = Vorschautexte.Fusszeile(KernFassung());
            _lblFassung.ForeColor = SystemColors.GrayText;
            _lblFassung.TextAlign = ContentAlignment.MiddleLeft;
            Controls.Add(_lblFassung);

            // Every position is set by hand in Anordnen, so the layout is recomputed on each
            // resize.
            Resize += (_, __) => Anordnen();
            // The first preview is computed while the form is built. An exception from
            // Importlauf.Vorschau therefore leaves the constructor.
            Vorschau();
        }

        /// <summary>
        /// The context menu is not one of the form's controls. It is detached and disposed here
        /// explicitly.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                var menue = _liste.ContextMenuStrip;
                _liste.ContextMenuStrip = null;
                menue?.Dispose();
            }
            // The base call disposes the label first, so its bold font is freed only once no
            // control uses it.
            base.Dispose(disposing);
            // Disposing the label does not free the bold font made for it.
            if (disposing) _lblWarnung.Font.Dispose();
        }

        /// <summary>
        /// Stacks the warning, the top text, the list and the summary from top to bottom, with the
        /// buttons and the version line on the bottom edge. For example, at 1020 by 560 the width
        /// is 996, "Schließen" sits at x 908 and "Importieren" at x 780, both at y 520. The version
        /// label is then 760 wide.
        /// </summary>
        private void Anordnen()
        {
            // The floor of 200 keeps a very narrow window from giving labels a zero or negative
            // width.
            int breite = Math.Max(200, ClientSize.Width - 24);
            int hoeheOben = TextHoehe(_lblWarnung.Text, breite, _lblWarnung.Font);
            int hoehe = TextHoehe(_lblOben.Text, breite, Font);
            // The summary area is at least two text lines tall, even when its text is shorter or
            // empty.
            int hoeheUnten = Math.Max(TextHoehe(_lblSumme.Text, breite, Font), Zeilenhoehe() * 2);

            _lblWarnung.SetBounds(12, 8, breite, hoeheOben);
            // The 6-pixel gap is added only when a warning is shown, so an empty warning takes no
            // room at all.
            int y = 8 + hoeheOben + (hoeheOben > 0 ? 6 : 0);
            _lblOben.SetBounds(12, y, breite, hoehe);

            _btnZu.Location = new Point(ClientSize.Width - 12 - _btnZu.Width, ClientSize.Height - 40);
            _btnImport.Location = new Point(_btnZu.Left - 8 - _btnImport.Width, ClientSize.Height - 40);
            // Rechts die Knöpfe, links die Fassung.
            _lblFassung.SetBounds(12, ClientSize.Height - 40,
                                  Math.Max(0, _btnImport.Left - 8 - 12), _btnZu.Height);

            // The summary ends 48 pixels above the bottom edge, 8 pixels above the buttons at
            // Height - 40.
            int yUnten = ClientSize.Height - 48 - hoeheUnten;
            _lblSumme.SetBounds(12, yUnten, breite, hoeheUnten);

            int yListe = y + hoehe + (hoehe > 0 ? 6 : 0);
            // The list fills the space between the top text and the summary but never gets shorter
            // than 80 pixels.
            _liste.SetBounds(12, yListe, breite, Math.Max(80, yUnten - 6 - yListe));
        }

        /// <summary>
        /// Measures the wrapped height of the text within the given width and adds 4 pixels. Empty
        /// or null text gives 0, so that label collapses in Anordnen.
        /// </summary>
        private int TextHoehe(string text, int breite, Font schrift)
        {
            if (string.IsNullOrEmpty(text)) return 0;
            Size s = TextRenderer.MeasureText(text, schrift, new Size(breite, int.MaxValue), TextFormatFlags.WordBreak);
            return s.Height + 4;
        }

        /// <summary>
        /// Yields at most one sentence: the Rechtehinweis, when the context offers IVorschauKontext
        /// and the hint is not empty.
        /// </summary>
        private List<string> PluginSaetze()
        {
            var saetze = new List<string>();
            var v = _kontext as IVorschauKontext;
            if (v == null) return saetze;
            if (!string.IsNullOrEmpty(v.Rechtehinweis)) saetze.Add(v.Rechtehinweis);
            return saetze;
        }

        /// <summary>
        /// Returns "" without IVorschauKontext, and otherwise the hint as it comes, which callers
        /// check with IsNullOrEmpty.
        /// </summary>
        private string Datenbankwarnung()
        {
            var v = _kontext as IVorschauKontext;
            if (v == null) return "";
            return v.Datenbankhinweis;
        }

        /// <summary>
        /// "Xg" includes an ascender and a descender, so the measured height covers a full line in
        /// the form's font.
        /// </summary>
        private int Zeilenhoehe()
        {
            return TextRenderer.MeasureText("Xg", Font).Height;
        }

        /// <summary>
        /// Die Fassung des Kerns.
        /// </summary>
        private static Version KernFassung()
        {
            try
            {
                // The version of the assembly that declares IImportKontext. Any exception while
                // reading it yields null.
                return typeof(IImportKontext).Assembly.GetName().Version;
            }
            catch
            {
                return null;
            }
        }

        // ----- Die Vorschau -----

        private void Vorschau()
        {
            // A fresh Importlauf is used for each preview. nachher is null because nothing has
            // been written yet.
            var lauf = new Importlauf();
            _ergebnis = lauf.Vorschau(_kontext);
            Anzeigen(null);
        }

        /// <summary>
        /// The layout runs in finally, so it happens even when filling throws. The exception still
        /// reaches the caller.
        /// </summary>
        private void Anzeigen(List<string> nachher)
        {
            try
            {
                Befuellen(nachher);
            }
            finally
            {
                // Nach jedem Stand, auch nach einer nach oben gewachsenen Warnung.
                Anordnen();
            }
        }

        /// <summary>
        /// nachher is shown only when the result says it was written.
        /// </summary>
        private void Befuellen(List<string> nachher)
        {
            _lblWarnung.Text = Datenbankwarnung();

            var oben = new List<string>(PluginSaetze());
            // The result's sentences go above the list only before writing. Once written, the same
            // sentences move into the summary below.
            if (_ergebnis != null)
                foreach (string s in _ergebnis.Saetze)
                    if (!_ergebnis.Geschrieben) oben.Add(s);
            _lblOben.Text = string.Join(Environment.NewLine, oben);
            // A result marked NeueVorschau, which Importieren can install, shows the top text in
            // red.
            _lblOben.ForeColor = (_ergebnis != null && _ergebnis.NeueVorschau)
                ? Color.Firebrick : SystemColors.GrayText;

            _liste.BeginUpdate();
            // The items are rebuilt from scratch between BeginUpdate and EndUpdate, so the list
            // repaints only once.
            _liste.Items.Clear();
            if (_ergebnis != null)
                foreach (var z in _ergebnis.Vorschauzeilen)
                {
                    var it = new ListViewItem(z.Partner);
                    it.SubItems.Add(z.Rueckmeldung);
                    it.SubItems.Add(z.Beleg);
                    it.SubItems.Add(z.Zettel);
                    it.SubItems.Add(z.Text);
                    // The Tag keeps the Vorschauzeile, which the double-click and the context menu
                    // read back.
                    it.Tag = z;
                    if (z.Bereich == Vorschaubereich.BitteAnsehen)
                    {
                        it.Group = _gruppeAnsehen;
                        // Rows in the look-at group are red when they have no Zettel and dark gold
                        // when they have one.
                        it.ForeColor = string.IsNullOrEmpty(z.Zettel) ? Color.Firebrick : Color.DarkGoldenrod;
                    }
                    else
                    {
                        it.Group = _gruppeErledigt;
                        it.ForeColor = Color.DarkGreen;
                    }
                    it.ToolTipText = z.Text;
                    _liste.Items.Add(it);
                }
            _liste.EndUpdate();

            _lblSumme.ForeColor = SystemColors.ControlText;
            // An error takes precedence, then an empty or missing result, then the normal summary.
            // The first two disable the import button.
            if (_ergebnis != null && !string.IsNullOrEmpty(_ergebnis.Fehler))
            {
                _lblSumme.ForeColor = Color.Firebrick;
                _lblSumme.Text = _ergebnis.Fehler;
                _btnImport.Enabled = false;
            }
            else if (_ergebnis == null || _ergebnis.Leer)
            {
                _lblSumme.Text = "Keine offenen Rückmeldungen und keine Hinweise.";
                _btnImport.Enabled = false;
            }
            else
            {
                var summe = new List<string>();
                summe.Add(_ergebnis.Zusammenfassung);
                // After writing, the button stays off because this result cannot be written again.
                if (_ergebnis.Geschrieben)
                {
                    foreach (string s in _ergebnis.Saetze) summe.Add(s);
                    if (nachher != null) summe.AddRange(nachher);
                    _btnImport.Enabled = false;
                }
                else
                {
                    summe.Add(Vorschautexte.SatzUnten(_kontext is IBelegOeffnen));
                    // _gesperrt keeps the button off after an earlier failure in this window.
                    _btnImport.Enabled = !_gesperrt;
                }
                _lblSumme.Text = string.Join(Environment.NewLine, summe);
            }
        }

        /// <summary>
        /// Öffnet den Beleg, zu dem die Zeile gehört, und berechnet die Vorschau neu.
        /// Hat bereits ein Import geschrieben, nicht erneut.
        /// Ohne Beleg zum Öffnen wird der Zettel gezeigt.
        /// </summary>
        private void ZeileDoppelklick(object sender, EventArgs e)
        {
            // MultiSelect is off, so this only skips the case of no selection.
            if (_liste.SelectedItems.Count != 1) return;
            var zeile = _liste.SelectedItems[0].Tag as Vorschauzeile;
            if (zeile == null) return;

            IBelegOeffnen rueckruf = _kontext as IBelegOeffnen;
            // This returns 0 when there is no IBelegOeffnen, no row, or a KopfKey of 0 or less; a
            // KopfKey of -1, for instance, leads to the Zettel. A non-zero value implies that
            // rueckruf is set.
            long kopf = Vorschautexte.BelegZumOeffnen(zeile, rueckruf);
            if (kopf == 0) { ZettelZeigen(zeile); return; }

            try
            {
                rueckruf.BelegOeffnen(kopf);
                // The preview is recomputed only while nothing has been written. After writing,
                // the written result stays on show.
                if (_ergebnis == null || !_ergebnis.Geschrieben) Vorschau();
            }
            catch (Exception ex)
            {
                // Das Fenster schließt sich nicht, und „Importieren" bleibt aus.
                Cursor = Cursors.Default;
                // Uebersetzen puts an explanation in front of the message for known PostgreSQL
                // states.
                MessageBox.Show(Vorschautexte.BelegFehler(Meldungen.Uebersetzen(ex)), Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning);
                // From here on, Befuellen keeps the import button disabled for the rest of this
                // window.
                _gesperrt = true;
                _btnImport.Enabled = false;
            }
        }

        private void ListeMausGedrueckt(object sender, MouseEventArgs e)
        {
            // Die rechte Maustaste markiert die Zeile darunter, sonst bezöge sich der
            // Zettel auf eine Zeile, in deren Feldern noch die Markierung des Vorgängers
            // steht.
            if (e.Button != MouseButtons.Right) return;
            // A click on empty space clears the selection, so MenueOeffnet then cancels the menu.
            ListViewItem unter = _liste.GetItemAt(e.X, e.Y);
            if (unter == null) { _liste.SelectedItems.Clear(); return; }
            unter.Selected = true;
            unter.Focused = true;
        }

        /// <summary>
        /// The row captured when the menu opens, so the click refers to the row that was selected
        /// at that moment.
        /// </summary>
        private Vorschauzeile _menueZeile;

        private void MenueOeffnet(object sender, System.ComponentModel.CancelEventArgs e)
        {
            _menueZeile = null;
            if (_liste.SelectedItems.Count == 1) _menueZeile = _liste.SelectedItems[0].Tag as Vorschauzeile;
            // With no single row selected the menu does not appear at all.
            if (_menueZeile == null) e.Cancel = true;
        }

        private void ZettelGeklickt(object sender, EventArgs e)
        {
            if (_menueZeile != null) ZettelZeigen(_menueZeile);
        }

        private void ZettelZeigen(Vorschauzeile z)
        {
            // The Zettel text is shown if present, otherwise the row's own text.
            string text = !string.IsNullOrEmpty(z.Zetteltext) ? z.Zetteltext : z.Text;
            string hinweis;
            // The hint depends on the Zettel column: "ergänzt", "neu", or any other value,
            // including empty.
            if (z.Zettel == "ergänzt")
                hinweis = "Dieser Text kommt oben auf den Zettel, der schon an " + z.Beleg
                          + " hängt - darunter eine Zeile \"----\" und der bisherige Text. Fällig wird der Zettel heute.";
            else if (z.Zettel == "neu")
                hinweis = "Dieser Zettel wird an " + z.Beleg + " neu angelegt, fällig heute.";
            else
            {
                hinweis = "Hierzu entsteht kein Zettel. Die Zeile wird nur hier einmal gezeigt.";
            }

            // A dialog is built on each call. A form shown with ShowDialog is not disposed when it
            // closes, hence the finally.
            var f = new Form();
            f.Text = !string.IsNullOrEmpty(z.Beleg) ? "Zettel an " + z.Beleg : "Rückmeldung";
            f.StartPosition = FormStartPosition.CenterParent;
            f.ClientSize = new Size(720, 420);
            f.MinimizeBox = false;
            f.MaximizeBox = true;
            try
            {
                f.Controls.Add(new Label() { Text = hinweis, UseMnemonic = false, Location = new Point(12, 8),
                                             Size = new Size(696, Zeilenhoehe() * 2 + 4),
                                             ForeColor = SystemColors.GrayText,
                                             Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right });
                // With a line height of 15, the box starts at y 46 and is 420 - 46 - 50 = 324
                // tall. It ends at 370, just above the button at 380.
                f.Controls.Add(new TextBox() { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = true,
                                               Text = text, Location = new Point(12, 12 + Zeilenhoehe() * 2 + 4),
                                               Size = new Size(696, 420 - (12 + Zeilenhoehe() * 2 + 4) - 50),
                                               Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right });
                var b = new Button() { Text = "Schließen", Location = new Point(608, 380), Size = new Size(100, 30),
                                       Anchor = AnchorStyles.Bottom | AnchorStyles.Right, DialogResult = DialogResult.Cancel };
                f.Controls.Add(b);
                f.CancelButton = b;
                f.ShowDialog(this);
            }
            finally
            {
                f.Dispose();
            }
        }

        // ----- Der Import -----

        private void ImportGeklickt(object sender, EventArgs e)
        {
            // Any exception from Importieren, whether from writing, a new preview or the display,
            // ends here and locks the import.
            try
            {
                Importieren();
            }
            catch (Exception ex)
            {
                // The exception may have left the wait cursor in place.
                Cursor = Cursors.Default;
                MessageBox.Show("Der Import konnte nicht ausgeführt werden:"
                                + Environment.NewLine + Environment.NewLine + Meldungen.Uebersetzen(ex)
                                + Environment.NewLine + Environment.NewLine + "Bitte das Fenster schließen und den Import neu öffnen.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                _gesperrt = true;
                _btnImport.Enabled = false;
            }
        }

        private void Importieren()
        {
            // A database warning goes in front of the question and switches the icon to Warning.
            string datenbankwarnung = Datenbankwarnung();
            string warnung = string.IsNullOrEmpty(datenbankwarnung) ? "" : datenbankwarnung + Environment.NewLine + Environment.NewLine;
            string frage = warnung + "Soll das jetzt ins Palettenkonto geschrieben werden?"
                           + Environment.NewLine + Environment.NewLine + _ergebnis.Zusammenfassung;
            // This extra sentence appears only when there are rows shown just for information.
            if (_ergebnis.AnzahlNurZurKenntnis > 0)
                frage += Environment.NewLine + Environment.NewLine
                       + "Was nur zur Kenntnis angezeigt wird (nichts übernommen), erscheint danach nicht mehr.";
            // The default button is No, so pressing Enter does not write.
            if (MessageBox.Show(frage, Text,
                                MessageBoxButtons.YesNo,
                                string.IsNullOrEmpty(datenbankwarnung) ? MessageBoxIcon.Question : MessageBoxIcon.Warning,
                                MessageBoxDefaultButton.Button2) != DialogResult.Yes)
                return;

            Cursor = Cursors.WaitCursor;
            // Befuellen sets the button again from the new result. If Schreiben throws, it stays
            // off and the caller locks it.
            _btnImport.Enabled = false;
            Importergebnis wieder;
            try
            {
                var lauf = new Importlauf();
                // Schreiben receives the result that was previewed, which is the one the user has
                // just confirmed.
                wieder = lauf.Schreiben(_kontext, _ergebnis);
            }
            finally
            {
                Cursor = Cursors.Default;
            }

            // There are three outcomes. A new preview replaces the shown one. An unwritten result
            // shows its error, and a fresh preview follows. A written result is shown together
            // with the sentences collected in nachher.
            if (wieder.NeueVorschau)
            {
                _ergebnis = wieder;
                Anzeigen(null);
            }
            else if (!wieder.Geschrieben)
            {
                MessageBox.Show(wieder.Fehler + Environment.NewLine + Environment.NewLine + "Es wurde nichts geändert.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Vorschau();
            }
            else
            {
                _ergebnis = wieder;
                var nachher = new List<string>();
                var v = _kontext as IVorschauKontext;
                // Without IVorschauKontext, or when KontoNeuLaden returns false, the summary asks
                // the user to reload the account.
                if (v == null || !v.KontoNeuLaden())
                    nachher.Add("Bitte Konto neu laden.");
                Anzeigen(nachher);
            }
        }
    }
}
