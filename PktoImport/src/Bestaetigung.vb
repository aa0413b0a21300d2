''' <summary>Eine Zeile aus pkto_ext.saldo_bestaetigung: die Antwort des Partners zu einer Buchung, zum Saldo oder zum Übertrag.</summary>
Public Class Bestaetigung

    Public Property Key As Long
    Public Property CommandId As String = ""
    Public Property CloudConfirmationId As String = ""
    Public Property SnapshotId As String = ""
    Public Property Periode As String = ""
    Public Property Stichtag As String = ""
    Public Property TpKey As Long
    Public Property LtKey As Long
    Public Property BewegungKey As Long
    Public Property Decision As String = ""
    Public Property KorrekturMenge As Decimal?
    Public Property Kommentar As String = ""
    Public Property BestaetigtVon As String = ""
    Public Property BestaetigtUmZeit As Decimal?
    Public Property SaldoRichtung As Integer?
    Public Property CounterBewegungen As Long?
    Public Property CounterBewegungenKopf As Long?

    'Die Buchung, wie sie beim Versand war
    Public Property SollTp1Lt As Integer?
    Public Property SollTp1LtMulti As Integer?
    Public Property SollTp2Lt As Integer?
    Public Property SollTp2LtMulti As Integer?
    Public Property SollZeit As Decimal?
    Public Property SollKopfKey As Long?
    Public Property SollTp1Key As Long?
    Public Property SollTp2Key As Long?
    Public Property SollSaldo As Decimal?

    Public Property Status As String = ""
    Public Property UebertragBis As String = ""


    ''' <summary>Wann der Partner geantwortet hat (Wanduhr); 0 ohne Angabe.</summary>
    Public ReadOnly Property Zeitpunkt As Decimal
        Get
            Return If(BestaetigtUmZeit.HasValue, BestaetigtUmZeit.Value, 0D)
        End Get
    End Property

    ''' <summary>Betrifft die Zeile eine einzelne Buchung? BewegungKey 0 heißt: Saldo oder Übertrag.</summary>
    Public ReadOnly Property IstBuchungsgenau As Boolean
        Get
            Return BewegungKey > 0
        End Get
    End Property

    Public ReadOnly Property IstZustimmung As Boolean
        Get
            Return Decision = "confirmed"
        End Get
    End Property

    Public ReadOnly Property IstUebertrag As Boolean
        Get
            Return UebertragBis <> ""
        End Get
    End Property

    ''' <summary>Der Partner nennt eine andere Zahl.</summary>
    Public ReadOnly Property IstKorrektur As Boolean
        Get
            Return Not IstZustimmung AndAlso KorrekturMenge.HasValue
        End Get
    End Property

End Class
