Imports TORTERIO.CalsaTro
Imports TORTERIO.CalsaTro.DkmToolsLoad
Imports TORTERIO.TORTERIOTools

''' <summary>Missing files, folders and templates, and the order in which the template is looked for.</summary>
Public Class EdgeCaseTests

  <Fact> Public Sub ReduceToEntities_MissingFileOrNoEntities_GiveEmptyAndMessage()
    Run(Sub()
          Dim before As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
          ' A missing file and a file without entities both give "" and one message each. The
          ' stub's MessagesLastID is the message count, so it rises by exactly 2.
          Assert.Equal("", DkmTools.reduceToEntities(IO.Path.Combine(Dir, "fehlt.dxf"), True))
          Dim file As String = IO.Path.Combine(Dir, "leer.dxf")
          IO.File.WriteAllText(file, "  0" & vbCrLf & "EOF" & vbCrLf)
          Assert.Equal("", DkmTools.reduceToEntities(file, True))
          Assert.Equal(before + 2, TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All))
          ' No output file is written when there are no entities to keep.
          Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "leer.EntOnly.dxf")))
        End Sub)
  End Sub

  <Fact> Public Sub TemplateFile_SavedPathWins_ThenPlugInFolder_ThenParent()
    Run(Sub()
          Dim appPath As String = IO.Path.GetDirectoryName(GetType(DkmTools).Assembly.Location)
          Dim inPlugIn As String = IO.Path.Combine(appPath, Settings.DkmIN_TemplateFileName_NameExt)
          Dim inParent As String = IO.Path.GetFullPath(IO.Path.Combine(appPath, "..", Settings.DkmIN_TemplateFileName_NameExt))
          Try
            IO.File.Copy(Dxf("Vorlage.dwg", "POINT"), inPlugIn)
            IO.File.Copy(inPlugIn, inParent)
            Settings.DkmIN_TemplateFileName_FullNameExt = IO.Path.Combine(Dir, "Vorlage.dwg")
            ' A saved path to an existing file is used as it stands.
            Assert.Equal(IO.Path.Combine(Dir, "Vorlage.dwg"), DkmToolsCommands.TemplateFile)
            Settings.DkmIN_TemplateFileName_FullNameExt = ""
            ' With the saved path empty, the copy in the plug-in folder is found and written back
            ' into the setting.
            Assert.Equal(inPlugIn, DkmToolsCommands.TemplateFile)
            Assert.Equal(inPlugIn, Settings.DkmIN_TemplateFileName_FullNameExt)
            IO.File.Delete(inPlugIn)
            ' Once that copy is deleted, the parent folder is searched next; GetFullPath is needed
            ' because the found path may still contain "..".
            Assert.Equal(inParent, IO.Path.GetFullPath(DkmToolsCommands.TemplateFile))
            Assert.Equal(inParent, IO.Path.GetFullPath(Settings.DkmIN_TemplateFileName_FullNameExt))
          Finally
            ' File.Delete does not throw for a missing file, so cleanup works whichever step
            ' failed.
            IO.File.Delete(inPlugIn)
            IO.File.Delete(inParent)
          End Try
        End Sub)
  End Sub

  <Fact> Public Sub DkmIN_WithoutTemplateOrDxf_ImportsNothing()
    Run(Sub()
          pIsRegistered = True
          Settings.DkmIN_TemplateFileName_FullNameExt = ""
          Dxf("a.dxf", "LINE")
          ' Without a template the command reports so and stops before asking for files.
          DkmToolsCommands.TORTERIO_DkmIN()
          Assert.Contains("Keine Vorlage-DWG", Out.ToString)
          CommandTests.Licensed()
          ' With a template but no file names given, it reports that no DXF files were given and
          ' still imports nothing.
          DkmToolsCommands.TORTERIO_DkmIN()
          Assert.Contains("Keine DXF-Dateien angegeben", Out.ToString)
          Assert.Empty(Drawing())
        End Sub)
  End Sub

  <Fact> Public Sub InsertDkms_MissingFolder_ReportsAndImportsNothing()
    Run(Sub()
          Dxf("a.dxf", "LINE")
          ' A folder that does not exist is typed, which is reported, and the a.dxf beside it is
          ' not imported.
          Console.SetIn(New IO.StringReader(IO.Path.Combine(Dir, "fehlt") & vbLf))
          DkmTools.insertDkms(True)
          Assert.Contains("Kein (gültiges) Verzeichnis angegeben", Out.ToString)
          Assert.Empty(Drawing())
        End Sub)
  End Sub

End Class
