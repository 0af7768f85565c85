Imports Teigha.Runtime
Imports Teigha.DatabaseServices

Module AcadVersionSpecific

  ''' <summary>
  ''' ProgID used to reach the LISP ActiveX application object.
  ''' </summary>
  Public Const LispActiveXName As String = "VL.Application.16"

End Module
