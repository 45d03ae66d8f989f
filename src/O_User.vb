''' <summary>
''' Holds one user's fields as public members assigned by callers. The constructor empties each
''' string and zeroes the numbers, while Datum, typed Object, starts as Nothing until a value is
''' set.
''' </summary>
Public Class O_User
    Public UserId As String
    Public Name As String
    Public Vorname As String
    Public BenGruppe As String
    Public BenRecht As Integer
    Public PW As String
    Public Zuordnung As String
    Public SprachKn As String
    Public Datum As Object
    Public PWAge As Integer
    Public PersNr As Long
    Public Mail As String
    Public Signatur As String
    Public Sub New()
        UserId = ""
        Name = ""
        Vorname = ""
        BenGruppe = ""
        BenRecht = 0
        PW = ""
        Zuordnung = ""
        SprachKn = ""
        Datum = Nothing
        PWAge = 0
        PersNr = 0
        Mail = ""
        Signatur = ""
    End Sub
End Class
