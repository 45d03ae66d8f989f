''' <summary>
''' Maps configuration and mask parameter names to the identifiers used elsewhere, passing most
''' names through unchanged and rewriting a few listed ones.
''' </summary>
Public Class ParamMapper
  ''' <summary>
  ''' Matching ignores case; only JOB_T951_KG is rewritten, to T951, and any other value comes back
  ''' exactly as given.
  ''' </summary>
  Public Shared Function GetParam_Config(ByRef AParam As String) As String
    'AParam=Param des Cfg
    'Returncode= Prog-ID (Menue)

    Dim ret As String = AParam
    Select Case AParam.ToUpper

      Case "JOB_T951_KG"

        ret = "T951"
    End Select

    Return ret
  End Function

  Public Shared Function GetParam_Masks(ByRef AParam As String) As String
    Dim ret = AParam

    ' Starts from the first four characters, so an unlisted name such as T999_X yields T999; names
    ' beginning with MASK in any case, and the listed names, come back whole.
    ret = Mid(AParam, 1, 4)
    If ret.ToUpper = "MASK" Then
      ret = AParam
    End If
    Select Case AParam.ToUpper

      Case "T910_DG1K011"
        ret = AParam

      Case "T910_DG1K156_MONAT"
        ret = AParam

      Case "T921_DG1K008"
        ret = AParam

      Case "T945_MANUELL"
        ret = AParam

      Case "TVW_ADMINGL"
        ret = AParam
      Case "TVW_ADMINKTO"
        ret = AParam

      Case "T946_MANUELL"
        ret = AParam
      Case "T946_URLAUBSKONTO-ADMIN"
        ' Apart from T940_DG1K150 below, this is the only listed name that is changed.
        ret = "T946_ADMIN"

      Case "TVW_ADMINUL"
        ret = AParam

      Case "T940_DG1K150"
        ' Mid of this literal yields T910, so this name maps to T910.
        ret = Mid("T910_Personalliste", 1, 4)

      Case "T940_DG1K156_JAHR"
        ret = AParam

      Case "T942_DG1K156_JAHR"
        ret = AParam

      Case "T951_MANUELL"
        ret = AParam
      Case "T951_MANUELLTAGID"
        ret = AParam
      Case "T951_MANUELLKG"
        ret = AParam

      Case "TA40_COPY"
        ret = AParam

      Case "TA50_ZUSCHLAG"
        ret = AParam
      Case "TA50_AGF"
        ret = AParam

      Case "DG1T005_ZA"
        ret = AParam
      Case "DG1T005_UHRZEIT"
        ret = AParam

      Case "TA60_DG1T602"
        ret = AParam

      Case "JOB_T951_T940"
        ret = AParam

      Case "JOB_T951_UE"
        ret = AParam

      Case "JOB_T951_KG"
        ret = AParam
    End Select

    Return ret
  End Function

End Class
