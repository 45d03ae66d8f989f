''' <summary>
''' Holds one record's fields as public members that callers read and assign directly, with no
''' validation or formatting. The constructor sets every string to an empty string, so fields can be
''' compared or concatenated without Nothing checks, and MDefaultCred starts as True.
''' </summary>
Public Class O_Company
    Public Nr As String
    Public NR_Extern As String
    Public Name1 As String
    Public Name2 As String
    Public LandKn As String
    Public Plz As String
    Public Ort As String
    Public Strasse As String
    Public Tel As String
    Public Fax As String
    Public PF As String
    Public Mail As String
    Public Web As String
    Public Sprachkn As String
    Public Datev1 As String
    Public Datev2 As String
    Public GlobPar As String
    Public MBenutzer As String
    Public MPW As String
    Public MHost As String
    Public MPort As String
    Public MDefaultCred As Boolean
    Public Sub New()
        Nr = ""
        NR_Extern = ""
        Name1 = ""
        Name2 = ""
        LandKn = ""
        Plz = ""
        Ort = ""
        Strasse = ""
        Tel = ""
        Fax = ""
        PF = ""
        Mail = ""
        Web = ""
        Sprachkn = ""
        Datev1 = ""
        Datev2 = ""
        GlobPar = ""
        MBenutzer = ""
        MPW = ""
        MHost = ""
        MPort = ""
        MDefaultCred = True
    End Sub
End Class
