''' <summary>
''' Three data holders with public fields and no logic, and no member links one type to another.
''' PayrollRecord and WorkTimeRule start every field at an empty string or zero.
''' </summary>
Public Class PayrollRecord
    Public Jahr As String
    Public PerioId As Integer
    Public PersNr As Integer
    Public SequenceNumber As Integer
    Public Lohnart As String
    Public LohnartBez As String
    Public Betrag As Double
    Public Betrag2 As Double
    Public Min As Integer
    Public RoundDiff As Double
    Public Einheit As String
    Public ManualFlag As String
    Public Sort As String

    Public Sub New()
        Jahr = ""
        PerioId = 0
        PersNr = 0
        SequenceNumber = 0
        Lohnart = ""
        LohnartBez = ""
        Betrag = 0.0
        Betrag2 = 0.0
        Min = 0
        RoundDiff = 0.0
        Einheit = ""
        ManualFlag = ""
        Sort = ""

    End Sub

    ''' <summary>
    ''' Clear resets the same fields to the same values as the constructor, so a record can be
    ''' reused instead of reallocated. A field added to the class must be reset in both places.
    ''' </summary>
    Public Sub Clear()
        Jahr = ""
        PerioId = 0
        PersNr = 0
        SequenceNumber = 0
        Lohnart = ""
        LohnartBez = ""
        Min = 0
        Betrag = 0.0
        Betrag2 = 0.0
        RoundDiff = 0.0
        Einheit = ""
        ManualFlag = ""
        Sort = ""
    End Sub
End Class

''' <summary>
''' This class has no constructor, so its String fields start as Nothing rather than "", and Datum
''' holds the default Date value until it is assigned.
''' </summary>
Public Class CLA_Feiertag
    Public Datum As Date
    Public Number As String
    Public TextId As String
    Public Description As String

    Public BundKz As String
    Public ExternalId As String
    Public RecordId As Integer
End Class

Public Class WorkTimeRule
    Public Number As String
    Public Description As String
    Public Diff_K As Integer
    Public Diff_G As Integer
    Public TMinPrz As Double

    Public Sub New()
        Number = ""
        Description = ""
        Diff_K = 0
        Diff_G = 0
        TMinPrz = 0.0
    End Sub
End Class
