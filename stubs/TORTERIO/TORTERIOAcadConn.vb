' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn, which cannot be had here: the link
' to the CAD host (command line, documents, LISP commands, model space and block inserts).
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

  Public Class TORTERIOAcConn
    Public Shared ReadOnly Property AcadDocCOLL As DocumentCollection
      Get
        Return Application.DocumentManager
      End Get
    End Property

    Public Shared ReadOnly Property AcadDocument_Current As Document
      Get
        Return AcadDocCOLL.MdiActiveDocument
      End Get
    End Property

    ''' <summary>Writes Text to the current document's command line, then a line end and a fresh prompt as asked.</summary>
    Public Shared Sub AcSendMessage(ByVal Text As String, ByVal NewLine As Boolean, ByVal CommandPrompt As Boolean, ByVal Flush As Boolean)
      AcadDocument_Current.Editor.WriteMessage(Text & If(NewLine, vbLf, ""))
      If CommandPrompt Then AcSendCommandPrompt()
      If Flush Then Console.Out.Flush()
    End Sub

    Public Shared Sub AcSendCommandPrompt()
      AcadDocument_Current.Editor.WriteMessage(vbLf & "Befehl: ")
    End Sub
  End Class

  Public Class TORTERIOAcadLisp2
    ''' <summary>Evaluates (command "name" "arg" ...) by running that host command in the current
    ''' document; returns nil (Nothing), or ErrorResult for any other expression.</summary>
    Public Shared Function LispEval(ByVal Expression As String, ByVal ErrorResult As String) As Object
      Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Expression.Trim, "^\(command((?:\s+""[^""]*"")+)\s*\)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
      If Not m.Success Then Return ErrorResult
      Dim args() As Object = (From a As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(m.Groups(1).Value, """([^""]*)""") Select CObj(a.Groups(1).Value)).ToArray
      TORTERIOAcConn.AcadDocument_Current.Editor.Command(args)
      Return Nothing
    End Function
  End Class

  Public Class TORTERIOAcTools
    Public Shared Function getModelSpace(ByVal TrAct As Transaction, ByVal Db As Database, ByVal Mode As OpenMode) As BlockTableRecord
      Return CType(TrAct.GetObject(Db.CurrentSpaceId, Mode), BlockTableRecord)
    End Function

    Public Shared Function getObjectByObjectID(ByVal TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As DBObject
      Return TrAct.GetObject(ObjID, Mode)
    End Function

    ''' <summary>Inserts DwgFile as a block (named BlockName, else after the file) into Space and
    ''' returns the reference's id; on failure an invalid id, with a message when ShowErrors.</summary>
    Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal AcadDoc As Document, ByVal Space As BlockTableRecord, ByVal DwgFile As String, ByVal InsPoint As Point3d,
                                          ByVal BlockName As String, ByVal Scale As Double, ByVal Rotation As Double, ByVal ShowErrors As Boolean, ByVal MsgType As TORTERIOMessaging.MsgTypes) As ObjectId
      Try
        If BlockName Is Nothing Then BlockName = IO.Path.GetFileNameWithoutExtension(DwgFile)
        Using source As New Database(False, True)
          source.ReadDwgFile(DwgFile)
          Return Space.AppendEntity(New BlockReference(InsPoint, AcadDoc.Database.Insert(BlockName, source, False), Scale, Rotation))
        End Using
      Catch ex As Exception
        If ShowErrors Then TORTERIOMessaging.MessageAdd("Fehler beim Einfügen von '" & DwgFile & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", ex, MsgType, False, Nothing)
        Return ObjectId.Null
      End Try
    End Function
  End Class

End Namespace
