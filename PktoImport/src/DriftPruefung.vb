''' <summary>
'''   Vergleicht die Buchung, wie sie beim Versand war (Soll-Angaben der
'''   Bestaetigung), mit dem Ist-Stand im Palettenkonto.
''' </summary>
Public Module DriftPruefung

    ''' <summary>Die Gruende, warum die Buchung nicht mehr ist, was versandt wurde; leer, wenn nichts abweicht.</summary>
    Public Function Abweichungen(z As Bestaetigung, ist As Buchungsstand) As List(Of String)
        Dim gruende As New List(Of String)
        If ist Is Nothing Then
            gruende.Add("Buchung gelöscht")
            Return gruende
        End If
        ' Only Soll values that the row carries are compared.
        If z.SollKopfKey.HasValue AndAlso z.SollKopfKey.Value <> ist.KopfKey Then gruende.Add("anderer Beleg")
        If z.SollTp1Key.HasValue AndAlso z.SollTp1Key.Value <> ist.Tp1Key Then gruende.Add("anderer erster Tauschpartner")
        If z.SollTp2Key.HasValue AndAlso z.SollTp2Key.Value <> ist.Tp2Key Then gruende.Add("anderer zweiter Tauschpartner")
        If z.SollTp1Lt.HasValue AndAlso z.SollTp1Lt.Value <> ist.Tp1Lt Then gruende.Add("andere Menge beim ersten Tauschpartner")
        If z.SollTp1LtMulti.HasValue AndAlso z.SollTp1LtMulti.Value <> ist.Tp1LtMulti Then gruende.Add("andere Mehrfachmenge beim ersten Tauschpartner")
        If z.SollTp2Lt.HasValue AndAlso z.SollTp2Lt.Value <> ist.Tp2Lt Then gruende.Add("andere Menge beim zweiten Tauschpartner")
        If z.SollTp2LtMulti.HasValue AndAlso z.SollTp2LtMulti.Value <> ist.Tp2LtMulti Then gruende.Add("andere Mehrfachmenge beim zweiten Tauschpartner")
        If z.SollZeit.HasValue AndAlso z.SollZeit.Value <> ist.Zeit Then gruende.Add("anderes Datum")
        If z.LtKey <> ist.LtKey Then gruende.Add("anderer Ladungsträger")
        Return gruende
    End Function

End Module
