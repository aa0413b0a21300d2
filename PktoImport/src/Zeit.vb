Imports System.Globalization

''' <summary>
'''   Wanduhrzeiten als Sekunden seit dem 1.1.1970 Mitternacht (Ortszeit).
''' </summary>
Public Module Zeit

    ''' <summary>
    ''' The Kind is Unspecified and subtraction ignores Kind. Local wall-clock times are
    ''' therefore counted as they read, and the values differ from Unix seconds by the UTC
    ''' offset.
    ''' </summary>
    Private ReadOnly Startschuss As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Unspecified)


    ''' <summary>Die Sekunden ab dem Startschuss.</summary>
    Public Function JetztWanduhr() As Long
        ' Floored to whole seconds. Around a daylight-saving switch, local wall-clock time
        ' jumps or repeats, and so do these values.
        Return CLng(Math.Floor((Date.Now - Startschuss).TotalSeconds))
    End Function


    ''' <summary>Verwandelt eine Wanduhr-Sekundenzahl in einen Zeitstempel (Ortszeit).</summary>
    Public Function AlsDatum(sekunden As Decimal) As Date
        Return Startschuss.AddSeconds(CDbl(sekunden))
    End Function


    ''' <summary>Verwandelt einen Zeitstempel (Ortszeit) in eine Sekundenzahl ab dem Startschuss.</summary>
    Public Function AlsWanduhr(zeitpunkt As Date) As Long
        ' Math.Floor rounds toward negative, so half a second before the start gives -1.
        Return CLng(Math.Floor((zeitpunkt - Startschuss).TotalSeconds))
    End Function


    ''' <summary>
    '''   Der Beginn des Tages nach dem Stichtag (Format yyyy-MM-dd) als
    '''   Wanduhrzeit; Nichts, wenn sich der Stichtag nicht lesen laesst.
    ''' </summary>
    Public Function StichtagGrenze(stichtag As String) As Decimal?
        Dim tag As Date
        ' The whole stichtag lies before the boundary. For example, 1970-01-01 yields 86400.
        ' Only the exact format is accepted, so a one-digit month fails. Nothing is read as
        ' empty and gives Nothing.
        If Date.TryParseExact((If(stichtag, "")).Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, tag) Then Return AlsWanduhr(tag.AddDays(1))
        Return Nothing
    End Function


    ''' <summary>
    '''   Ob eine Wanduhrzeit vor der Grenze des Stichtags liegt; ohne lesbare
    '''   Grenze gilt alles.
    ''' </summary>
    Public Function BisStichtag(zeit As Decimal, stichtag As String) As Boolean
        Dim grenze As Decimal? = StichtagGrenze(stichtag)
        ' An unreadable stichtag lets every time through.
        Return Not grenze.HasValue OrElse zeit < grenze.Value
    End Function


    ''' <summary>
    '''   Ob eine Wanduhrzeit vor der Uebertragsgrenze liegt; ohne lesbare
    '''   Grenze nie.
    ''' </summary>
    Public Function ImUebertrag(zeit As Decimal, uebertragBis As String) As Boolean
        Dim grenze As Decimal? = StichtagGrenze(uebertragBis)
        ' An unreadable boundary, unlike in BisStichtag, excludes every time.
        Return grenze.HasValue AndAlso zeit < grenze.Value
    End Function

End Module
