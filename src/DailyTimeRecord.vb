''' <summary>
''' Holds the values of one day as public fields. These include the date, Kommt and Geht stamps each
''' with a Round counterpart, type codes with their Bez texts, pause and time totals, and LA with
''' LABez. Several Tag and Stunde pairs and origin marks complete the record.
''' </summary>
Public Class DailyTimeRecord
    Public DateTS As Date
    ''' <summary>
    ''' Date fields set to Nothing take the default DateTime value, 01/01/0001 00:00, not a null.
    ''' </summary>
    Public Kommt As DateTime
    Public KommtRound As DateTime
    Public Geht As DateTime
    Public GehtRound As DateTime
    Public Kst As String
    Public Zeitart As String
    Public ZeitartBez As String
    Public ZeitartTyp As String
    Public AbwZeitart As String
    Public AbwZeitartBez As String
    Public TagTyp As String
    Public TagTypBez As String
    Public ZM As String
    Public AbwZMod As String
    Public PauseGes As Double
    Public AbwPause As Double
    Public TagZeitIst As Double
    Public TagZeitSoll As Double
    Public ZeitIst As Double
    Public ZeitIstSum As Double
    Public ZeitAbw As Double
    Public ZeitDiff As Double
    Public Bem As String
    Public LA As String
    Public LABez As String
    Public GlTag As Double
    Public GlStunde As Double
    Public GlVorgang As String
    Public VHTag As Double
    Public VHStunde As Double
    Public UETag As Double
    Public UEStunde As Double
    Public MATag As Double
    Public MAStunde As Double
    Public Herkunft As String
    Public AE As String
    Public IstZeitRel As Integer
    Public Rounddiff As Double

    ''' <summary>
    ''' New never assigns Kst, so it stays Nothing until Clear sets it to empty text.
    ''' </summary>
    Sub New()
        DateTS = Nothing
        Kommt = Nothing
        KommtRound = Nothing
        Geht = Nothing
        GehtRound = Nothing
        Zeitart = ""
        ZeitartBez = ""
        ZeitartTyp = ""
        AbwZeitart = ""
        AbwZeitartBez = ""
        TagTyp = ""
        TagTypBez = ""
        ZM = ""
        AbwZMod = ""
        PauseGes = 0.0
        AbwPause = 0.0
        TagZeitIst = 0.0
        TagZeitSoll = 0
        ZeitIst = 0.0
        ZeitIstSum = 0.0
        ZeitAbw = 0.0
        ZeitDiff = 0.0
        Bem = ""
        LA = ""
        LABez = ""
        GlTag = 0.0
        GlStunde = 0.0
        GlVorgang = ""
        VHTag = 0.0
        VHStunde = 0.0
        UETag = 0.0
        UEStunde = 0.0
        MATag = 0.0
        MAStunde = 0.0
        Herkunft = ""
        AE = ""
        ' IstZeitRel starts at 1 in both New and Clear, while every other number starts at 0.
        IstZeitRel = 1
        Rounddiff = 0.0
    End Sub

    ''' <summary>
    ''' Resets every field, Kst included, to the same values New gives.
    ''' </summary>
    Sub Clear()
        DateTS = Nothing
        Kommt = Nothing
        KommtRound = Nothing
        Geht = Nothing
        GehtRound = Nothing
        Kst = ""
        Zeitart = ""
        ZeitartBez = ""
        ZeitartTyp = ""
        AbwZeitart = ""
        AbwZeitartBez = ""
        TagTyp = ""
        TagTypBez = ""
        ZM = ""
        AbwZMod = ""
        PauseGes = 0.0
        AbwPause = 0.0
        TagZeitIst = 0.0
        TagZeitSoll = 0.0
        ZeitIst = 0.0
        ZeitIstSum = 0.0
        ZeitAbw = 0.0
        ZeitDiff = 0.0
        Bem = ""
        LA = ""
        LABez = ""
        GlTag = 0.0
        GlStunde = 0.0
        VHTag = 0.0
        VHStunde = 0.0
        UETag = 0.0
        UEStunde = 0.0
        MATag = 0.0
        MAStunde = 0.0
        GlVorgang = ""
        Herkunft = ""
        AE = ""
        IstZeitRel = 1
        Rounddiff = 0.0
    End Sub

End Class
