' Cuts DXF files down to their entities section and imports them into the current drawing, either
' file by file or for a whole list or directory. reduceToEntities writes a trimmed copy of a DXF
' file. insertDkm imports that copy with the EXPERT and INSUNITS system variables held at fixed
' values, then deletes the copy. insertDkms and TORTERIO_DkmIN call insertDkm in a loop over many
' files, and TORTERIO_DkmIN first brings in a template drawing through insertTemplate and commits
' it before any DXF is imported. Both loops lock the document and note the newest message ID
' before they start, so at the end they can show only the messages added during the run.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.CalsaTro.AcadVersionSpecific

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class DkmTools
    ''' <summary>
    ''' Announces on the command line that this assembly has been loaded; any exception raised while
    ''' sending the message is caught and ignored.
    ''' </summary>
    Public Shared Sub HMapDummyInit()
        Try
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & My.Application.Info.AssemblyName & " geladen", True, True, True)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes a copy of a DXF file that keeps the text from the first "ENTITIES" onward behind a
    ''' new SECTION header, with every group code 330 pair removed. Returns the path of the written
    ''' copy, or an empty string if the file is missing, the user declines to overwrite, no text was
    ''' found, or reading or writing failed.
    ''' </summary>
    Public Shared Function reduceToEntities(ByVal FileName As String, ByVal AutoReplace_EntOnlyFile As Boolean) As String
        'EntitySection extrahieren
        reduceToEntities = ""

        ' Holds the text from "ENTITIES" onward; it stays empty if the keyword is not found or
        ' reading fails, and the length check further down turns that into an error message.
        Dim rto As String = ""

        ' Input and output use the same Windows code page 1252, so the copy is written in the
        ' encoding the source was read with.
        Dim ansi_Current As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        Dim ansi_Output As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        Dim FileOut As String
        Dim AutoReplace As Boolean

        If My.Computer.FileSystem.FileExists(FileName) Then

            ' Drops the last four characters and appends ".EntOnly.dxf", so "C:\Dkm\plan.dxf"
            ' becomes "C:\Dkm\plan.EntOnly.dxf"; insertDkms skips files with this ending when it
            ' scans a directory.
            FileOut = Left(FileName, FileName.Length - 4) & ".EntOnly.dxf"
            AutoReplace = AutoReplace_EntOnlyFile

            Dim pDir As String

            Dim pDirTemp As String

            pDir = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName

            Dim WriteError As Boolean
            WriteError = False

            ' Tests whether the source directory is writable by writing a small file there; the
            ' Finally block removes that file whether or not the write succeeded.
            pDirTemp = My.Computer.FileSystem.CombinePath(pDir, "00000000.dxf")
            Try
                My.Computer.FileSystem.WriteAllText(pDirTemp, "TEST", False)
                WriteError = False
            Catch ex As Exception
                WriteError = True
            Finally
                If My.Computer.FileSystem.FileExists(pDirTemp) Then
                    My.Computer.FileSystem.DeleteFile(pDirTemp)
                End If
            End Try


            ' If the test write failed, the copy goes to the user's temp directory under the same
            ' file name, so the returned path may lie in a different directory from the source.
            If WriteError Then
                Dim pFile As String
                pFile = My.Computer.FileSystem.GetFileInfo(FileOut).Name
                pDir = My.Computer.FileSystem.SpecialDirectories.Temp
                FileOut = My.Computer.FileSystem.CombinePath(pDir, pFile)
            End If

            ' An existing copy is overwritten without asking only when the caller passes True;
            ' otherwise the user is asked, and answering No makes the function return an empty
            ' string with no message.
            If AutoReplace OrElse Not My.Computer.FileSystem.FileExists(FileOut) Then
                AutoReplace = True
            Else
                AutoReplace = (MsgBox("Datei '" & FileOut & "' existiert bereits, überschreiben?", vbYesNo, "HMap-Frage") = vbYes)
            End If

            If AutoReplace Then
                Dim rtoAll As String

                rtoAll = ""
                Try
                    rtoAll = My.Computer.FileSystem.ReadAllText(FileName, ansi_Current)
                    Dim l As Integer
                    ' IndexOf is case-sensitive and takes the first match anywhere in the file, so
                    ' the substring starts at the word ENTITIES itself and drops the group code 2
                    ' line in front of it.
                    l = rtoAll.IndexOf("ENTITIES")
                    If l >= 0 Then
                        rto = rtoAll.Substring(l)
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einlesen der Datei ('" & FileName & "')", "TORTERIO.HMap.HMapDKM.reduceToEntities", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
                Try
                    If rto.Length > 0 Then

                        ' Rebuilds the section start that the substring cut off, so the result
                        ' begins with the lines "  0", "SECTION", "  2", "ENTITIES"; everything
                        ' after that point, up to the end of the source file, is kept.
                        rto = "  0" & vbCrLf & "SECTION" & vbCrLf & "  2" & vbCrLf & rto

                        'Fehler in DKM-Dateien korrigieren, manchmal fehlerhafte Definition der Begrenzungslinien
                        Dim l0 As Integer
                        Dim s0 As String

                        ' Group code 330 lines written with one leading space are normalised to
                        ' "330", so the split below catches both forms.
                        If rto.IndexOf(vbCrLf & " 330" & vbCrLf) > 0 Then
                            rto = Replace(rto, vbCrLf & " 330" & vbCrLf, vbCrLf & "330" & vbCrLf)
                        End If

                        If rto.IndexOf(vbCrLf & "330" & vbCrLf) > 0 Then
                            Dim a1() As String
                            Dim a2() As String

                            l0 = 0
                            ' Splitting at each line that holds only 330 leaves every piece after
                            ' the first starting with that pair's value line, followed by a line
                            ' break and the rest of the text.
                            a1 = Split(rto, vbCrLf & "330" & vbCrLf)
                            ReDim a2(a1.GetLength(0) - 1)
                            For i = a1.GetLowerBound(0) To a1.GetUpperBound(0)
                                If i = 0 Then
                                    a2(l0) = a1(i)
                                Else
                                    s0 = a1(i)
                                    ' Mid is 1-based while IndexOf is 0-based, so adding 3 skips
                                    ' the value line and its CR LF; for "1F" & vbCrLf & "100" the
                                    ' break is at index 2, and Mid from 5 returns "100".
                                    If s0.IndexOf(vbCrLf) > 0 Then
                                        a2(l0) = Mid(s0, s0.IndexOf(vbCrLf) + 3)
                                    Else
                                        ' A piece whose first line break is missing or sits at its
                                        ' very start is dropped entirely, and the next piece
                                        ' reuses its slot in a2.
                                        l0 -= 1
                                    End If
                                End If
                                l0 += 1
                            Next
                            ' Cuts off the slots left unused by dropped pieces so Join adds no
                            ' empty lines at the end; with four pieces and one dropped, l0 is 3
                            ' and a2 is resized to indices 0 to 2.
                            If l0 < a2.GetLength(0) Then ReDim Preserve a2(l0 - 1)
                            ' Joining with CR LF puts back the line break between the text before
                            ' each removed pair and the text after it, so "A" & vbCrLf & "330" &
                            ' vbCrLf & "1F" & vbCrLf & "100" becomes "A" & vbCrLf & "100".
                            rto = Join(a2, vbCrLf)
                        End If

                        ' Any existing file at FileOut is replaced, because the append argument is
                        ' False.
                        My.Computer.FileSystem.WriteAllText(FileOut, rto, False, ansi_Output)

                        reduceToEntities = FileOut
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einlesen der Datei ('" & FileName & "')", "TORTERIO.HMap.HMapDKM.reduceToEntities", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Schreiben der Datei ('" & FileOut & "')", "TORTERIO.HMap.HMapDKM.reduceToEntities", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Datei existiert nicht ('" & FileName & "')", "TORTERIO.HMap.HMapDKM.reduceToEntities", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
    End Function
    ''' <summary>
    ''' Asks for a directory on the command line and imports each top-level DXF file in it into the
    ''' current drawing through insertDkm, all inside one transaction; ShowErrors decides whether
    ''' the messages collected during the run are shown at the end.
    ''' </summary>
    Public Shared Sub insertDkms(ByVal ShowErrors As Boolean)
        Dim msgFrom As Long
        ' Remembers the newest message ID so that only messages added by this run are shown later.
        msgFrom = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

            Dim pPSO As New Bricscad.EditorInput.PromptStringOptions("Verzeichnis mit DXF-Dateien angeben: ")
            pPSO.AllowSpaces = True

            Dim pR As Bricscad.EditorInput.PromptResult = AcadDoc.Editor.GetString(pPSO)
            If pR.Status = Bricscad.EditorInput.PromptStatus.OK Then
                Dim Verzeichnis As String = pR.StringResult

                If Verzeichnis IsNot Nothing AndAlso Verzeichnis.Length > 0 AndAlso My.Computer.FileSystem.DirectoryExists(Verzeichnis) Then
                    Dim DXFs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                    ' Only the given directory is searched, not its subdirectories.
                    DXFs = My.Computer.FileSystem.GetFiles(Verzeichnis, FileIO.SearchOption.SearchTopLevelOnly, "*.dxf")

                    If DXFs IsNot Nothing AndAlso DXFs.Count > 0 Then
                        ' The document lock and the transaction are taken only when there are
                        ' files to import, and both are released in the Finally block.
                        AcadDocLock = AcadDoc.LockDocument()
                        TrAct = AcadDoc.TransactionManager.StartTransaction()
                        For Each f As String In DXFs
                            ' Skips the reduced copies that reduceToEntities writes (the test
                            ' ignores case), so they are not imported as sources of their own.
                            If Not f.ToUpper.EndsWith(".ENTONLY.DXF") Then
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "importing " & TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(f, -1, "\"), True, False, True)
                                ' Each file is reduced first, imported through the LISP command
                                ' and not zoomed; a failing file is reported on the command line
                                ' and the loop goes on.
                                If insertDkm(AcadDoc, TrAct, f, False, False, True) Then
                                    'ok
                                Else
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Fehler bei Datei " & TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(f, -1, "\"), True, False, True)
                                End If
                            End If
                        Next
                        ' One commit after the loop covers all files; if an exception leaves the
                        ' loop, the Finally block disposes the transaction without a commit.
                        If TrAct IsNot Nothing Then TrAct.Commit()
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Keine DXF-Dateien in angegebenem Verzeichnis vorhanden", True, False, True)
                    End If
                Else
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Kein (gültiges) Verzeichnis angegeben", True, False, True)
                End If
            Else
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Verzeichniseingabe abgebrochen", True, False, True)
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler", "TORTERIO.HMap.HMapDKM.insertMultipleDkm", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally
            ' The transaction is disposed before the document lock is released, which is the
            ' reverse of the order in which they were taken.
            If TrAct IsNot Nothing Then TrAct.Dispose() : TrAct = Nothing
            If AcadDocLock IsNot Nothing Then AcadDocLock.Dispose() : AcadDocLock = Nothing
        End Try

        Dim msgTo As Long
        msgTo = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        ' Messages are shown only when this run added some and ShowErrors is True.
        If (msgTo > msgFrom) AndAlso ShowErrors Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(msgFrom, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If

        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
    End Sub
    ''' <summary>
    ''' Imports one DXF file into AcadDoc, by default through a _.dxfin command sent as LISP,
    ''' otherwise through the COM Import method at the origin with scale 1. Unless DkmFileIsReduced
    ''' is True, the file is first cut down by reduceToEntities and the reduced copy is deleted
    ''' afterwards. Returns False only when an exception occurs; a file that does not exist returns
    ''' True without importing.
    ''' </summary>
    Public Shared Function insertDkm(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal DkmFileName As String, ByVal DkmFileIsReduced As Boolean, ByVal ZoomExtents As Boolean, Optional ByVal ImportViaLISP As Boolean = True) As Boolean
        Dim Ok As Boolean = True

        Dim FileName As String

        Dim lo_Expert As Integer
        Dim lo_Insunits As Integer

        If My.Computer.FileSystem.FileExists(DkmFileName) Then

            ' EXPERT and INSUNITS are set to fixed values for the import, and the Finally block
            ' restores these saved values, also after an error.
            lo_Expert = CInt(Application.GetSystemVariable("EXPERT"))
            Application.SetSystemVariable("EXPERT", 5)
            lo_Insunits = CInt(Application.GetSystemVariable("INSUNITS"))
            Application.SetSystemVariable("INSUNITS", 6)

            FileName = DkmFileName
            Try
                ' Passing True lets reduceToEntities overwrite an older reduced copy without
                ' asking the user.
                If Not DkmFileIsReduced Then FileName = reduceToEntities(DkmFileName, True)

                ' Undo recording is switched off for the import and switched back on in the
                ' Finally block.
                AcadDoc.Database.DisableUndoRecording(True)

                If ImportViaLISP Then
                    ' Backslashes become forward slashes because a backslash starts an escape
                    ' sequence in an AutoLISP string, so C:\Dkm\a.EntOnly.dxf is passed as
                    ' (command "_.dxfin" "C:/Dkm/a.EntOnly.dxf").
                    Dim lv As String = "(command " & Chr(34) & "_.dxfin" & Chr(34) & " " & Chr(34) & Replace(FileName, "\", "/") & Chr(34) & ")"
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcadLisp2.LispEval(lv, "")
                Else
                    getAcadDocCOM(AcadDoc, False).Import(FileName, New Double(2) {0, 0, 0}, 1.0#)
                End If

                ' The view is zoomed to the extents only for the active document.
                If ZoomExtents Then
                    If AcadDoc.IsActive Then
                        getAcadDocCOM(AcadDoc, False).Application.ZoomExtents()
                    End If
                End If

                GC.Collect()
                GC.WaitForPendingFinalizers()

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler", "TORTERIO.HMap.HMapDKM.insertDkm", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Ok = False
            Finally
                ' Deletes only a copy made here; a file the caller passed as already reduced is
                ' kept.
                If Not DkmFileIsReduced AndAlso My.Computer.FileSystem.FileExists(FileName) Then My.Computer.FileSystem.DeleteFile(FileName)
                Application.SetSystemVariable("INSUNITS", lo_Insunits)
                Application.SetSystemVariable("EXPERT", lo_Expert)
                AcadDoc.Database.DisableUndoRecording(False)
            End Try

        End If

        insertDkm = Ok
    End Function
    ''' <summary>
    ''' Brings the contents of a template drawing into AcadDoc by inserting it into model space as a
    ''' block reference at the origin with scale 1, then erasing that reference, so whatever else
    ''' the insert added to the database stays. Returns True only when the reference was created;
    ''' the caller's transaction must be open and is not committed here.
    ''' </summary>
    Public Shared Function insertTemplate(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal TemplateFileName As String) As Boolean
        Dim Ok As Boolean = False
        Dim TemplatedwgTemp As String
        Dim TmpModelSpace As Teigha.DatabaseServices.BlockTableRecord = Nothing
        TemplatedwgTemp = Trim(TemplateFileName)

        Try
            ' The name is trimmed first, so a name made only of spaces counts as missing.
            If TemplatedwgTemp IsNot Nothing AndAlso TemplatedwgTemp.Length > 0 AndAlso My.Computer.FileSystem.FileExists(TemplatedwgTemp) Then


                TmpModelSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                Dim ObjID As ObjectId
                ObjID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, TmpModelSpace, TemplatedwgTemp, New Point3d(0, 0, 0), Nothing, 1, 0, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                If ObjID.IsValid Then
                    ' The reference is erased within the caller's transaction, so the erase takes
                    ' effect when the caller commits.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjID, OpenMode.ForWrite).Erase(True)
                    Ok = True
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einlesen der Vorlagendefinitionen ('" & TemplatedwgTemp & "')", "TORTERIO.HMap.AppGlobal.insertTemplate", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Vorlagendatei existiert nicht ('" & TemplatedwgTemp & "')", "TORTERIO.CalsaTro.DkmTools.insertTemplate", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Import der Vorlagendatei ('" & TemplatedwgTemp & "')", "TORTERIO.CalsaTro.DkmTools.insertTemplate", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        insertTemplate = Ok
    End Function
    ''' <summary>
    ''' Command that imports a list of DXF files into the current drawing after loading the
    ''' configured template drawing, with a status window that shows progress and can be cancelled;
    ''' when DkmToolsLoad.pIsRegistered is False, only a critical message box appears and nothing is
    ''' imported.
    ''' </summary>
    Public Shared Sub TORTERIO_DkmIN()
        If (Not DkmToolsLoad.pIsRegistered) Then
            MsgBox("Dxixexsxe Vxexrxsxixoxn ixsxt nxixcxhxt rxexgxixsxtxrxixexrxt".Replace("x", ""), MsgBoxStyle.Critical, "TORTERIO_DkmTools")
        Else
            Dim msgFrom As Long
            msgFrom = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

            Dim TemplateFile As String = DkmToolsLoad.DkmToolsCommands.TemplateFile

            ' Without an existing template file nothing is imported and only a message is added.
            If TemplateFile IsNot Nothing AndAlso TemplateFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(TemplateFile) Then

                Dim DkmFilesToInsert() As String

                DkmFilesToInsert = DkmToolsLoad.DkmToolsCommands.getDxfFiles(My.Settings.DkmIN_ImportPathPrevious)

                If DkmFilesToInsert IsNot Nothing AndAlso DkmFilesToInsert.GetLength(0) > 0 Then

                    Dim AcadDoc As Document = Nothing
                    Dim AcadDocLock As DocumentLock = Nothing

                    Dim TrAct As Transaction = Nothing

                    Dim I_DkmImportStatus As F_DkmImportStatus = Nothing

                    Dim LoExpert As Integer = 0

                    Try
                        AcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                        AcadDocLock = AcadDoc.LockDocument()

                        ' EXPERT stays at 5 for the whole run, including the template insert, and
                        ' is restored in the Finally block; insertDkm also saves and restores it
                        ' around each file.
                        LoExpert = CInt(Application.GetSystemVariable("EXPERT"))
                        Application.SetSystemVariable("EXPERT", 5)

                        I_DkmImportStatus = New F_DkmImportStatus
                        I_DkmImportStatus.Initialize(DkmFilesToInsert.GetLength(0))
                        I_DkmImportStatus.Show()

                        ' The template is inserted and committed in its own transaction before any
                        ' DXF import, so its contents are already in the database when the first
                        ' file is read.
                        TrAct = AcadDoc.TransactionManager.StartTransaction()

                        If insertTemplate(AcadDoc, TrAct, TemplateFile) Then

                            ' After this commit TrAct is Nothing, and that is the value insertDkm
                            ' receives for each file.
                            TrAct.Commit()
                            TrAct.Dispose() : TrAct = Nothing

                            Dim allAssemblyList As System.Collections.ObjectModel.ReadOnlyCollection(Of System.Reflection.Assembly)
                            allAssemblyList = My.Application.Info.LoadedAssemblies

                            Dim locHMapLoaded As Boolean = False
                            For Each TORTERIO_Base As System.Reflection.Assembly In allAssemblyList
                                Try
                                    If TORTERIO_Base.Location.ToUpper.EndsWith("\HMAP.DLL") Then
                                        locHMapLoaded = True
                                        TORTERIO_Base.GetModules()
                                        Exit For
                                    End If
                                Catch ex As Exception

                                End Try
                            Next

                            Dim USERS5_BisherEinst As String

                            ' USERS5 holds "TORTERIO_DkmInActive" while the files are imported and
                            ' gets its earlier value back after the loop, whether the loop ended
                            ' normally or through Escape.
                            USERS5_BisherEinst = Application.GetSystemVariable("USERS5").ToString
                            Application.SetSystemVariable("USERS5", "TORTERIO_DkmInActive")

                            For Each f As String In DkmFilesToInsert

                                I_DkmImportStatus.setNextFile(f)

                                ' Each file is reduced, imported through LISP and zoomed to
                                ' extents; a failure is recorded as a message and the loop goes on
                                ' with the next file.
                                If insertDkm(AcadDoc, TrAct, f, False, True, True) Then
                                    'ok
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Einfügen der DXF-Datei: '" & f & "')", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                End If

                                ' Lets the status window handle pending input so that a pressed
                                ' Escape is noticed; cancelling takes effect only after the
                                ' current file has been imported.
                                System.Windows.Forms.Application.DoEvents()
                                If I_DkmImportStatus.ESCPressed Then
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Abbruch nach Einfügen der DXF-Datei: '" & f & "')", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    Exit For
                                End If
                            Next

                            Application.SetSystemVariable("USERS5", USERS5_BisherEinst)

                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Einfügen der DKM-Grundlagen (Vorlagendatei: '" & TemplateFile & "')", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If

                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler TORTERIO_DkmIn", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Finally
                        Application.SetSystemVariable("EXPERT", LoExpert)

                        If TrAct IsNot Nothing Then
                            TrAct.Dispose()
                            AcadDoc = Nothing
                        End If

                        If AcadDocLock IsNot Nothing Then
                            AcadDocLock.Dispose()
                            AcadDocLock = Nothing
                        End If

                        ' The status window is closed and disposed here whether the import
                        ' finished, was cancelled or failed.
                        If I_DkmImportStatus IsNot Nothing Then I_DkmImportStatus.Close() : I_DkmImportStatus.Dispose() : I_DkmImportStatus = Nothing
                    End Try

                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine DXF-Dateien angegeben, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If

            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine Vorlage-DWG für Konvertierung vorhanden/eingestellt, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

            ' Shows every message added since the run started, including those from
            ' insertTemplate, insertDkm and reduceToEntities.
            If msgFrom < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(msgFrom, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
            End If

        End If

    End Sub

End Class
