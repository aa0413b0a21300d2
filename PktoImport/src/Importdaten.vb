''' <summary>Wie ein Rückmeldungssatz geprüft wurde (Vorschaubereich und Handlungszeile in der Importliste).</summary>
Public Enum Urteil
  WirdGruen
  BereitsBestaetigt
  InzwischenGeaendert
  Widerspruch
  Korrektur
  WiderspruchZumSaldo
  WiderspruchZumUebertrag
  NichtUebernommen
End Enum

''' <summary>In welchem Bereich einer Zeile der Importliste ein Satz steht.</summary>
Public Enum Vorschaubereich
  BitteAnsehen
  ErledigtSichVonSelbst
End Enum
