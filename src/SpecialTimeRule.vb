''' <summary>
''' Holds one rule with Nr, GueltigAb and LfdNr. It also carries wage type, account and actual time
''' marks, a duration range, a time range as text, approval and activity flags, a PersNr, and
''' creation and change values with User.
''' </summary>
Public Class SpecialTimeRule
    Public Nr As String
    Public GueltigAb As Date
    Public LfdNr As Integer
    Public Bez As String
    Public Lohnart As String
    Public KontoKn As String
    Public IstZeitKn As String
    Public Typ As String
    Public DauerVon As Double
    Public DauerBis As Double
    Public ZeitVon As String
    Public ZeitBis As String
    Public Genehmigung As Boolean
    Public UlKonto As Integer
    Public Aktiv As Boolean
    Public PersNr As Long
    ''' <summary>
    ''' Anlage and Aenderung are Object, so Nothing can stand for no value.
    ''' </summary>
    Public Anlage As Object
    Public Aenderung As Object
    Public User As String

    Public Sub New()
        Nr = ""
        GueltigAb = Nothing
        LfdNr = 0
        Bez = ""
        Lohnart = ""
        KontoKn = ""
        IstZeitKn = ""
        Typ = ""
        DauerVon = 0.0
        DauerBis = 0.0
        ZeitVon = ""
        ZeitBis = ""
        Genehmigung = False
        UlKonto = 0
        ' Aktiv starts True in both New and Clear, so a fresh or cleared rule counts as active.
        Aktiv = True
        PersNr = 0
        Anlage = Nothing
        Aenderung = Nothing
        User = ""
    End Sub

    Public Sub Clear()
        Nr = ""
        GueltigAb = Nothing
        Bez = ""
        LfdNr = 0
        Lohnart = ""
        KontoKn = ""
        IstZeitKn = ""
        Typ = ""
        DauerVon = 0.0
        DauerBis = 0.0
        ZeitVon = ""
        ZeitBis = ""
        Genehmigung = False
        UlKonto = 0
        Aktiv = True
        PersNr = 0
        Anlage = Nothing
        Aenderung = Nothing
        User = ""
    End Sub

End Class
