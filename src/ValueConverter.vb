' Converts configuration strings to and from the program's enums and flags, checks field input by
' variable type, and handles a few file and path tasks. String lookups upper- or lower-case the
' input and fall back to a default when nothing matches. CheckType uses CheckNumeric and
' CheckVtDate to pick helper checks and returns a message code, or an empty string when the value
' passes. ComparePath relies on GetFileFromPath to name the file it copies.
Imports System.IO

Public Class ValueConverter
  'Ipanel-Positionen
  Public Shared Function GetIPPositionFromString(ByVal APosition As String) As IPPosition
    ' The texts are distinct, so at most one If matches; anything else, such as IPCENTER, stays
    ' ipNone.
    Dim Result As IPPosition = IPPosition.ipNone
    If APosition.ToUpper = "IPLEFT" Then
      Result = IPPosition.ipLeft
    End If
    If APosition.ToUpper = "IPRIGHT" Then
      Result = IPPosition.ipRight
    End If
    If APosition.ToUpper = "IPRIGHTL" Then
      Result = IPPosition.ipRightL
    End If
    If APosition.ToUpper = "IPTOP" Then
      Result = IPPosition.ipTop
    End If
    If APosition.ToUpper = "IPBOTTOM" Then
      Result = IPPosition.ipBottom
    End If

    Return Result
  End Function

  ''' <summary>
  ''' Unlike StrToBool, unrecognised text such as yes or an empty string gives True; only 0 and
  ''' false, in any case, give False.
  ''' </summary>
  Public Shared Function StrToBoolean(ByVal aValue As String) As Boolean
    StrToBoolean = True
    Select Case aValue.ToLower
      Case "0"
        StrToBoolean = False
      Case "1"
        StrToBoolean = True
      Case "true"
        StrToBoolean = True
      Case "false"
        StrToBoolean = False
    End Select
  End Function

  Public Shared Function BooleanToInt(ByVal AValue As Boolean) As Integer
    BooleanToInt = 0
    If AValue = True Then BooleanToInt = 1
    If AValue = False Then BooleanToInt = 0
  End Function

  ''' <summary>
  ''' INT and INTEGER give vtInteger, NUMERIC and FLOAT give vtNumeric, BLOB and TEXT give vtBlob;
  ''' unknown text gives vtString.
  ''' </summary>
  Public Shared Function StrToVarType(ByVal aValue As String) As VariType
    Dim retvartype As VariType = VariType.vtString
    Dim myVal As String
    myVal = aValue.ToUpper
    Select Case myVal
      Case "STRING"
        retvartype = VariType.vtString
      Case "INT"
        retvartype = VariType.vtInteger
      Case "INTEGER"
        retvartype = VariType.vtInteger
      Case "DOUBLE"
        retvartype = VariType.vtDouble
      Case "NUMERIC"
        retvartype = VariType.vtNumeric
      Case "FLOAT"
        retvartype = VariType.vtNumeric
      Case "DATE"
        retvartype = VariType.vtDate
      Case "DATETIME"
        retvartype = VariType.vtDateTime
      Case "TIME"
        retvartype = VariType.vtTime
      Case "BLOB"
        retvartype = VariType.vtBlob
      Case "IMAGE"
        retvartype = VariType.vtImage
      Case "TEXT"
        retvartype = VariType.vtBlob
      Case "BOOLEAN"
        retvartype = VariType.vtBoolean

    End Select

    Return retvartype
  End Function

  ''' <summary>
  ''' Only TRUE and 1, in any case, give True; everything else, including empty text, gives False.
  ''' </summary>
  Public Shared Function StrToBool(ByVal AValue As String) As Boolean
    Dim retBool As Boolean = False

    Dim myBool As String
    myBool = AValue.ToUpper
    Select Case myBool
      Case "TRUE"
        retBool = True
      Case "1"
        retBool = True
      Case Else

    End Select

    Return retBool
  End Function

  ''' <summary>
  ''' Unknown text falls back to Normal.
  ''' </summary>
  Public Shared Function StrToWindowStyle(ByVal AValue As String) As ProcessWindowStyle
    Dim ws As ProcessWindowStyle = ProcessWindowStyle.Normal

    Dim str As String
    str = AValue.ToUpper
    Select Case str
      Case "NORMAL"
        ws = ProcessWindowStyle.Normal
      Case "MAXIMIZED"
        ws = ProcessWindowStyle.Maximized
      Case "MINIMIZED"
        ws = ProcessWindowStyle.Minimized
      Case "HIDDEN"
        ws = ProcessWindowStyle.Hidden
      Case Else

    End Select

    Return ws

  End Function
  ''' <summary>
  ''' AValue is ByRef because a valid numeric value with a mask is reformatted in place; for vtTime
  ''' the time check runs last and its result replaces the date check's.
  ''' </summary>
  Public Shared Function CheckType(ByVal AVarType As VariType, ByRef AValue As String, Optional AMask As String = "", Optional APflicht As Boolean = False) As String
    Dim retChk As String = ""

    If CheckNumeric(AVarType) = True Then
      If Len(Trim(AValue)) = 0 Then
        ' Empty numeric input yields MSG0040 unless the mask is exactly one space.
        If Not AMask = " " Then
          retChk = "MSG0040" ' Format
        End If
      Else
        retChk = DaltetecHelper.CheckNumericValid(AValue)
        ' The helper's result is text read by CBool; True clears it, so only failures leave a
        ' code.
        If CBool(retChk) = True Then
          retChk = ""
          If AMask.Length > 0 Then
            AValue = DaltetecHelper.StrNumFmt(AValue, AMask)
          End If
        Else
          retChk = "MSG0014"
        End If
      End If
    End If

    If CheckVtDate(AVarType) = True Then
      ' The length is compared as a number: under five characters, e.g. 12.3, is an error only
      ' when APflicht is True.
      If Trim(AValue.Length) < 5.0 Then
        retChk = "MSG0014" ' Format
        If APflicht = False Then
          retChk = ""
        End If
      Else
        If DaltetecHelper.CheckDateValid(AValue, Date.MinValue) = False Then
          retChk = "MSG0014" ' Format
        End If
      End If
    End If
    If AVarType = VariType.vtTime Then
      ' Any non-empty text from CheckTimeValid becomes MSG0014.
      retChk = DaltetecHelper.CheckTimeValid(AValue, AMask)
      If retChk.Length > 0 Then
        retChk = "MSG0014" ' Format
      End If
    End If

    Return retChk
  End Function

  Public Shared Function CheckNumeric(ByVal AVarType As VariType) As Boolean
    Dim retChkNum As Boolean = False

    If AVarType = VariType.vtInteger Or AVarType = VariType.vtNumeric Or AVarType = VariType.vtDouble Then
      retChkNum = True
    End If


    Return retChkNum
  End Function

  ''' <summary>
  ''' vtTime counts here too, so CheckType runs both the date and the time checks for it.
  ''' </summary>
  Public Shared Function CheckVtDate(ByVal AVarType As VariType) As Boolean
    Dim retChkDate As Boolean = False

    If AVarType = VariType.vtDate Or
      AVarType = VariType.vtDateTime Or
      AVarType = VariType.vtTime Then
      retChkDate = True
    End If

    Return retChkDate
  End Function
  Public Shared Function MsgTypetoStr(ByVal AValue As MsgType) As String
    ' mtWarning gives MTWARNUNG, and any value not listed gives MTDEFAULT.
    Dim MsgTypeStr As String = "MTDEFAULT"
    Select Case AValue
      Case MsgType.mtDefault
        MsgTypeStr = "MTDEFAULT"
      Case MsgType.mtInfo
        MsgTypeStr = "MTINFO"
      Case MsgType.mtNachricht
        MsgTypeStr = "MTNACHRICHT"
      Case MsgType.mtError
        MsgTypeStr = "MTERROR"
      Case MsgType.mtWarning
        MsgTypeStr = "MTWARNUNG"
    End Select
    Return MsgTypeStr
  End Function
  Public Shared Function CheckTypeToStr(ByVal AValue As CheckTyp) As String
    Dim CheckTypeStr As String = "CTNONE"
    Select Case AValue
      Case CheckTyp.ctNone
        CheckTypeStr = "CTNONE"
      Case CheckTyp.ctCheck
        CheckTypeStr = "CTCHECK"
      Case CheckTyp.ctStrong
        CheckTypeStr = "CTSTRONG"
    End Select
    Return CheckTypeStr
  End Function
  Public Shared Function StrToCheckType(ByVal AValue As String) As CheckTyp
    ' Inverse of CheckTypeToStr; unknown text gives ctNone.
    Dim retType As CheckTyp = CheckTyp.ctNone

    Dim str As String
    str = AValue.ToUpper
    Select Case str
      Case "CTNONE"
        retType = CheckTyp.ctNone
      Case "CTCHECK"
        retType = CheckTyp.ctCheck
      Case "CTSTRONG"
        retType = CheckTyp.ctStrong
      Case Else

    End Select

    Return retType
  End Function

  ''' <summary>
  ''' True when the folder already exists or was created, False only when creation throws.
  ''' </summary>
  Public Shared Function CreateDirectory(ByRef APath As String) As Boolean
    Dim RetCreate As Boolean = True
    If Not Directory.Exists(APath) Then
      Try
        Directory.CreateDirectory(APath)
      Catch ex As Exception
        RetCreate = False
      End Try
    End If

    Return RetCreate
  End Function

  ''' <summary>
  ''' Returns the parent folder's full path, e.g. C:\a\b.txt gives C:\a; on any failure, such as a
  ''' root with no parent, returns empty.
  ''' </summary>
  Public Shared Function GetAbsolutePath(ByRef AValue As String) As String
    Dim D_info As DirectoryInfo = Nothing
    Dim RetPath As String = ""
    Try
      D_info = Directory.GetParent(AValue)
      RetPath = D_info.FullName
    Catch ex As Exception

    End Try
    Return RetPath
  End Function

  Public Shared Function GetFileFromPath(ByRef AValue As String) As String
    Dim RetFileName As String = ""

    ' Mid is one-based, so i + 2 starts just after the backslash (or the platform's separator) at
    ' index i: C:\a\b.txt has it at 4 and yields b.txt. Setting i to 0 ends the loop; with no
    ' separator after the first character the result is empty.
    For i = AValue.Length - 1 To 1 Step -1
      If CStr(AValue(i)) = "\" Or AValue(i) = Path.DirectorySeparatorChar Then
        RetFileName = Mid(AValue, i + 2, AValue.Length - i)
        i = 0
      End If
    Next i

    Return RetFileName
  End Function

  Public Shared Function CheckFile(ByRef AFileName As String) As Boolean
    Dim fe As New FileInfo(AFileName)
    Return fe.Exists
  End Function

  ''' <summary>
  ''' True when AFile's folder equals ASrcpath's parent, ignoring case; otherwise, with ACopyByFalse
  ''' set, copies the file into ASrcpath, replacing an existing copy.
  ''' </summary>
  Public Shared Function ComparePath(ByRef ASrcpath As String, AFile As String, Optional ACopyByFalse As Boolean = False) As Boolean
    Dim RetBool As Boolean = True

    Dim D_info As DirectoryInfo = Nothing
    Dim fe As New FileInfo(AFile)
    Dim Dpath As String = ""
    Dim Fname As String

    Dim FPath As String

    Try
      ' If the parent cannot be found, Dpath stays empty and the folders cannot match.
      D_info = Directory.GetParent(ASrcpath)
      Dpath = D_info.FullName

    Catch ex As Exception

    End Try

    FPath = fe.DirectoryName

    If Not FPath.ToUpper = Dpath.ToUpper Then
      RetBool = False
    End If

    FPath = fe.DirectoryName & "\"

    If RetBool = False And ACopyByFalse = True Then
      Fname = GetFileFromPath(fe.FullName)
      Try
        ' ASrcpath is joined with no separator, so it needs a trailing backslash: C:\dst\ plus
        ' b.txt gives C:\dst\b.txt, and its parent above is C:\dst.
        Dim FC_in As New FileInfo(ASrcpath & Fname)
        If FC_in.Exists Then
          FC_in.Delete()
        End If
        fe.CopyTo(ASrcpath & Fname)

      Catch ex As Exception
        ' A failed delete or copy shows its message in a box and returns False.
        RetBool = False
        MsgBox(ex.Message)
      End Try
    End If

    Return RetBool
  End Function

End Class
