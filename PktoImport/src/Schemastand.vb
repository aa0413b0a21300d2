''' <summary>
'''   Prueft die Schemaversion der Datenbank gegen die Mindestnebenversion,
'''   die dieser Import lesen kann.
''' </summary>
Public Module Schemastand

    Public Const MindestNebenversion As Integer = 4


    ''' <summary>Leer, wenn die Version passt; sonst die Meldung fuer den Anwender.</summary>
    Public Function Bewerten(version As String) As String
        If String.IsNullOrWhiteSpace(version) Then Return "Confirm ist in dieser Datenbank nicht eingerichtet."
        Dim v As System.Version = Nothing
        ' Version.TryParse needs at least major and minor, so a bare "1" is rejected here.
        If Not System.Version.TryParse(version.Trim(), v) Then Return "Die Datenbank meldet eine Schemaversion, die dieser Import nicht lesen kann ('" & version.Trim() & "'). Bitte den Confirm-Support fragen."
        Dim hinweis As String = " (Schemaversion der Datenbank: " & version.Trim() & "; dieser Import liest 1." & MindestNebenversion & " oder neuer innerhalb von 1.x)"
        ' Any major of 2 or higher is refused, whatever the minor.
        If v.Major >= 2 Then Return "Dieser Import ist zu alt für die Datenbank. Bitte das Palettenkonto aktualisieren." & hinweis
        ' For example, "1.3" is rejected, while "1.4" and "1.12.7" pass. Major 0 is always
        ' rejected.
        If v.Major < 1 OrElse v.Minor < MindestNebenversion Then Return "Die Datenbank ist auf einem älteren Stand als dieser Import. Bitte den Connector aktualisieren oder den Confirm-Support fragen." & hinweis
        Return ""
    End Function

End Module
