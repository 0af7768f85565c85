Imports System.Reflection
Imports Teigha.DatabaseServices
Imports CadApplication = Bricscad.ApplicationServices.Application

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test in an AppDomain of its own, as the host loads the plug-in: with a current drawing,
''' a temp folder, the command line captured, file dialogs answered and message boxes closed.
''' </summary>
Public Module Session

  Public Dir As String
  Public ReadOnly Out As New IO.StringWriter
  Public ReadOnly Boxes As New List(Of String)
  Private ReadOnly Answers As New Queue(Of String)
  Private Clock As Timer

  Public Sub Run(ByVal body As CrossAppDomainDelegate)
    Dim domain As AppDomain = AppDomain.CreateDomain("PlugIn", Nothing, AppDomain.CurrentDomain.SetupInformation)
    domain.SetData("body", body)
    domain.DoCallBack(AddressOf Start)
    Dim failure As String = CStr(domain.GetData("failure"))
    If failure IsNot Nothing Then Throw New Xunit.Sdk.XunitException(failure)
  End Sub

  Private Sub Start()
    Dir = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString)
    IO.Directory.CreateDirectory(Dir)
    Console.SetOut(Out)
    Clock = New Timer With {.Interval = 100, .Enabled = True}
    AddHandler Clock.Tick, AddressOf Tick
    CadApplication.DocumentManager.Open("", False)
    Try
      CType(AppDomain.CurrentDomain.GetData("body"), CrossAppDomainDelegate)()
    Catch ex As Exception
      AppDomain.CurrentDomain.SetData("failure", ex.ToString & vbLf & "Befehlszeile:" & vbLf & Out.ToString)
    Finally
      Clock.Dispose()
      IO.Directory.Delete(Dir, True)
    End Try
  End Sub

  ''' <summary>Answers the next file dialogs with these names (cancelled when none is left); message boxes are closed and their titles kept.</summary>
  Public Sub Answer(ByVal ParamArray names() As String)
    For Each n As String In names
      Answers.Enqueue(n)
    Next
  End Sub

  Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
    For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
      If f.GetType.Name = "MessageBoxForm" Then
        Boxes.Add(f.Text)
        f.Close()
      ElseIf f.GetType.Name = "DialogForm" Then
        If Answers.Count = 0 Then
          f.Close()
        Else
          Dim dialog As Object = Field(f, "owner")
          CType(Field(dialog, "fileNameComboBox"), ComboBox).Text = Answers.Dequeue
          CType(Field(dialog, "openSaveButton"), Button).PerformClick()
        End If
      End If
    Next
  End Sub

  Private Function Field(ByVal o As Object, ByVal name As String) As Object
    Dim t As Type = o.GetType
    Do Until t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance) IsNot Nothing
      t = t.BaseType
    Loop
    Return t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
  End Function

  ''' <summary>Writes a DXF file in Dir: a header, then one entity of the given type with a group 330 pair.</summary>
  Public Function Dxf(ByVal name As String, ByVal type As String) As String
    Dim file As String = IO.Path.Combine(Dir, name)
    IO.File.WriteAllText(file, String.Join(vbCrLf, {"  0", "SECTION", "  2", "HEADER", "  9", "$ACADVER", "  1", "AC1015", "  0", "ENDSEC",
                                                    "  0", "SECTION", "  2", "ENTITIES", "  0", type, "  5", "2A", "330", "1F", "  8", "DKM", "  0", "ENDSEC", "  0", "EOF"}) & vbCrLf)
    Return file
  End Function

  ''' <summary>The entity types in a drawing's model space that are not erased (the current drawing's by default).</summary>
  Public Function Drawing(Optional ByVal db As Database = Nothing) As String()
    If db Is Nothing Then db = CadApplication.DocumentManager.MdiActiveDocument.Database
    Return (From id As ObjectId In db.ModelSpace Where Not id.IsErased Select CType(New Transaction().GetObject(id, OpenMode.ForRead), Entity).DxfName).ToArray
  End Function

  Friend ReadOnly Property Settings As TORTERIO.CalsaTro.My.MySettings
    Get
      Return TORTERIO.CalsaTro.My.MySettings.Default
    End Get
  End Property

End Module
