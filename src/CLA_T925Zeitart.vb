''' <summary>
''' Holds the settings of one time type as public fields initialised in New. These cover number,
''' group, rounding, label, colour and wage type codes, plus display flags and five function codes,
''' each with a parameter. Rounding limits and several time-relevance and distribution integers
''' complete the set.
''' </summary>
Public Class CLA_T925Zeitart
    Public Nr As String
    Public Gruppe As String
    Public RoundGrp As String
    Public RoundVal As Integer
    Public Bez As String
    Public Farbe As String
    Public Lohnart As String
    Public LAZuschl As String
    Public Kategorie As String
    Public GLRel As Boolean
    Public Anzeige As Boolean
    Public AnzeigeBasKal As Boolean
    Public KurzKn As String
    Public Typ As String
    Public Art As String
    ''' <summary>
    ''' Each FktN code is paired with the FktNPar value that follows it, for five pairs in all.
    ''' </summary>
    Public Fkt1 As Integer
    Public Fkt1Par As Integer
    Public Fkt2 As Integer
    Public Fkt2Par As Integer
    Public Fkt3 As Integer
    Public Fkt3Par As Integer
    Public Fkt4 As Integer
    Public Fkt4Par As Integer
    Public Fkt5 As Integer
    Public Fkt5Par As Integer
    Public RundK As Double
    Public RundG As Double
    Public SollZeit As Integer
    Public NormalZeit As Integer
    Public IstZeitRel As Integer
    Public RegelAz As Integer
    Public Arbeitstag As Double
    Public FAVerteilung As Integer

    Public Sub New()
        Nr = ""
        Gruppe = ""
        RoundGrp = ""
        RoundVal = 0
        Bez = ""
        ' The colour defaults to the hex text "#FFFFFF", which is white.
        Farbe = "#FFFFFF"
        Lohnart = ""
        LAZuschl = ""
        Kategorie = ""
        GLRel = False
        Anzeige = False
        AnzeigeBasKal = False
        KurzKn = ""
        Typ = ""
        Art = ""
        Fkt1 = 0
        Fkt1Par = 0
        Fkt2 = 0
        Fkt2Par = 0
        Fkt3 = 0
        Fkt3Par = 0
        Fkt4 = 0
        Fkt4Par = 0
        Fkt5 = 0
        Fkt5Par = 0
        RundK = 0.0
        RundG = 0.0
        SollZeit = 0
        NormalZeit = 0
        IstZeitRel = 0
        RegelAz = 0
        ' Arbeitstag starts at 1.0 and FAVerteilung at 1, unlike the other numeric fields, which
        ' start at 0.
        Arbeitstag = 1.0
        FAVerteilung = 1
    End Sub

End Class
