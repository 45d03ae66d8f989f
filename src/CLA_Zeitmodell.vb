''' <summary>
''' Stores a weekly time model with one entry per weekday, numbered 1 to 7. Each day holds a model
''' code, booking type, start and end time text, target time, and five break ids. The setters and
''' getters map day 1 to array index 0, and show a message box instead of storing or reading when
''' the day is above 7. GetDateAnfang and GetDateEnd turn a date plus time text into DateTime
''' values, moving an end that lies before the start to the next day.
''' </summary>
Public Class CLA_Zeitmodell
    Private Ar_ZM(6) As String
    Private Ar_BuArt(6) As String
    Private Ar_Anf(6) As String
    Private Ar_End(6) As String
    ''' <summary>
    ''' Holds five break ids per day in one flat array. Day d occupies indices (d-1)*5 to (d-1)*5+4,
    ''' so day 7 uses 30 to 34.
    ''' </summary>
    Private Ar_Paid(35) As Integer
    Private Ar_Sollzeit(6) As Integer

    Sub New()
        Clear()
    End Sub

    Public Sub Clear()
        Dim Ix As Integer
        For Ix = 0 To 6
            Ar_ZM(Ix) = ""
            Ar_BuArt(Ix) = ""
            ' Start and end are String arrays, so these assignments store the text "0".
            Ar_Anf(Ix) = 0
            Ar_End(Ix) = 0
            Ar_Sollzeit(Ix) = 0
        Next
        For Ix = 0 To 35
            Ar_Paid(Ix) = 0
        Next
    End Sub

    Public Sub SetZM(ByRef ATag As Integer, AZM As String, ABuArt As String, AAnf As String, AEnd As String, ASollzeit As Integer)
        If ATag <= 7 Then
            Ar_ZM(ATag - 1) = AZM
            Ar_BuArt(ATag - 1) = ABuArt
            Ar_Anf(ATag - 1) = AAnf
            Ar_End(ATag - 1) = AEnd
            Ar_Sollzeit(ATag - 1) = ASollzeit
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Sub

    Public Sub SetPAID(ByRef ATag As Integer, AP1 As Integer, AP2 As Integer, AP3 As Integer, AP4 As Integer, AP5 As Integer)
        ' Example: ATag 3 gives base 10, and AP1 to AP5 land in indices 10 to 14.
        Dim myIdx As Integer = (ATag - 1) * 5
        If ATag <= 7 Then
            Ar_Paid(myIdx + 0) = AP1
            Ar_Paid(myIdx + 1) = AP2
            Ar_Paid(myIdx + 2) = AP3
            Ar_Paid(myIdx + 3) = AP4
            Ar_Paid(myIdx + 4) = AP5
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Sub

    Public Function GetPAID(ByRef ATag As Integer, ByRef APaNr As Integer) As Integer
        ' APaNr is an offset from 0 here, so APaNr 0 returns the value passed as AP1. Unlike the
        ' other getters, this one checks no day range.
        Dim myIdx As Integer = (ATag - 1) * 5
        GetPAID = Ar_Paid(myIdx + APaNr)
    End Function

    Public Function GetZM(ByRef ATag As Integer) As String
        GetZM = ""
        If ATag <= 7 Then
            GetZM = Ar_ZM(ATag - 1)
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Function

    Public Function GetBuArt(ByRef ATag As Integer) As String
        GetBuArt = ""
        If ATag <= 7 Then
            GetBuArt = Ar_BuArt(ATag - 1)
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Function

    Public Function GetZeitAnf(ByRef ATag As Integer) As String
        GetZeitAnf = ""
        If ATag <= 7 Then
            GetZeitAnf = Ar_Anf(ATag - 1)
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Function

    Public Function GetZeitEnd(ByRef ATag As Integer) As String
        GetZeitEnd = ""
        If ATag <= 7 Then
            GetZeitEnd = Ar_End(ATag - 1)
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Function

    Public Function GetSollzeit(ByRef ATag As Integer) As Integer
        GetSollzeit = 0
        If ATag <= 7 Then
            GetSollzeit = Ar_Sollzeit(ATag - 1)
        Else
            MsgBox("Der Tag " & ATag.ToString & " ist nicht gültig!")
        End If
    End Function

    ''' <summary>
    ''' Returns a String with one line per index 0 to 6, in the form "index = model", each line
    ''' ended by vbCr.
    ''' </summary>
    Public Function GetAll() As Object
        Dim Ix As Integer
        Dim myAll As String = ""

        For Ix = 0 To 6
            myAll = myAll & Ix.ToString & " = " & Ar_ZM(Ix) & vbCr
        Next

        GetAll = myAll
    End Function

    Public Function GetDateAnfang(ADate As DateTime, ATime As String) As DateTime
        Dim myString As String
        ' The date is turned into text through DaltetecHelper.GetDate using the system date and
        ' time separators. It is then joined with the time text and converted back, so the time
        ' text must be parseable by that conversion.
        myString = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)
        GetDateAnfang = CType(myString & " " & ATime, DateTime)
    End Function

    Public Function GetDateEnd(ADate As DateTime, ATimeAnf As String, ATimeEnd As String) As DateTime
        Dim myString As String
        Dim myAnf As DateTime
        myString = DaltetecHelper.GetDate(5, ADate, SysVar.G_SepDate, SysVar.G_SepTime, False)
        myAnf = CType(myString & " " & ATimeAnf, DateTime)
        GetDateEnd = CType(myString & " " & ATimeEnd, DateTime)
        ' An end earlier than the start means the span crosses midnight. With start "22:00" and
        ' end "06:00", the result is 06:00 on the following day.
        If GetDateEnd < myAnf Then
            myString = DaltetecHelper.GetDate(5, ADate.AddDays(1), SysVar.G_SepDate, SysVar.G_SepTime, False)
            GetDateEnd = CType(myString & " " & ATimeEnd, DateTime)
        End If

    End Function

End Class
