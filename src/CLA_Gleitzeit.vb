''' <summary>
''' Holds one set of flextime account values as public fields set by callers: a type, two number
''' keys, min and max limits, reduction, threshold, hour amounts and a function code.
''' </summary>
Public Class CLA_Gleitzeit
    Public GlKontoTyp As String
    Public Stg As String
    Public GlMinMaxNr As String
    Public GlStdGehNr As String
    Public GlMin As Double
    Public GlMax As Double
    Public GlRed As Double
    Public GlStdGeh As Double
    Public GlSchwell As Double
    Public GlStdVM As Double
    Public GlFunktion As String

    Sub New()
        GlKontoTyp = ""
        Stg = "T"
        GlMinMaxNr = ""
        GlStdGehNr = ""
        GlMin = 0.0
        GlMax = 0.0
        GlRed = 0.0
        GlStdGeh = 0.0
        GlSchwell = 0.0
        GlStdVM = 0.0
        GlFunktion = ""
    End Sub

    ''' <summary>
    ''' Resets every field except Stg, so a value set there survives Clear. Only New sets Stg to
    ''' "T".
    ''' </summary>
    Sub Clear()
        GlKontoTyp = ""
        GlMinMaxNr = ""
        GlStdGehNr = ""
        GlMin = 0.0
        GlMax = 0.0
        GlRed = 0.0
        GlStdGeh = 0.0
        GlSchwell = 0.0
        GlStdVM = 0.0
        GlFunktion = ""
    End Sub


End Class
