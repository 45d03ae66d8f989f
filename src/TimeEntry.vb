''' <summary>
''' Holds one booking for a PersNr and Datum, with Lohnart, Id, Tag and Stunde amounts, BuArt,
''' Vorgang, KzMan and Bem.
''' </summary>
Public Class TimeEntry
    Public PersNr As String
    Public Datum As DateTime
    Public Lohnart As String
    Public Id As Integer
    Public Tag As Double
    Public Stunde As Double
    Public BuArt As String
    Public Vorgang As String
    Public KzMan As String
    Public Bem As String

    ''' <summary>
    ''' Also resets Datum to the default date; New leaves Datum at that default without assigning
    ''' it.
    ''' </summary>
    Sub Clear()
        PersNr = ""
        Datum = Nothing
        Lohnart = ""
        Id = 0
        Tag = 0.0
        Stunde = 0.0
        BuArt = ""
        Vorgang = ""
        KzMan = ""
        Bem = ""
    End Sub

    Sub New()
        PersNr = ""
        Lohnart = ""
        Id = 0
        Tag = 0.0
        Stunde = 0.0
        BuArt = ""
        Vorgang = ""
        KzMan = ""
        Bem = ""
    End Sub
End Class
