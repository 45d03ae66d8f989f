''' <summary>
''' Holds one shift definition. It has two start and end time pairs as text, a tolerance, five break
''' parameters each paired with an auto value, target and normal time, and two rounding values.
''' NrComb joins Nr and TagesGruppe into one text.
''' </summary>
Public Class ShiftDefinition
    Public Nr As String
    Public TagesGruppe As String
    Public Schicht As Integer
    Public Bez As String
    Public BuArt As String
    Public StartTime1 As String
    Public EndTime1 As String
    Public StartTime2 As String
    Public EndTime2 As String
    Public Toleranz As Long
    Public BreakParameter1 As Long
    Public PA1_Auto As Long
    Public BreakParameter2 As Long
    Public PA2_Auto As Long
    Public BreakParameter3 As Long
    Public PA3_Auto As Long
    Public BreakParameter4 As Long
    Public PA4_Auto As Long
    Public BreakParameter5 As Long
    Public PA5_Auto As Long
    Public SollZeit As Long
    Public NormalZeit As Long
    Public RoundingValue1 As Long
    Public RoundingValue2 As Long

    Public Sub New()
        Nr = ""
        TagesGruppe = ""
        Schicht = 0
        Bez = ""
        BuArt = ""
        StartTime1 = ""
        EndTime1 = ""
        StartTime2 = ""
        EndTime2 = ""
        Toleranz = 0
        BreakParameter1 = 0
        PA1_Auto = 0
        BreakParameter2 = 0
        PA2_Auto = 0
        BreakParameter3 = 0
        PA3_Auto = 0
        BreakParameter4 = 0
        PA4_Auto = 0
        BreakParameter5 = 0
        PA5_Auto = 0
        SollZeit = 0
        NormalZeit = 0
        RoundingValue1 = 0
        RoundingValue2 = 0
    End Sub

    Public ReadOnly Property NrComb() As String
        Get
            ' For example, Nr "F1" and TagesGruppe "A" give "F1,A". An empty TagesGruppe still
            ' leaves the trailing comma.
            NrComb = Nr & "," & TagesGruppe
        End Get
    End Property
End Class
