Imports Npgsql

''' <summary>Was der Import von seiner Umgebung braucht: Verbindung, Benutzer, Rechte und Auswahl.</summary>
Public Interface IImportKontext
  ReadOnly Property Verbindung As NpgsqlConnection
  ReadOnly Property BenutzerName As String
  Function HatImportRecht() As Boolean
  ''' <summary>
  ''' Nothing is allowed here. Keys of zero or less are not counted as a selection.
  ''' </summary>
  ReadOnly Property Auswahl As IList(Of Long)
  ReadOnly Property LtKey As Long
  ''' <summary>
  ''' An empty string means the check passed. Any other text is returned as the import error.
  ''' </summary>
  Function PruefeDatenbank() As String
End Interface
