''' <summary>
''' Stores named values as a list of Vars entries, each pairing a field name with a value and the
''' uppercased runtime type name captured when the entry is created. CollectionVars keeps these
''' entries in insertion order and compares keys case-insensitively by uppercasing both sides, so
''' "Kunde" and "KUNDE" address one entry. Put either overwrites the first matching entry's value or
''' appends a new one. The getters look entries up by key, by position or by value, and a miss
''' returns an empty string, Nothing or 0 depending on the method.
''' </summary>
Public Class Vars
    Public FieldName As String ' Name des Feldes
    Public Value As Object ' Variablenwert
    Public DataType As String ' Datentyp des Wertes

    Public Sub New(ByVal AFieldname As String, ByVal AValue As Object)
        FieldName = AFieldname
        If AValue IsNot Nothing Then
            Value = AValue
            ' DataType is the full type name uppercased, e.g. an Integer gives "SYSTEM.INT32"; for
            ' a Nothing value both Value and DataType stay Nothing.
            DataType = AValue.GetType.ToString.ToUpper
        End If
    End Sub
End Class

Public Class CollectionVars
    ''' <summary>
    ''' Items are typed Object, but the lookups cast each item to Vars, so only Vars instances may
    ''' be added.
    ''' </summary>
    Public CLVars As Collection(Of Object) ' Liste aller Parameter
    Public Name As String = ""
    '---------------------------------------------------------------------------------------------------------------------------------
    Public Property Countx
        Get
            ' The property has no declared type and so returns Object; the setter discards any
            ' assigned value.
            Countx = CLVars.Count
        End Get
        Set
        End Set
    End Property
    '----------------------------------------------------------------------------------------------------------------
    Public Sub New(Optional ByVal AName As String = "")
        CLVars = New Collection(Of Object)
        Name = AName
    End Sub
    '----------------------------------------------------------------------------------------------------------------
    Public Sub Clear()
        CLVars.Clear()
    End Sub
    '----------------------------------------------------------------------------------------------------------------
    Public Sub Put(ByVal AValue As Object, ByVal AKey As String)
        Dim i As Integer, newv As Boolean = True, x As Vars
        ' Only the first case-insensitive match is replaced, and its DataType keeps the type from
        ' creation, so putting a String over an Integer leaves "SYSTEM.INT32".
        For i = 0 To CLVars.Count - 1 ' Item mit neuem Value ersetzen
            x = CLVars(i)
            If x.FieldName.ToUpper = AKey.ToUpper Then
                CLVars(i).Value = AValue
                newv = False
                Exit For
            End If
        Next
        ' With no match the key is appended at the end, which keeps insertion order for the
        ' positional getters.
        If newv = True Then CLVars.Add(New Vars(AKey, AValue))
    End Sub
    '----------------------------------------------------------------------------------------------------------------
    Public Sub Del(ByVal AKey As String)
        Dim I As Integer, m_idx As Integer, found As Boolean = False
        Dim x As Vars = Nothing
        ' Any exception during the search or removal is swallowed, so Del never reports failure;
        ' only the first match is removed.
        Try
            For I = 0 To CLVars.Count - 1 ' Item loeschen
                x = CLVars(I)
                If x.FieldName.ToUpper = AKey.ToUpper Then
                    m_idx = I
                    found = True
                    Exit For
                End If
                x = Nothing
            Next
            If found Then
                CLVars.RemoveAt(m_idx)
                x = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetItemKey(ByVal AIndex As Integer) As String
        Dim ret As String = ""
        Dim x As Vars = Nothing
        ' Only the upper bound is checked: with three items, index 3 returns an empty string,
        ' while a negative index goes on to the indexer.
        If AIndex <= CLVars.Count - 1 Then
            x = CLVars(AIndex)
            ret = x.FieldName
        End If
        Return ret
    End Function

    Public Function GetItemVal(ByVal AIndex As Integer) As Object
        Dim ret As Object = ""
        Dim x As Vars = Nothing
        If AIndex <= CLVars.Count - 1 Then
            x = CLVars(AIndex)
            ret = x.Value
        End If
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function FindItembyKey(ByVal AKey As String) As Integer
        ' A missing key also yields 0, the same result as a match at the first position.
        Dim ANr As Integer = 0
        Dim i As Integer
        Dim x As Vars = Nothing
        For i = 0 To CLVars.Count - 1 ' Uebergebenes Objekt suchen
            x = CLVars(i)
            If x.FieldName.ToUpper = AKey.ToUpper Then
                ANr = i
                Exit For
            End If
        Next
        Return ANr
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetValue(ByVal AKey As String) As Object
        ' Unlike GetObject, a missing or Nothing key yields an empty string rather than Nothing.
        Dim ret As Object = ""
        Dim i As Integer
        Dim x As Vars = Nothing
        If AKey Is Nothing Then Return ret
        For i = 0 To CLVars.Count - 1 ' Uebergebenes Objekt suchen
            x = CLVars(i)
            If x.FieldName.ToUpper = AKey.ToUpper Then
                ret = x.Value
                Exit For
            End If
        Next
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetObject(ByVal AKey As String) As Object
        ' Nothing when no key matches, which lets callers tell a missing entry from one holding an
        ' empty string.
        Dim ret As Object = Nothing
        Dim i As Integer
        Dim x As Vars = Nothing
        For i = 0 To CLVars.Count - 1 ' Uebergebenes Objekt suchen
            x = CLVars(i)
            If x.FieldName.ToUpper = AKey.ToUpper Then
                ret = x.Value
                Exit For
            End If
        Next
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetObject(ByVal AItem As Integer) As Object
        Dim ret As Object = Nothing
        Dim x As Vars = Nothing
        If AItem <= CLVars.Count - 1 Then
            x = CLVars(AItem)
            ret = x.Value
        End If
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetKey(ByVal AValue As Object) As String
        Dim ret As String = ""
        Dim i As Integer
        Dim x As Vars = Nothing
        For i = 0 To CLVars.Count - 1 ' Uebergebenes Objekt suchen
            x = CLVars(i)
            ' Uses the late-bound = operator, so matching follows VB value comparison rules; the
            ' first equal value wins and no match gives an empty string.
            If x.Value = AValue Then
                ret = x.FieldName
                Exit For
            End If
        Next
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetVars(ByVal AKey As String) As Vars
        Dim ret As Vars = Nothing
        Dim i As Integer
        Dim x As Vars = Nothing
        For i = 0 To CLVars.Count - 1 ' Uebergebenes Objekt suchen
            x = CLVars(i)
            If x.FieldName.ToUpper = AKey.ToUpper Then
                ' Returns the stored entry itself, so changes made through it change the
                ' collection's content.
                ret = x
                Exit For
            End If
        Next
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
    Public Function GetVars(ByVal AItem As Integer) As Vars
        Dim ret As Vars = Nothing
        If AItem <= CLVars.Count - 1 Then
            ' A position past the end yields Nothing; only the upper bound is checked.
            ret = CLVars(AItem)
        End If
        Return ret
    End Function
    '----------------------------------------------------------------------------------------------------------------
End Class
