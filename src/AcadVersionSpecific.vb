Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices

Module AcadVersionSpecific

  ''' <summary>
  ''' ProgID used to reach the LISP ActiveX application object.
  ''' </summary>
  Public Const LispActiveXName As String = "VL.Application.16"

  ''' <summary>
  ''' Opens a drawing file as a new document of the collection; it becomes the current one.
  ''' </summary>
  Public Function openAcadDocument(ByVal DocColl As DocumentCollection, ByVal FileName As String, ByVal OpenReadOnly As Boolean) As Document
    Return DocColl.Open(FileName, OpenReadOnly)
  End Function

  ''' <summary>
  ''' Closes the document, saving it first unless Discard; with IgnoreErrors a failure is swallowed.
  ''' </summary>
  Public Sub closeAcadDocument(ByVal DocColl As DocumentCollection, ByVal Doc As Document, ByVal Discard As Boolean, ByVal IgnoreErrors As Boolean)
    Try
      If Not Discard Then Doc.Database.SaveAs(Doc.Name, DwgVersion.Current)
      Doc.CloseAndDiscard()
    Catch ex As Exception
      If Not IgnoreErrors Then Throw
    End Try
  End Sub

  ''' <summary>
  ''' The document's COM object (used late-bound); Nothing when it can't be reached, with a message box when ShowErrors.
  ''' </summary>
  Public Function getAcadDocCOM(ByVal Doc As Document, ByVal ShowErrors As Boolean) As Object
    Try
      Return Doc.AcadDocument
    Catch ex As Exception
      If ShowErrors Then MsgBox(ex.Message, MsgBoxStyle.Critical, "getAcadDocCOM")
      Return Nothing
    End Try
  End Function

End Module
