' Stand-in for the CAD host's application, editor and COM API (namespaces Bricscad.*, BricscadApp),
' not the real host. The command line is this process's standard input and output; the only host
' command it knows is DXFIN. Zoom and regeneration draw nothing.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

  Public NotInheritable Class Application
    Private Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"EXPERT", 0S}, {"INSUNITS", 0S}, {"USERS5", ""}}
    Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    Public Shared ReadOnly Property Version As New Version(1, 0)
    Public Shared Function GetSystemVariable(ByVal name As String) As Object
      Return SystemVariables(name)
    End Function
    Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
      SystemVariables(name) = value
    End Sub
  End Class

  Public Class DocumentCollection
    Private ReadOnly Docs As New List(Of Document)
    Public ReadOnly Property MdiActiveDocument As Document
      Get
        Return Docs.LastOrDefault
      End Get
    End Property
    ''' <summary>Opens a drawing file as the current document; an empty name opens a new, empty drawing.</summary>
    Public Function Open(ByVal fileName As String, ByVal forReadOnly As Boolean) As Document
      Dim doc As New Document(fileName)
      If fileName <> "" Then doc.Database.ReadDwgFile(fileName)
      Docs.Add(doc)
      Return doc
    End Function
    Friend Sub Close(ByVal doc As Document)
      Docs.Remove(doc)
    End Sub
  End Class

  Public Class Document
    Implements IDisposable
    Public ReadOnly Property Name As String
    Public ReadOnly Property Database As New Database(True, False)
    Public ReadOnly Property TransactionManager As New TransactionManager
    Public ReadOnly Property Editor As EditorInput.Editor
    Public ReadOnly Property AcadDocument As Object
    Friend Sub New(ByVal name As String)
      Me.Name = name
      Editor = New EditorInput.Editor(Me)
      AcadDocument = New BricscadApp.AcadDocument(Database)
    End Sub
    Public ReadOnly Property IsActive As Boolean
      Get
        Return Application.DocumentManager.MdiActiveDocument Is Me
      End Get
    End Property
    Public Function LockDocument() As DocumentLock
      Return New DocumentLock
    End Function
    Public Sub CloseAndDiscard()
      Application.DocumentManager.Close(Me)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class DocumentLock
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace

Namespace Bricscad.EditorInput

  Public Enum PromptStatus
    OK
    Cancel
  End Enum

  Public Class PromptStringOptions
    Public ReadOnly Property Message As String
    Public Property AllowSpaces As Boolean
    Public Sub New(ByVal message As String)
      Me.Message = message
    End Sub
  End Class

  Public Class PromptResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property StringResult As String
    Friend Sub New(ByVal status As PromptStatus, ByVal stringResult As String)
      Me.Status = status
      Me.StringResult = stringResult
    End Sub
  End Class

  Public Class Editor
    Private ReadOnly Doc As ApplicationServices.Document
    Friend Sub New(ByVal doc As ApplicationServices.Document)
      Me.Doc = doc
    End Sub
    Public Sub WriteMessage(ByVal message As String)
      Console.Write(message)
    End Sub
    ''' <summary>Reads a line of the command line; end of input is a cancel. Without AllowSpaces a space ends the input.</summary>
    Public Function GetString(ByVal options As PromptStringOptions) As PromptResult
      WriteMessage(options.Message)
      Dim line As String = Console.In.ReadLine()
      If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
      If Not options.AllowSpaces Then line = line.Split(" "c)(0)
      Return New PromptResult(PromptStatus.OK, line)
    End Function
    ''' <summary>Runs a host command with its arguments in this document.</summary>
    Public Sub Command(ParamArray parameter() As Object)
      Select Case CStr(parameter(0)).TrimStart("_"c, "."c).ToUpperInvariant
        Case "DXFIN" : Doc.Database.ImportDxf(CStr(parameter(1)))
        Case Else : Throw New InvalidOperationException("Unbekannter Befehl: " & CStr(parameter(0)))
      End Select
    End Sub
  End Class

End Namespace

Namespace BricscadApp

  Public Enum AcRegenType
    acAllViewports
  End Enum

  Public Class AcadApplication
    Public Sub ZoomExtents()
    End Sub
  End Class

  Public Interface IAcadDocument
    ReadOnly Property Application As AcadApplication
    Sub Regen(ByVal WhichViewports As AcRegenType)
  End Interface

  ''' <summary>The COM document of a drawing; Import reads a DXF file into its model space.</summary>
  Public Class AcadDocument
    Implements IAcadDocument
    Private ReadOnly Db As Database
    Public Sub New(ByVal db As Database)
      Me.Db = db
    End Sub
    Public ReadOnly Property Application As New AcadApplication Implements IAcadDocument.Application
    Public Sub Regen(ByVal WhichViewports As AcRegenType) Implements IAcadDocument.Regen
    End Sub
    ''' <summary>Insertion point and scale are not applied: the plug-in imports at the origin with scale 1.</summary>
    Public Function Import(ByVal FileName As String, ByVal InsertionPoint As Object, ByVal ScaleFactor As Double) As Object
      Db.ImportDxf(FileName)
      Return Nothing
    End Function
  End Class

End Namespace
