Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.CalsaTro
Imports TORTERIO.CalsaTro.DkmToolsLoad

''' <summary>Each command and entry point of the plug-in, run as the host loads it.</summary>
Public Class CommandTests

  ''' <summary>Licensed, with the template Vorlage.dwg (one POINT) set and Dir as the last import folder.</summary>
  Friend Shared Sub Licensed()
    ' Sets the registration flag directly because the stub licence check always returns False;
    ' without this, the import commands tested below would stop at the licence.
    pIsRegistered = True
    Settings.DkmIN_TemplateFileName_FullNameExt = Dxf("Vorlage.dwg", "POINT")
    Settings.DkmIN_ImportPathPrevious = Dir
  End Sub

  ''' <summary>
  ''' With the licence refused, Initialize must leave pIsRegistered False, print the load banner and
  ''' produce exactly one box. TORTERIO_DkmIN must then add nothing to the drawing and only add a
  ''' second box, even though a template and a.dxf exist.
  ''' </summary>
  <Fact> Public Sub Initialize_LicenceRefuses_CommandsImportNothing()
    Run(Sub()
          Call New DkmToolsInitialize().Initialize()
          Assert.False(pIsRegistered)
          Assert.Contains("Loading TORTERIO_DkmTools" & vbLf & "Copyright © TORTERIO", Out.ToString)
          Assert.Equal({"TORTERIO_DkmTools"}, Boxes)
          Settings.DkmIN_TemplateFileName_FullNameExt = Dxf("Vorlage.dwg", "POINT")
          Dxf("a.dxf", "LINE")
          DkmToolsCommands.TORTERIO_DkmIN()
          Assert.Empty(Drawing())
          Assert.Equal(2, Boxes.Count)
        End Sub)
  End Sub

  ''' <summary>
  ''' A licensed import of two sheets leaves their LINE and CIRCLE in the drawing, while the
  ''' template exists only as the block definition Vorlage.
  ''' </summary>
  <Fact> Public Sub DkmIN_ImportsSheetsAfterTemplateBlock()
    Run(Sub()
          Licensed()
          Dxf("a.dxf", "LINE")
          Dxf("b.dxf", "CIRCLE")
          Application.SetSystemVariable("USERS5", "vorher")
          Application.SetSystemVariable("EXPERT", 1)
          Answer("""a.dxf"" ""b.dxf""")
          DkmToolsCommands.TORTERIO_DkmIN()
          Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
          Assert.Equal({"LINE", "CIRCLE"}, Drawing())
          Assert.Equal("Vorlage", db.Blocks.Single.Name)
          ' Model space counts three entities while Drawing lists two; the stub's BlockTableRecord
          ' enumeration, which Count uses, includes erased entities.
          Assert.Equal(3, db.ModelSpace.Count)
          ' USERS5 and EXPERT are set beforehand and must come back unchanged, so the command has
          ' to restore any system variables it alters.
          Assert.Equal("vorher", Application.GetSystemVariable("USERS5"))
          Assert.Equal(1, CInt(Application.GetSystemVariable("EXPERT")))
          ' No reduced intermediate file may be left in the sheet folder.
          Assert.Empty(IO.Directory.GetFiles(Dir, "*.EntOnly.dxf"))
        End Sub)
  End Sub

  <Fact> Public Sub DkmIN_Purged_CopiesTemplateAndSheet_SkipsFileThatFailsToReduce()
    Run(Sub()
          Licensed()
          ' a.dxf holds only EOF and has no ENTITIES section, so its reduction fails and it is
          ' skipped, while b.dxf is still imported after the template's POINT.
          IO.File.WriteAllText(IO.Path.Combine(Dir, "a.dxf"), "  0" & vbCrLf & "EOF" & vbCrLf)
          Dxf("b.dxf", "LINE")
          Answer("""a.dxf"" ""b.dxf""")
          DkmToolsCommands.TORTERIO_DkmIN_Purged()
          Assert.Equal({"POINT", "LINE"}, Drawing())
          ' The empty name shows that the result sits in a new, unsaved document, which the stub
          ' opens for an empty file name.
          Assert.Equal("", Application.DocumentManager.MdiActiveDocument.Name)
          ' Every transaction the command starts must have been disposed by the end.
          Assert.Equal(0, Application.DocumentManager.MdiActiveDocument.TransactionManager.NumberOfActiveTransactions)
          Assert.Empty(IO.Directory.GetFiles(Dir, "*.EntOnly.dxf"))
        End Sub)
  End Sub

  <Fact> Public Sub DkmToDWG_WritesDwgBesideEachSheet()
    Run(Sub()
          Licensed()
          Dxf("a.dxf", "LINE")
          Dxf("b.dxf", "CIRCLE")
          Answer("""a.dxf"" ""b.dxf""")
          DkmToolsCommands.TORTERIO_DkmToDWG()
          ' Each sheet must yield a .dwg file of the same base name beside it, holding the
          ' template POINT followed by the sheet's own entity. The stub writes DXF text even under
          ' a .dwg name, so ReadDwgFile can read it back.
          For Each sheet As String() In {({"a", "LINE"}), ({"b", "CIRCLE"})}
            Dim db As New Database(False, True)
            db.ReadDwgFile(IO.Path.Combine(Dir, sheet(0) & ".dwg"))
            Assert.Equal({"POINT", sheet(1)}, Drawing(db))
          Next
          ' The active drawing stays empty because the sheets are only converted, not imported.
          Assert.Empty(Drawing())
        End Sub)
  End Sub

  <Fact> Public Sub SetTemplate_SavesDwg_RefusesOtherTypes()
    Run(Sub()
          Dim dwg As String = Dxf("neu.dwg", "POINT")
          Answer(dwg, Dxf("a.dxf", "LINE"))
          ' The first call takes the .dwg answer and stores it. Reload proves the value was
          ' persisted, not just kept in memory.
          DkmToolsCommands.TORTERIO_DkmIN_SetTemplate()
          Assert.Equal(dwg, Settings.DkmIN_TemplateFileName_FullNameExt)
          Settings.Reload()
          Assert.Equal(dwg, Settings.DkmIN_TemplateFileName_FullNameExt)
          ' The second call is answered with a .dxf, which is refused with a box named after the
          ' command, and the stored template stays as before.
          DkmToolsCommands.TORTERIO_DkmIN_SetTemplate()
          Assert.Equal({"TORTERIO_DkmIN_SetTemplate"}, Boxes)
          Assert.Equal(dwg, Settings.DkmIN_TemplateFileName_FullNameExt)
        End Sub)
  End Sub

  <Fact> Public Sub ReduceToEntities_KeepsEntitiesWithout330()
    Run(Sub()
          Dim file As String = IO.Path.Combine(Dir, "a.dxf")
          ' VB string literals have no escape sequences, so the text is written with \r\n and then
          ' replaced by real line ends.
          IO.File.WriteAllText(file, "  0\r\nSECTION\r\n  2\r\nHEADER\r\n  0\r\nENDSEC\r\n  0\r\nSECTION\r\n  2\r\nENTITIES\r\n  0\r\nLINE\r\n330\r\n1F\r\n  8\r\nDKM\r\n 330\r\n2B\r\n 10\r\n1.0\r\n  0\r\nENDSEC\r\n  0\r\nEOF\r\n".Replace("\r\n", vbCrLf))
          ' The reduced file is written beside the input as a.EntOnly.dxf. The HEADER section and
          ' both 330 pairs are dropped, whether the code has two or three leading spaces, while
          ' other pairs keep their original padding.
          Assert.Equal(IO.Path.Combine(Dir, "a.EntOnly.dxf"), DkmTools.reduceToEntities(file, False))
          Assert.Equal("  0\r\nSECTION\r\n  2\r\nENTITIES\r\n  0\r\nLINE\r\n  8\r\nDKM\r\n 10\r\n1.0\r\n  0\r\nENDSEC\r\n  0\r\nEOF\r\n".Replace("\r\n", vbCrLf), IO.File.ReadAllText(IO.Path.Combine(Dir, "a.EntOnly.dxf")))
        End Sub)
  End Sub

  <Fact> Public Sub InsertDkms_ImportsFolderSkippingEntOnly()
    Run(Sub()
          Dxf("a.dxf", "LINE")
          Dxf("alt.EntOnly.dxf", "ARC")
          ' The folder is supplied on standard input as if typed on the command line.
          Console.SetIn(New IO.StringReader(Dir & vbLf))
          DkmTools.insertDkms(True)
          ' alt.EntOnly.dxf is skipped by its name, so its ARC must not appear.
          Assert.Equal({"LINE"}, Drawing())
          Assert.Matches("importing .*a\.dxf", Out.ToString)
        End Sub)
  End Sub

  <Fact> Public Sub HMapDummyInit_EchoesAssemblyName()
    Run(Sub()
          DkmTools.HMapDummyInit()
          Assert.Contains("TORTERIOCalsaTro geladen", Out.ToString)
        End Sub)
  End Sub

End Class
