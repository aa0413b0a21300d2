''' <summary>Eine Zeile aus pkto_ext.hinweis, etwa eine Mail an den Partner, die nicht ankam.</summary>
Public Class Hinweis

    Public Property Key As Long
    Public Property CommandId As String = ""
    Public Property CloudHinweisId As String = ""
    Public Property Art As String = ""
    Public Property TpKey As Long
    Public Property LtKey As Long
    Public Property SnapshotId As String = ""
    Public Property Periode As String = ""
    Public Property Stichtag As String = ""
    Public Property BetrifftEmail As String = ""
    Public Property Text As String = ""
    Public Property Detail As String = ""
    Public Property ErkanntUmZeit As Decimal?
    Public Property Status As String = ""


    ''' <summary>Wann der Hinweis erkannt wurde (Wanduhr); 0 ohne Angabe.</summary>
    Public ReadOnly Property Zeitpunkt As Decimal
        Get
            Return If(ErkanntUmZeit.HasValue, ErkanntUmZeit.Value, 0D)
        End Get
    End Property

End Class
