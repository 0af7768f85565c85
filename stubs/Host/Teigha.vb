' Stand-in for the CAD host's .NET database API (namespaces Teigha.*), not the real host.
' A plain stand-in that lets the plug-in run: a drawing is its model space, a list of entities
' read from and written as DXF text (an ENTITIES section), also under a .dwg name.
' Transactions are only counted while open; locks, undo and the base point of Wblock do nothing here.

Imports Teigha.Geometry

Namespace Teigha.Runtime

  Public Interface IExtensionApplication
    Sub Initialize()
    Sub Terminate()
  End Interface

  <Flags()> Public Enum CommandFlags
    UsePickSet = 1
    Redraw = 2
    Session = 4
    NoPaperSpace = 8
    NoBlockEditor = 16
  End Enum

  <AttributeUsage(AttributeTargets.Method)> Public Class CommandMethodAttribute
    Inherits Attribute
    Public ReadOnly Property GlobalName As String
    ''' <summary>
    ''' The flags are dropped and only the global name is kept, unlike the real attribute, which
    ''' also exposes its flags.
    ''' </summary>
    Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
      Me.GlobalName = globalName
    End Sub
  End Class

End Namespace

Namespace Teigha.Geometry

  Public Structure Point3d
    Public ReadOnly X, Y, Z As Double
    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
      Me.X = x : Me.Y = y : Me.Z = z
    End Sub
    Public Shared ReadOnly Property Origin As Point3d
      Get
        Return New Point3d(0, 0, 0)
      End Get
    End Property
  End Structure

End Namespace

Namespace Teigha.DatabaseServices

  Public Enum OpenMode
    ForRead
    ForWrite
  End Enum

  Public Enum DuplicateRecordCloning
    Ignore
  End Enum

  Public Enum DwgVersion
    Current
  End Enum

  Public Class HostApplicationServices
    Public Shared ReadOnly Property Current As New HostApplicationServices
    ''' <summary>
    ''' A fixed text here, whereas the real property reports the name of the running host product.
    ''' </summary>
    Public ReadOnly Property Product As String = "CAD-Host-Stand-in"
  End Class

  Public Structure ObjectId
    Friend ReadOnly Obj As DBObject
    Friend Sub New(ByVal obj As DBObject)
      Me.Obj = obj
    End Sub
    Public Shared ReadOnly Property Null As ObjectId
    Public ReadOnly Property IsValid As Boolean
      Get
        Return Obj IsNot Nothing
      End Get
    End Property
    Public ReadOnly Property IsErased As Boolean
      Get
        Return IsValid AndAlso Obj.IsErased
      End Get
    End Property
  End Structure

  Public Class ObjectIdCollection
    Inherits List(Of ObjectId)
  End Class

  Public Class DBObject
    Public Property IsErased As Boolean
    Public ReadOnly Property ObjectId As ObjectId
      Get
        Return New ObjectId(Me)
      End Get
    End Property
    Public Sub [Erase](ByVal erasing As Boolean)
      IsErased = erasing
    End Sub
  End Class

  ''' <summary>An entity: its DXF type and the group lines (code, value, code, value, ...) after it.</summary>
  Public Class Entity
    Inherits DBObject
    Public ReadOnly Property DxfName As String
    Public ReadOnly Property Lines As New List(Of String)
    Public Sub New(ByVal dxfName As String, ByVal lines As IEnumerable(Of String))
      Me.DxfName = dxfName
      Me.Lines.AddRange(lines)
    End Sub
  End Class

  Public Class BlockReference
    Inherits Entity
    Public Sub New(ByVal position As Point3d, ByVal blockTableRecord As ObjectId, ByVal scale As Double, ByVal rotation As Double)
      MyBase.New("INSERT", {"  2", CType(blockTableRecord.Obj, BlockTableRecord).Name, " 10", CStr(position.X), " 20", CStr(position.Y), " 30", CStr(position.Z),
                            " 41", CStr(scale), " 42", CStr(scale), " 43", CStr(scale), " 50", CStr(rotation)})
    End Sub
  End Class

  Public Class BlockTableRecord
    Inherits DBObject
    Implements IEnumerable(Of ObjectId)
    Public ReadOnly Property Name As String
    Friend ReadOnly Entities As New List(Of Entity)
    Public Sub New(ByVal name As String)
      Me.Name = name
    End Sub
    Public Function AppendEntity(ByVal entity As Entity) As ObjectId
      Entities.Add(entity)
      Return entity.ObjectId
    End Function
    Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
      Return Entities.Select(Function(e) e.ObjectId).ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
  End Class

  Public Class Transaction
    Implements IDisposable
    Friend Manager As TransactionManager
    ''' <summary>
    ''' The mode is not used and erased objects are still returned, whereas the real GetObject opens
    ''' for read or write and by default refuses erased objects.
    ''' </summary>
    Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
      If Not id.IsValid Then Throw New ArgumentException("invalid ObjectId")
      Return id.Obj
    End Function
    ''' <summary>
    ''' Commit does nothing and Dispose rolls nothing back, because changes take effect at once; the
    ''' real Transaction undoes uncommitted changes when it is disposed.
    ''' </summary>
    Public Sub Commit()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
      If Manager IsNot Nothing Then Manager.NumberOfActiveTransactions -= 1
      Manager = Nothing
    End Sub
  End Class

  Public Class TransactionManager
    Public Property NumberOfActiveTransactions As Integer
    Public Function StartTransaction() As Transaction
      NumberOfActiveTransactions += 1
      Return New Transaction With {.Manager = Me}
    End Function
  End Class

  Public Class Database
    Implements IDisposable

    Public ReadOnly Property ModelSpace As New BlockTableRecord("*Model_Space")
    Public ReadOnly Property Blocks As New List(Of BlockTableRecord)

    ''' <summary>
    ''' Both arguments are ignored, so every database starts with an empty model space and no
    ''' blocks, even with buildDefaultDrawing True, which in the real API builds the default tables.
    ''' </summary>
    Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
    End Sub

    Public ReadOnly Property CurrentSpaceId As ObjectId
      Get
        Return ModelSpace.ObjectId
      End Get
    End Property

    Public Sub DisableUndoRecording(ByVal disable As Boolean)
    End Sub

    Public Sub ReadDwgFile(ByVal fileName As String)
      ImportDxf(fileName)
    End Sub

    ''' <summary>The host's DXF import: adds the entities of the file's ENTITIES section to model space.</summary>
    Public Sub ImportDxf(ByVal fileName As String)
      Dim l() As String = IO.File.ReadAllLines(fileName, Text.Encoding.GetEncoding(1252))
      Dim inEntities As Boolean = False
      Dim current As Entity = Nothing
      For i As Integer = 0 To l.Length - 2 Step 2
        Dim code As String = l(i).Trim, value As String = l(i + 1).Trim
        If code = "0" AndAlso value = "SECTION" Then
          inEntities = (i + 3 < l.Length AndAlso l(i + 2).Trim = "2" AndAlso l(i + 3).Trim = "ENTITIES")
          i += 2
        ElseIf Not inEntities Then
        ElseIf code = "0" AndAlso value = "ENDSEC" Then
          Exit For
        ElseIf code = "0" Then
          current = New Entity(value, {})
          ModelSpace.AppendEntity(current)
        ElseIf current IsNot Nothing Then
          current.Lines.Add(l(i)) : current.Lines.Add(l(i + 1))
        End If
      Next
    End Sub

    ''' <summary>Adds a block definition holding copies of the source drawing's model space.</summary>
    Public Function Insert(ByVal blockName As String, ByVal source As Database, ByVal preserveSourceDatabase As Boolean) As ObjectId
      Dim block As New BlockTableRecord(blockName)
      For Each e As Entity In source.ModelSpace.Entities.Where(Function(x) Not x.IsErased)
        block.AppendEntity(New Entity(e.DxfName, e.Lines))
      Next
      Blocks.Add(block)
      Return block.ObjectId
    End Function

    Public Sub Wblock(ByVal target As Database, ByVal ids As ObjectIdCollection, ByVal basePoint As Point3d, ByVal cloning As DuplicateRecordCloning)
      For Each id As ObjectId In ids
        Dim e As Entity = CType(id.Obj, Entity)
        target.ModelSpace.AppendEntity(New Entity(e.DxfName, e.Lines))
      Next
    End Sub

    ''' <summary>
    ''' The version argument is ignored.
    ''' </summary>
    Public Sub SaveAs(ByVal fileName As String, ByVal version As DwgVersion)
      Dim l As New List(Of String) From {"  0", "SECTION", "  2", "ENTITIES"}
      For Each e As Entity In ModelSpace.Entities.Where(Function(x) Not x.IsErased)
        l.Add("  0") : l.Add(e.DxfName) : l.AddRange(e.Lines)
      Next
      l.AddRange({"  0", "ENDSEC", "  0", "EOF"})
      IO.File.WriteAllText(fileName, String.Join(vbCrLf, l) & vbCrLf, Text.Encoding.GetEncoding(1252))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace
