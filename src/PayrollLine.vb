''' <summary>
''' Holds one line with Periode, TagId, PersNr, Lohnart with its Bez text, Kst, a Min amount, and
''' Name and Vorname.
''' </summary>
Public Class PayrollLine
    Public Periode As String
    Public TagId As Date
    Public PersNr As Int64
    Public Lohnart As String
    Public LohnartBez As String
    Public Kst As String
    Public Min As Double
    Public Name As String
    Public Vorname As String

    ''' <summary>
    ''' New leaves Periode as Nothing and TagId at the default date, whereas Clear sets Periode to
    ''' empty text.
    ''' </summary>
    Sub New()
        PersNr = 0
        Lohnart = ""
        LohnartBez = ""
        Kst = ""
        Min = 0.0
        Name = ""
        Vorname = ""
    End Sub

    Sub Clear()
        Periode = ""
        TagId = Nothing
        PersNr = 0
        Lohnart = ""
        LohnartBez = ""
        Kst = ""
        Min = 0.0
        Name = ""
        Vorname = ""
    End Sub
End Class
