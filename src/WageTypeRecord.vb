''' <summary>
''' Holds one Lohnart definition with text, account, unit, sort key, and a Funktion with five text
''' parameters. It also carries an amount, a Datev code, Verrechnung and Vorzeichen integers, and
''' Sollzeit.
''' </summary>
Public Class WageTypeRecord
    Public Lohnart As String
    Public Bez As String
    Public LAKonto As String
    Public Einheit As String
    Public Sort As String
    Public Funktion As String
    Public Par1 As String
    Public Par2 As String
    Public Par3 As String
    Public Par4 As String
    Public Par5 As String
    Public Betrag As Double
    Public Datev As String
    Public Verrechnung As Integer
    Public Vorzeichen As Integer
    Public Sollzeit As Double

    ''' <summary>
    ''' Clear sets exactly the values New sets, so a cleared record matches a new one.
    ''' </summary>
    Public Sub Clear()
        Lohnart = ""
        Bez = ""
        LAKonto = ""
        Einheit = ""
        Sort = ""
        Funktion = ""
        Par1 = ""
        Par2 = ""
        Par3 = ""
        Par4 = ""
        Par5 = ""
        Betrag = 0.0
        Datev = ""
        Verrechnung = 0
        Vorzeichen = 0
        Sollzeit = 0.0
    End Sub

    Sub New()
        Lohnart = ""
        Bez = ""
        LAKonto = ""
        Einheit = ""
        Sort = ""
        Funktion = ""
        Par1 = ""
        Par2 = ""
        Par3 = ""
        Par4 = ""
        Par5 = ""
        Betrag = 0.0
        Datev = ""
        Verrechnung = 0
        Vorzeichen = 0
        Sollzeit = 0.0
    End Sub
End Class
