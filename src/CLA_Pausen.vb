''' <summary>
''' Keeps the breaks of one day. CLA_Pause holds a single break: start, end, duration in minutes, a
''' default duration, an automatic flag and an id. CLA_Pausen stores these in a 1-based Collection
''' that Clear refills with five empty slots. SetPause fills a slot either by number or by matching
''' start time. GetPaId, GetPause and GetPauseSpan read one slot, and the three sum functions add
''' minutes over all slots, split by the automatic flag.
''' </summary>
Public Class CLA_Pause

    ''' <summary>
    ''' Anfang and Ende are Object, so Nothing can mark a slot without a start; the span
    ''' calculations only subtract the times when Anfang is set.
    ''' </summary>
    Public Anfang As Object
    Public Ende As Object
    Public Dauer As Long
    Public DauerDef As Long
    Public Auto As Boolean
    Public BreakId As Integer

    Sub New()
        Anfang = Nothing
        Ende = Nothing
        Dauer = 0
        DauerDef = 0
        Auto = False
        BreakId = 0
    End Sub

End Class

Public Class CLA_Pausen

    Private CL_Pausen As New Collection
    Private Pausen(5, 1) As DateTime
    Private PausenId(5) As Integer
    Private PausenAuto(5) As Integer
    Private PausenDauer(5) As Integer

    ''' <summary>
    ''' Returns five right after New or Clear, and grows when SetPause appends an entry.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = CL_Pausen.Count
        End Get
    End Property

    Public Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' Empties the collection before adding, so repeated calls leave exactly five fresh slots.
    ''' </summary>
    Public Sub Clear()
        CL_Pausen.Clear()
        For Ix As Integer = 1 To 5
            Dim myCla As New CLA_Pause
            CL_Pausen.Add(myCla)
        Next
    End Sub

    Public Sub SetPause(APaNr As Integer, APaId As Integer, APAnf As Date, APEnd As Date, ADauer As Integer, APAuto As Integer)

        Dim myCla As CLA_Pause = Nothing
        Dim myCl As CLA_Pause = Nothing

        ' A non-zero number selects the slot directly (1-based). Zero searches for a slot whose
        ' start equals APAnf; the loop does not stop at a match, so the last matching slot wins.
        If APaNr Then

            myCla = CL_Pausen(APaNr)

        Else

            For Ix As Integer = 1 To CL_Pausen.Count
                myCl = CL_Pausen(Ix)
                If myCl.Anfang = APAnf Then
                    myCla = myCl
                End If
            Next

        End If

        ' With no match, a new break is appended after the existing slots, raising Count.
        If myCla Is Nothing Then
            myCla = New CLA_Pause
            CL_Pausen.Add(myCla)
        End If

        myCla.Anfang = APAnf
        myCla.Ende = APEnd
        ' A zero or negative duration keeps the slot's earlier Dauer instead of clearing it.
        If ADauer > 0 Then
            myCla.Dauer = ADauer
        End If

        If myCla.Anfang IsNot Nothing Then
            ' When end equals start, the end is derived from the duration. For example, start
            ' 12:00, end 12:00 and Dauer 30 give end 12:30.
            If myCla.Ende = myCla.Anfang And myCla.Dauer > 0 Then
                myCla.Ende = myCla.Anfang.AddMinutes(myCla.Dauer)
            End If
        End If

        myCla.DauerDef = 0
        myCla.BreakId = APaId
        ' Any non-zero APAuto converts to True.
        myCla.Auto = APAuto

    End Sub

    ''' <summary>
    ''' Returns 0 when the number exceeds Count.
    ''' </summary>
    Public Function GetPaId(ByRef APaNr As Integer) As Integer
        GetPaId = 0
        If CL_Pausen.Count >= APaNr Then
            Dim myCla As CLA_Pause
            myCla = CL_Pausen(APaNr)
            GetPaId = myCla.BreakId
        End If
    End Function

    ''' <summary>
    ''' Leaves the ByRef arguments unchanged when the number exceeds Count.
    ''' </summary>
    Public Sub GetPause(ByRef APaNr As Integer, ByRef APAnf As DateTime, ByRef APEnd As DateTime, ByRef AAutoPause As Boolean)
        If CL_Pausen.Count >= APaNr Then
            Dim myCla As CLA_Pause
            myCla = CL_Pausen(APaNr)
            APAnf = myCla.Anfang
            APEnd = myCla.Ende
            AAutoPause = myCla.Auto
        End If
    End Sub

    ''' <summary>
    ''' Prefers the stored Dauer. Only when it is 0 and a start is set are the minutes taken from
    ''' end minus start, e.g. 12:00 to 12:45 gives 45. A slot with neither start nor duration gives
    ''' 0.
    ''' </summary>
    Public Function GetPauseSpan(ByRef APaNr As Integer) As Double
        GetPauseSpan = 0.0
        If CL_Pausen.Count >= APaNr Then
            Dim myCla As CLA_Pause
            Dim mySpan As TimeSpan
            myCla = CL_Pausen(APaNr)
            GetPauseSpan = myCla.Dauer
            If GetPauseSpan = 0 Then
                If myCla.Anfang IsNot Nothing Then
                    mySpan = myCla.Ende - myCla.Anfang           ' IstSpan
                    GetPauseSpan = mySpan.TotalMinutes
                End If
            End If
        End If
    End Function

    Public Function GetPausenSpan() As Double
        GetPausenSpan = 0.0
        Dim myCla As CLA_Pause
        Dim myDauer As Double
        Dim mySpan As TimeSpan
        For Ix As Integer = 1 To CL_Pausen.Count
            myCla = CL_Pausen(Ix)
            myDauer = myCla.Dauer
            If myDauer = 0 Then
                If myCla.Anfang IsNot Nothing Then
                    mySpan = myCla.Ende - myCla.Anfang           ' IstSpan
                    myDauer = mySpan.TotalMinutes
                End If
            End If
            ' Only breaks not flagged automatic are added here, and GetPausenAutoSpan adds the
            ' others. So the two results together equal GetPausenSpanAll.
            If myCla.Auto = False Then
                GetPausenSpan = GetPausenSpan + myDauer
            End If
        Next
    End Function

    Public Function GetPausenAutoSpan() As Double
        GetPausenAutoSpan = 0.0
        Dim myCla As CLA_Pause
        Dim myDauer As Double
        Dim mySpan As TimeSpan

        For Ix As Integer = 1 To CL_Pausen.Count
            myCla = CL_Pausen(Ix)
            myDauer = myCla.Dauer
            If myDauer = 0 Then
                If myCla.Anfang IsNot Nothing Then
                    mySpan = myCla.Ende - myCla.Anfang           ' IstSpan
                    myDauer = mySpan.TotalMinutes
                End If
            End If
            If myCla.Auto = True Then
                GetPausenAutoSpan = GetPausenAutoSpan + myDauer
            End If
        Next

    End Function

    Public Function GetPausenSpanAll() As Double
        GetPausenSpanAll = 0.0
        Dim myCla As CLA_Pause
        Dim myDauer As Double
        Dim mySpan As TimeSpan
        For Ix As Integer = 1 To CL_Pausen.Count
            myCla = CL_Pausen(Ix)
            myDauer = myCla.Dauer
            If myDauer = 0 Then
                If myCla.Anfang IsNot Nothing Then
                    mySpan = myCla.Ende - myCla.Anfang           ' IstSpan
                    myDauer = mySpan.TotalMinutes
                End If
            End If
            GetPausenSpanAll = GetPausenSpanAll + myDauer
        Next
    End Function
End Class
