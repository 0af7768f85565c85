' Stand-in for the CAD host's start, not the real host. Usage: CadHost.exe <plug-in.dll> [drawing]
' Loads the plug-in in an AppDomain of its own (the host has no managed entry assembly), opens the
' drawing (else a new, empty one), creates the IExtensionApplication class and calls Initialize,
' then runs the commands typed on standard input by their CommandMethod names, prints what model
' space holds after each, and calls Terminate at the end of input.
Imports System.Reflection
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices

Module Runner

  Sub Main(ByVal args() As String)
    If args.Length = 0 Then Console.WriteLine("Aufruf: CadHost.exe <Plug-in.dll> [Zeichnung]") : Return
    Dim domain As AppDomain = AppDomain.CreateDomain("Plug-in")
    domain.SetData("args", args)
    domain.DoCallBack(AddressOf Run)
  End Sub

  Private Sub Run()
    Dim args() As String = CType(AppDomain.CurrentDomain.GetData("args"), String())
    Application.DocumentManager.Open(If(args.Length > 1, args(1), ""), False)
    Dim types() As Type = Assembly.LoadFrom(args(0)).GetTypes
    Dim app As IExtensionApplication = CType(Activator.CreateInstance(types.First(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t))), IExtensionApplication)
    app.Initialize()
    Dim commands As Dictionary(Of String, MethodInfo) = (From t In types, m In t.GetMethods(), a In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                                                         Select m, n = CType(a, CommandMethodAttribute).GlobalName).ToDictionary(Function(c) c.n.ToUpperInvariant, Function(c) c.m)
    Do
      Console.Write(vbLf & "Befehl: ")
      Dim line As String = Console.ReadLine()
      If line Is Nothing Then Exit Do
      If line.Trim = "" Then Continue Do
      Dim method As MethodInfo = Nothing
      If Not commands.TryGetValue(line.Trim.ToUpperInvariant, method) Then
        Console.WriteLine("Unbekannter Befehl """ & line.Trim & """.")
        Continue Do
      End If
      Try
        method.Invoke(Nothing, Nothing)
      Catch ex As TargetInvocationException
        Console.WriteLine(vbLf & "Fehler: " & ex.InnerException.Message)
      End Try
      Dim entities = Application.DocumentManager.MdiActiveDocument.Database.ModelSpace.Entities.Where(Function(e) Not e.IsErased)
      Console.WriteLine(vbLf & "Modellbereich: " & String.Join(", ", entities.GroupBy(Function(e) e.DxfName).Select(Function(g) g.Count & " " & g.Key)))
    Loop
    app.Terminate()
  End Sub

End Module
