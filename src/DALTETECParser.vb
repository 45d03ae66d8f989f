Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Text
' COMPILE time class generator and dynamic code executer

Public Class DALTETECParser
  ''' <summary>
  ''' Nothing until a compile fails.
  ''' </summary>
  Public ReadOnly Property CompilerErrors() As CompilerErrorCollection
    Get
      'Gets the errors found during compilation
      Return CErrors
    End Get
  End Property

  Private CErrors As CompilerErrorCollection
  Private CParams As New CompilerParameters()
  Private sb_FrameWork As New StringBuilder("")

  Public Sub New()
    CParams = New CompilerParameters()
    sb_FrameWork = New StringBuilder("")
  End Sub

  Public Sub Close()
    ' After Close, CompilerErrors returns Nothing.
    CErrors = Nothing
    sb_FrameWork = Nothing

    MyBase.Finalize()
  End Sub

  ' this function evaluate and run any VB Code
  Public Function Eval(ByVal AVBCode As String, ByRef AErrors As String) As Object
    Dim CodeProvider As New VBCodeProvider()
    Dim CResults As CompilerResults
    Dim CResultsAssembly As [Assembly]
    Dim EmptyInstance As Object = Nothing
    Dim EvalObjectType As Type
    Dim EvaluateMethod As MethodInfo
    Dim ResultOfEvalute As Object = Nothing
    Dim TempError As CompilerError
    Dim TempErrorEnumerator As IEnumerator

    ' An empty AErrors means success; on any failure Eval returns Nothing.
    AErrors = ""

    Try
      CParams.ReferencedAssemblies.Add("system.dll")
      CParams.ReferencedAssemblies.Add("system.xml.dll")
      CParams.ReferencedAssemblies.Add("system.data.dll")
      CParams.CompilerOptions = "/t:library"
      CParams.GenerateInMemory = True

      ' // Add Some import Statement to have them writed in the Source Code
      sb_FrameWork.Append("Imports System" & vbCrLf)
      sb_FrameWork.Append("Imports System.Xml" & vbCrLf)
      sb_FrameWork.Append("Imports System.Data" & vbCrLf)
      sb_FrameWork.Append("Imports Microsoft.VisualBasic" & vbCrLf)
      sb_FrameWork.Append("Namespace dValuate" & vbCrLf)

      ' // Put a generic code wrapper around the code to execute
      sb_FrameWork.Append("Class EvalRunTime " & vbCrLf)
      sb_FrameWork.Append("Public Function EvaluateIt() As Object " & vbCrLf)
      sb_FrameWork.Append(AVBCode + vbCrLf)
      sb_FrameWork.Append("End Function " & vbCrLf)
      sb_FrameWork.Append("End Class " & vbCrLf)
      sb_FrameWork.Append("End Namespace" & vbCrLf)
      Try
        CResults = CodeProvider.CompileAssemblyFromSource(CParams, sb_FrameWork.ToString)
        ' // Check any Compilation Errors and Return the Result
        If CResults.Errors.Count <> 0 Then
          CErrors = CResults.Errors
          ' // concat all errors found in a string
          TempErrorEnumerator = CResults.Errors.GetEnumerator
          While TempErrorEnumerator.MoveNext
            TempError = DirectCast(TempErrorEnumerator.Current, CompilerError)
            AErrors = AErrors + "Line number " + TempError.Line.ToString()
            ' // separator between the line number and the text error
            AErrors = AErrors + ", Error Number: " + TempError.ErrorNumber
            ' // separator between error number and error text
            AErrors = AErrors + ", '" + TempError.ErrorText + "'"
            ' //  new line
            AErrors = AErrors + vbCr
          End While
        Else

          'Successful Compile
          CResultsAssembly = CResults.CompiledAssembly
          ' // Create an instance the  EvalRunTime class
          EmptyInstance = CResultsAssembly.CreateInstance("dValuate.EvalRunTime")
          ' // Get the Assembly Type and Get the
          EvalObjectType = EmptyInstance.GetType()
          EvaluateMethod = EvalObjectType.GetMethod("EvaluateIt")
          ' An exception inside the evaluated code is caught below; AErrors then carries the
          ' invocation's message, not the inner one.
          ResultOfEvalute = EvaluateMethod.Invoke(EmptyInstance, Nothing)
        End If
      Catch ex As System.Exception
        'Failed Compile - Provider Error
        AErrors = ex.Message
      End Try

    Catch ex As Exception
      'Failed Compile - Compiler Parameters
      AErrors = ex.Message
    End Try

    CodeProvider.Dispose()
    CodeProvider = Nothing

    ' Each instance evaluates once. With CParams and sb_FrameWork cleared, a further Eval fails on
    ' its first use of CParams. It then only returns Nothing, with the exception message in
    ' AErrors.
    CParams = Nothing
    sb_FrameWork = Nothing

    CResultsAssembly = Nothing
    CResults = Nothing
    Return ResultOfEvalute
  End Function

End Class
