' Provides BricsCAD commands that turn DKM map sheets supplied as DXF files into drawing content,
' plus the load-time check that decides whether those commands may run. At load, Initialize sets
' the shared flag pIsRegistered, and the import commands refuse to work while it is False. Each
' import command resolves a template drawing through TemplateFile and asks for DXF files through
' getDxfFiles. Both remember their choices in My.Settings. Each DXF is reduced by
' DkmTools.reduceToEntities to a temporary file, which is inserted into a freshly opened copy of
' the template. Its model space is then copied into the current drawing or into a new DWG, and the
' temporary file is deleted.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Runtime
Imports System.Diagnostics

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

Imports TORTERIO.RegUpdate.Registration

''' <summary>
''' Outer class holding the product constants and the shared registration flag; the nested classes
''' are the load entry point and the command set.
''' </summary>
Public Class DkmToolsLoad

  ''' <summary>
  ''' Product name and ID passed, together with the assembly's major version, to the second
  ''' registration check in Initialize.
  ''' </summary>
  Friend Const TORTERIOAppNameEDV As String = "TORTERIO_DkmTools"
  Friend Const TORTERIOAppNameDOC As String = "TORTERIO_DkmTools"
  Friend Const TORTERIOAppID As String = "5005"

  ''' <summary>
  ''' Name and ID used by the first registration check in Initialize, which is tried before the one
  ''' using the constants above.
  ''' </summary>
  Friend Const TORTERIOAppNameEDV2 As String = "HMap"
  Friend Const TORTERIOAppID2 As String = "5002"
  Friend Const TORTERIOAppVer2 As String = "5"

  ''' <summary>
  ''' Starts False and is set only in Initialize. TORTERIO_DkmIN_Purged and TORTERIO_DkmToDWG test
  ''' it and exit with a message box while it is False, so nothing set after load can enable them.
  ''' </summary>
  Friend Shared pIsRegistered As Boolean = False

  ''' <summary>
  ''' Entry point the host finds through IExtensionApplication; Initialize runs when the assembly is
  ''' loaded and Terminate when it is unloaded.
  ''' </summary>
  Public Class DkmToolsInitialize
    Implements IExtensionApplication

    ''' <summary>
    ''' Tries the checks in a fixed order, each only while the flag is still False: install folder,
    ''' host name pattern, registration of the second product, then registration of this product.
    ''' With no current document none of them runs, so the flag stays False and the error box below
    ''' appears.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
      Dim tmpdocument As Document = Nothing
      Try
        tmpdocument = TORTERIOAcConn.AcadDocument_Current
        If tmpdocument IsNot Nothing Then
          TORTERIOAcConn.AcSendMessage(" ", True, False, True)
          TORTERIOAcConn.AcSendMessage("Loading TORTERIO_DkmTools", True, False, True)
          TORTERIOAcConn.AcSendMessage(My.Application.Info.Copyright, True, False, True)

          Dim TempSTR As String = My.Application.Info.DirectoryPath

          ' Upper-casing makes the test case-insensitive. DirectoryPath has no trailing backslash,
          ' so "C:\HMapNet" does not match, while "C:\HMapNet\bin" does.
          If My.Application.Info.DirectoryPath.ToUpper.Contains("\HMAPNET\") Then pIsRegistered = True

          ' BuildDate is the last write time of this assembly's file, formatted yyyyMMdd. Version
          ' keeps only the major part of the assembly version. Both go to the second registration
          ' call.
          Dim file As System.IO.FileInfo = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
          Dim Version As String = My.Application.Info.Version.Major.ToString
          Dim BuildDate As String = file.LastWriteTime.ToString("yyyyMMdd")

          ' Joins the host product name and the application version with "$$" into one string for
          ' the registration calls.
          Dim DefPrimProduct As String = Teigha.DatabaseServices.HostApplicationServices.Current.Product
          Dim DefPrimProductVersion As String = DefPrimProduct & "$$" & Bricscad.ApplicationServices.Application.Version.ToString

          Dim host As String = My.Computer.Name
          ' Like matches when the upper-cased host name contains TORTERIO, followed somewhere
          ' later by DEVHOST.
          If Not pIsRegistered Then pIsRegistered = (((host.ToUpper()) Like "*TORTERIO*DEVHOST*"))

          If Not pIsRegistered Then
            ' The call's result becomes the flag directly, so a True here skips the check for this
            ' product below.
            pIsRegistered = Registration.TORTERIO_isregistered(TORTERIOAppNameEDV2, TORTERIOAppID2, "5", BuildDate, True, True, DefPrimProductVersion, False)
          End If

          If Not pIsRegistered Then
            pIsRegistered = Registration.TORTERIO_isregistered(TORTERIOAppNameEDV, TORTERIOAppID, Version, BuildDate, True, True, DefPrimProductVersion, False)
          End If

        End If

        ' Loading is not stopped here; the box is only a notice, and each command repeats the flag
        ' test itself.
        If Not pIsRegistered Then
          MsgBox("Dxixexsxe Vxexrxsxixoxn ixsxt nxixcxhxt rxexgxixsxtxrxixexrxt".Replace("x", ""), MsgBoxStyle.Critical, "TORTERIO_DkmTools")
        Else
          ' The command list is printed only when the assembly does not run from below an HMAPNET
          ' folder.
          If Not My.Application.Info.DirectoryPath.ToUpper.Contains("\HMAPNET\") Then

            TORTERIOAcConn.AcSendMessage("-----------------------------------------------------------------------------", True, False, True)
            TORTERIOAcConn.AcSendMessage("Definierte Befehle:", True, False, True)
            TORTERIOAcConn.AcSendMessage("     TORTERIO_DkmIN             (importiert DKM-Mappenblätter in die aktuelle DWG)", True, False, True)
            TORTERIOAcConn.AcSendMessage("     TORTERIO_DkmToDWG          (konvertiert DKM-Mappenblätter in DWGs)", True, False, True)
            TORTERIOAcConn.AcSendMessage("     TORTERIO_DkmIN_SetTemplate (festlegen der DKM Vorlage)", True, False, True)
            TORTERIOAcConn.AcSendMessage("-----------------------------------------------------------------------------", True, False, True)

          End If
        End If

      Catch ex As System.Exception

        ' Any exception during the checks ends here; pIsRegistered keeps whatever value it had
        ' reached before the failure.
        MsgBox("Unbekannter Fehler aufgetreten (Initialisierung der Applikation TORTERIO_DkmTools" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "TORTERIO_DkmTools")

      End Try
    End Sub ' Initialize

    ''' <summary>
    ''' Only writes a debug line; no state is released on unload.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate
      Debug.Print("DKMTools Terminate")
    End Sub
  End Class

  ''' <summary>
  ''' Command set registered through CommandMethod attributes; all members are Shared, so no
  ''' instance state is kept between calls.
  ''' </summary>
  Public Class DkmToolsCommands

#Region "Dkm Import allgemein"

    ''' <summary>
    ''' Imports the chosen DXF files into the current drawing. The current document is locked once
    ''' for the whole loop. For each file, a transaction is started on it, and the template is
    ''' opened as a second document, filled and copied over with Wblock. Only then is the current
    ''' document's transaction committed, so a failed file leaves the current drawing unchanged.
    ''' </summary>
    <CommandMethod("TORTERIO_DkmIN_Purged", _
                    CommandFlags.NoPaperSpace _
                    + CommandFlags.NoBlockEditor _
                   )> _
    Public Shared Sub TORTERIO_DkmIN_Purged()

      If Not pIsRegistered Then
        MsgBox("Dxixexsxe Vxexrxsxixoxn ixsxt nxixcxhxt rxexgxixsxtxrxixexrxt".Replace("x", ""), MsgBoxStyle.Critical, "TORTERIO_DkmTools")
        Exit Sub
      End If

      ' Snapshot of the last message ID, so that only messages added during this run are shown at
      ' the end.
      Dim lastMsgIndex As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)

      ' Reading TemplateFile can show a dialog and rewrite settings; an empty result means no
      ' usable template was found or chosen.
      Dim TemplateFileCRT As String = TemplateFile
      If TemplateFileCRT IsNot Nothing AndAlso TemplateFileCRT.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(TemplateFileCRT) Then

        ' Starts in the last import folder; a cancelled dialog yields an empty array and leads to
        ' the "no files" message.
        Dim dxfFiles() As String = getDxfFiles(My.Settings.DkmIN_ImportPathPrevious)
        If dxfFiles IsNot Nothing AndAlso dxfFiles.GetLength(0) > 0 Then

          Dim acDoc As Document = TORTERIOAcConn.AcadDocument_Current
          ' Held across all files and released only after the loop, so the current drawing cannot
          ' be changed by others between files.
          Dim docLock As DocumentLock = acDoc.LockDocument
          Dim tmpTA As Transaction = Nothing

          Dim ProgressForm As New F_DkmImportStatus()
          ProgressForm.Initialize(dxfFiles.GetLength(0))
          ProgressForm.Show()

          For Each aDKM As String In dxfFiles
            ProgressForm.setNextFile(aDKM)
            Dim tmpdkmpath As String = ""
            Try
              ' A conversion failure is logged and leaves an empty path, which skips this file
              ' while the loop goes on.
              tmpdkmpath = DkmTools.reduceToEntities(aDKM, True)
            Catch ex As Exception
              TORTERIOMessaging.MessageAdd("Fehler beim Konvertierung der DXF-Datei '" & aDKM & "'", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              tmpdkmpath = ""
            End Try

            Try
              ' One transaction per file. The Finally block or the branch after the import sets
              ' tmpTA back to Nothing, so if starting fails here it stays Nothing and the file is
              ' skipped.
              tmpTA = acDoc.TransactionManager.StartTransaction
            Catch ex As Exception
              TORTERIOMessaging.MessageAdd("Fehler beim Zugriff auf aktuelle Zeichnung, Abbruch", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try

            If tmpTA IsNot Nothing AndAlso tmpdkmpath IsNot Nothing AndAlso tmpdkmpath.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(tmpdkmpath) Then

              Dim doc As Document = Nothing
              Dim docLocktemp As DocumentLock = Nothing
              Dim ta As Transaction = Nothing

              Try
                ' Opened writable from the template path; the document is never saved, because the
                ' Finally block closes it with Discard set.
                doc = AcadVersionSpecific.openAcadDocument(TORTERIOAcConn.AcadDocCOLL, TemplateFileCRT, False)
                docLocktemp = doc.LockDocument()
                ta = doc.TransactionManager.StartTransaction()

                ' A False result is reported on the command line by file name only, and the
                ' transactions are disposed uncommitted in Finally.
                Dim ResultINS As Boolean = DkmTools.insertDkm(doc, ta, tmpdkmpath, True, True, False)

                If Not ResultINS Then
                  TORTERIOAcConn.AcSendMessage(vbCr & "Fehler bei Datei " & TORTERIOString.TORTERIO_StringPart(aDKM, -1, "\"), True, False, True)
                Else

                  ' Collects every valid, non-erased entity in the template's model space, so the
                  ' template's own content is copied along with the inserted sheet.
                  Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForRead)
                  Dim idCollection As ObjectIdCollection = New ObjectIdCollection()
                  For Each objId As ObjectId In ModelSpace
                    If objId.IsValid AndAlso Not objId.IsErased Then idCollection.Add(objId)
                  Next
                  ' The template's transaction is committed and its lock released before its
                  ' database is written out. The current document's transaction is committed only
                  ' after Wblock succeeds.
                  ta.Commit()

                  ta.Dispose()
                  ta = Nothing
                  docLocktemp.Dispose()
                  docLocktemp = Nothing

                  ' Copies the collected entities into the current database at the origin without
                  ' offset. With DuplicateRecordCloning.Ignore, symbol table records already
                  ' present in the current drawing keep their definitions when names clash.
                  doc.Database.Wblock(acDoc.Database, idCollection, Point3d.Origin, DuplicateRecordCloning.Ignore)
                  tmpTA.Commit()

                End If
              Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Konvertierung der DXF-Datei '" & aDKM & "'", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              Finally
                ' Disposing a transaction that was not committed rolls it back, so any failure
                ' above discards the changes to both drawings.
                If ta IsNot Nothing Then
                  ta.Dispose()
                  ta = Nothing
                End If
                If tmpTA IsNot Nothing Then
                  tmpTA.Dispose()
                  tmpTA = Nothing
                End If
                If docLocktemp IsNot Nothing Then
                  docLocktemp.Dispose()
                  docLocktemp = Nothing
                End If
                If doc IsNot Nothing Then
                  ' Discard True closes the template copy without saving, so the template file on
                  ' disk is not changed. IgnoreErrors True keeps a failing close from escaping the
                  ' Finally block.
                  AcadVersionSpecific.closeAcadDocument(Bricscad.ApplicationServices.Application.DocumentManager, doc, True, True)
                  doc.Dispose()
                End If

                ' The current drawing is zoomed to extents and regenerated after every file, not
                ' just once at the end.
                CType(AcadVersionSpecific.getAcadDocCOM(acDoc, False), BricscadApp.IAcadDocument).Application.ZoomExtents()
                CType(AcadVersionSpecific.getAcadDocCOM(acDoc, False), BricscadApp.IAcadDocument).Regen(BricscadApp.AcRegenType.acAllViewports)
              End Try

            ElseIf tmpTA IsNot Nothing Then
              ' A skipped file ends its transaction here, so the next file does not nest a new
              ' one over it.
              tmpTA.Dispose()
              tmpTA = Nothing
            End If

            ' The temporary file is deleted whether the import succeeded or not; a failed delete
            ' is only logged.
            If tmpdkmpath IsNot Nothing AndAlso tmpdkmpath.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(tmpdkmpath) Then
              Try
                My.Computer.FileSystem.DeleteFile(tmpdkmpath)
              Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Löschen der Temp-Datei '" & tmpdkmpath & "'", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              End Try
            End If

          Next

          If tmpTA IsNot Nothing Then
            tmpTA.Dispose()
            acDoc = Nothing
          End If

          ' Releases the lock taken before the loop, after every file has been handled.
          If docLock IsNot Nothing Then
            docLock.Dispose()
            docLock = Nothing
          End If

          If ProgressForm IsNot Nothing Then
            ProgressForm.Close()
            ProgressForm.Dispose()
            ProgressForm = Nothing
          End If

        Else
          TORTERIOMessaging.MessageAdd("Keine DXF-Dateien angegeben, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

      Else
        ' Without a usable template, the DXF dialog is never shown.
        TORTERIOMessaging.MessageAdd("Keine Vorlage-DWG für Konvertierung vorhanden/eingestellt, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
      End If

      ' Shows only the newer messages; for example, a snapshot of 12 and a last ID of 15 shows the
      ' messages after ID 12.
      If lastMsgIndex < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then TORTERIOMessaging.MessagesShow(lastMsgIndex, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)

    End Sub

    ''' <summary>
    ''' Delegates entirely to DkmTools.TORTERIO_DkmIN; this wrapper does not test pIsRegistered.
    ''' </summary>
    <CommandMethod("TORTERIO_DkmIN", _
                    CommandFlags.NoPaperSpace _
                    + CommandFlags.NoBlockEditor _
                   )> _
    Public Shared Sub TORTERIO_DkmIN()
      Call DkmTools.TORTERIO_DkmIN()
    End Sub

    ''' <summary>
    ''' The Session flag makes the command run in the application context, which lets it open and
    ''' close template documents. Each DXF becomes a DWG of the same name in its own folder, and the
    ''' current drawing is not touched.
    ''' </summary>
    <CommandMethod("TORTERIO_DkmToDWG", _
                    CommandFlags.UsePickSet _
                    + CommandFlags.Redraw _
                    + CommandFlags.Session _
                   )> _
    Public Shared Sub TORTERIO_DkmToDWG()

      If Not pIsRegistered Then
        MsgBox("Dxixexsxe Vxexrxsxixoxn ixsxt nxixcxhxt rxexgxixsxtxrxixexrxt".Replace("x", ""), MsgBoxStyle.Critical, "TORTERIO_DkmTools")
        Exit Sub
      End If

      ' Fixed at True, so each result is written through a new database holding only the copied
      ' model-space entities. The other branch would save the whole template database under the
      ' new name.
      Dim SaveToSingleDWG As Boolean = True

      Dim lastMsgIndex As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)

      Dim TemplateFileCRT As String = TemplateFile
      If TemplateFileCRT IsNot Nothing AndAlso TemplateFileCRT.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(TemplateFileCRT) Then

        Dim dxfFiles() As String = getDxfFiles(My.Settings.DkmIN_ImportPathPrevious)
        If dxfFiles IsNot Nothing AndAlso dxfFiles.GetLength(0) > 0 Then

          Dim ProgressForm As New F_DkmImportStatus()
          ProgressForm.Initialize(dxfFiles.GetLength(0))
          ProgressForm.Show()

          For Each aDKM As String In dxfFiles
            ProgressForm.setNextFile(aDKM)
            Dim tmpdkmpath As String = ""
            Try
              tmpdkmpath = DkmTools.reduceToEntities(aDKM, True)
            Catch ex As Exception
              TORTERIOMessaging.MessageAdd("Fehler beim Konvertierung der DXF-Datei '" & aDKM & "'", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmToDWG", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              tmpdkmpath = ""
            End Try

            If tmpdkmpath IsNot Nothing AndAlso tmpdkmpath.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(tmpdkmpath) Then

              Dim doc As Document = Nothing
              Dim docLocktemp As DocumentLock = Nothing
              Dim db As Database = Nothing
              Dim ta As Transaction = Nothing

              Try
                doc = AcadVersionSpecific.openAcadDocument(TORTERIOAcConn.AcadDocCOLL, TemplateFileCRT, False)
                docLocktemp = doc.LockDocument()
                ta = doc.TransactionManager.StartTransaction()

                Dim ResultINS As Boolean = DkmTools.insertDkm(doc, ta, tmpdkmpath, True, True, False)

                If Not ResultINS Then
                  TORTERIOAcConn.AcSendMessage(vbCr & "Fehler bei Datei " & TORTERIOString.TORTERIO_StringPart(aDKM, -1, "\"), True, False, True)
                Else

                  ' Replaces the last four characters, so "C:\Daten\Blatt1.dxf" becomes
                  ' "C:\Daten\Blatt1.dwg"; the rule assumes a four-character extension such as
                  ' ".dxf".
                  Dim newDWGname As String = Left(aDKM, aDKM.Length - 4) & ".dwg"

                  If SaveToSingleDWG Then

                    ' The first argument builds the default tables and objects of an empty
                    ' drawing, and the second means the database has no document, so Wblock and
                    ' SaveAs can fill and write it without opening a window.
                    db = New Database(True, True)

                    Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForRead)
                    Dim idCollection As ObjectIdCollection = New ObjectIdCollection()
                    For Each objId As ObjectId In ModelSpace
                      If objId.IsValid AndAlso Not objId.IsErased Then idCollection.Add(objId)
                    Next
                    ' As in the import command, the template's transaction is committed and its
                    ' lock released before its content is copied out.
                    ta.Commit()

                    ta.Dispose()
                    ta = Nothing
                    docLocktemp.Dispose()
                    docLocktemp = Nothing

                    doc.Database.Wblock(db, idCollection, Point3d.Origin, DuplicateRecordCloning.Ignore)

                    db.SaveAs(newDWGname, DwgVersion.Current)

                  Else

                    ta.Commit()

                    ta.Dispose()
                    ta = Nothing
                    docLocktemp.Dispose()
                    docLocktemp = Nothing

                    doc.Database.SaveAs(newDWGname, DwgVersion.Current)
                  End If
                End If
              Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Konvertierung der DXF-Datei '" & aDKM & "'", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmToDWG", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              Finally
                If ta IsNot Nothing Then
                  ta.Dispose()
                  ta = Nothing
                End If
                If docLocktemp IsNot Nothing Then
                  docLocktemp.Dispose()
                  docLocktemp = Nothing
                End If
                ' The template copy is closed unsaved, and the standalone database is disposed
                ' even when saving it failed.
                If doc IsNot Nothing Then
                  AcadVersionSpecific.closeAcadDocument(Bricscad.ApplicationServices.Application.DocumentManager, doc, True, True)
                  doc.Dispose()
                End If
                If db IsNot Nothing Then
                  db.Dispose()
                  db = Nothing
                End If

              End Try

            End If

            If tmpdkmpath IsNot Nothing AndAlso tmpdkmpath.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(tmpdkmpath) Then
              Try
                My.Computer.FileSystem.DeleteFile(tmpdkmpath)
              Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Löschen der Temp-Datei '" & tmpdkmpath & "'", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmToDWG", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
              End Try
            End If

          Next

          If ProgressForm IsNot Nothing Then
            ProgressForm.Close()
            ProgressForm.Dispose()
            ProgressForm = Nothing
          End If

        Else
          TORTERIOMessaging.MessageAdd("Keine DXF-Dateien angegeben, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmToDWG", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If

      Else
        TORTERIOMessaging.MessageAdd("Keine Vorlage-DWG für Konvertierung vorhanden/eingestellt, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmToDWG", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
      End If

      If lastMsgIndex < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then TORTERIOMessaging.MessagesShow(lastMsgIndex, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)

    End Sub

    ''' <summary>
    ''' Only runs the template dialog; the chosen path is used through My.Settings, and the
    ''' function's return value is not needed here.
    ''' </summary>
    <CommandMethod("TORTERIO_DkmIN_SetTemplate", CommandFlags.UsePickSet + CommandFlags.Redraw)> _
    Public Shared Sub TORTERIO_DkmIN_SetTemplate()
      Call askForTemplateFile()
    End Sub ' TORTERIO_DkmIN_SetTemplate

    ''' <summary>
    ''' Returns the chosen path and stores it in My.Settings only when it exists and ends with
    ''' ".DWG" in any case. Cancel, an invalid choice or an error returns "". TemplateFile accepts
    ''' ".DWT" for a stored path, but this dialog accepts only DWG.
    ''' </summary>
    Private Shared Function askForTemplateFile() As String
      askForTemplateFile = ""

      Dim dlgOpenFile As OpenFileDialog = Nothing

      Try
        dlgOpenFile = New OpenFileDialog
        With dlgOpenFile
          .CheckFileExists = True
          .CheckPathExists = True
          .DefaultExt = "*.DWG"
          .Filter = "DWG-Dateien (*.DWG)|*.dwg"
          .DereferenceLinks = True
          .InitialDirectory = AppPath
          .Multiselect = False
          .Title = "TORTERIO_DkmTools Vorlage für Import/Konvertierung wählen"
        End With
        Dim result As DialogResult = dlgOpenFile.ShowDialog
        If result = DialogResult.OK Then
          Dim SelectedFile As String = dlgOpenFile.FileName

          If SelectedFile IsNot Nothing AndAlso SelectedFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(SelectedFile) Then
            If SelectedFile.ToUpper.EndsWith(".DWG") Then
              My.Settings.DkmIN_TemplateFileName_FullNameExt = SelectedFile
              My.Settings.Save()
              askForTemplateFile = SelectedFile
            Else
              MsgBox("Kein gültiger Name als Vorlage angegeben, muss vom Typ DWG sein, Abbruch!", MsgBoxStyle.Critical, "TORTERIO_DkmIN_SetTemplate")
            End If
          Else
            MsgBox("Kein Name oder kein gültiger Name als Vorlage angegeben, Abbruch!", MsgBoxStyle.Critical, "TORTERIO_DkmIN_SetTemplate")
          End If
        End If
      Catch ex As System.Exception
        MsgBox("Unbekannter Fehler aufgetreten: " & ex.Message.ToUpper, MsgBoxStyle.Critical, "TORTERIO_DkmIN_SetTemplate")
      Finally
        If dlgOpenFile IsNot Nothing Then
          dlgOpenFile.Dispose()
          dlgOpenFile = Nothing
        End If
      End Try
    End Function ' askForTemplateFile

    ''' <summary>
    ''' Folder of the running assembly; it is the dialog's start folder and the base for the
    ''' template fallbacks.
    ''' </summary>
    Private Shared ReadOnly Property AppPath() As String
      Get
        Return My.Application.Info.DirectoryPath
      End Get
    End Property

    ''' <summary>
    ''' Resolves the template in order: the stored full path, checked for a DWG or DWT extension and
    ''' existence, then the stored file name in AppPath, then in its parent folder, and finally a
    ''' dialog. Each fallback that succeeds is written back to My.Settings, so reading this property
    ''' can change settings. Only the first candidate is checked for its extension.
    ''' </summary>
    Friend Shared ReadOnly Property TemplateFile() As String
      Get
        TemplateFile = My.Settings.DkmIN_TemplateFileName_FullNameExt
        Dim TFnameOK As Boolean = False
        If TemplateFile IsNot Nothing AndAlso TemplateFile.Trim.Length > 0 Then
          If TemplateFile.ToUpper.EndsWith(".DWG") OrElse TemplateFile.ToUpper.EndsWith(".DWT") Then
            If My.Computer.FileSystem.FileExists(TemplateFile) Then
              TFnameOK = True
            End If
          End If
        End If
        If Not TFnameOK Then
          If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(AppPath, My.Settings.DkmIN_TemplateFileName_NameExt)) Then
            My.Settings.DkmIN_TemplateFileName_FullNameExt = My.Computer.FileSystem.CombinePath(AppPath, My.Settings.DkmIN_TemplateFileName_NameExt)
            TemplateFile = My.Settings.DkmIN_TemplateFileName_FullNameExt
            My.Settings.Save()
            TFnameOK = True
          Else
            ' For an assembly in "C:\App\bin", the second fallback looks for the stored file name
            ' in "C:\App\bin\..", the parent folder "C:\App".
            Dim UpperPath As String = My.Computer.FileSystem.CombinePath(AppPath, "..")
            Dim TestFileTemplate As String = My.Computer.FileSystem.CombinePath(UpperPath, My.Settings.DkmIN_TemplateFileName_NameExt)
            If My.Computer.FileSystem.FileExists(TestFileTemplate) Then

              My.Settings.DkmIN_TemplateFileName_FullNameExt = TestFileTemplate
              My.Settings.Save()
              TemplateFile = TestFileTemplate
              TFnameOK = True
            Else

              Dim newTemplateFile As String = askForTemplateFile()
              If newTemplateFile IsNot Nothing AndAlso newTemplateFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(newTemplateFile) Then
                TemplateFile = newTemplateFile
                My.Settings.DkmIN_TemplateFileName_FullNameExt = newTemplateFile
                My.Settings.Save()
                TFnameOK = True
              End If
            End If
          End If

        End If
        ' When every step fails, the property returns "", which the commands treat as no template.
        If Not TFnameOK Then
          TemplateFile = ""
        End If
      End Get ' TemplateFile
    End Property

    ''' <summary>
    ''' Lets the user pick several DXF files and returns their full paths. Cancel or an error
    ''' returns an empty array, never Nothing, so callers only need the length test.
    ''' </summary>
    Friend Shared Function getDxfFiles(ByVal StartPath As String) As String()
      getDxfFiles = New String() {}
      Dim dlgOpenFile As OpenFileDialog = Nothing
      Try
        dlgOpenFile = New OpenFileDialog
        With dlgOpenFile
          .CheckFileExists = True
          .CheckPathExists = True
          .DefaultExt = ".DXF"
          .Filter = "DXF-Dateien (*.DXF)|*.dxf"
          .DereferenceLinks = True
          .InitialDirectory = StartPath
          .Multiselect = True
          .Title = "DKM/DXF-Datei(en) für Import wählen"
        End With
        Dim result As DialogResult = dlgOpenFile.ShowDialog
        If result = DialogResult.OK Then
          If dlgOpenFile.FileNames IsNot Nothing AndAlso dlgOpenFile.FileNames.GetLength(0) > 0 Then
            ' FileName is the first selected file; the folder is cut after the last backslash, so
            ' "C:\Daten\a.dxf" gives "C:\Daten\", which becomes the next start folder.
            Dim Lfile As String = Left(dlgOpenFile.FileName, InStrRev(dlgOpenFile.FileName, "\"))
            If My.Computer.FileSystem.DirectoryExists(Lfile) Then
              My.Settings.DkmIN_ImportPathPrevious = Lfile
              My.Settings.Save()
            End If
            getDxfFiles = dlgOpenFile.FileNames
          End If
        End If
      Catch ex As System.Exception
        MsgBox("Unbekannter Fehler aufgetreten: " & ex.Message.ToUpper, MsgBoxStyle.Critical, "getDxfFiles")
      Finally
        If dlgOpenFile IsNot Nothing Then
          dlgOpenFile.Dispose()
          dlgOpenFile = Nothing
        End If
      End Try

    End Function ' function getDxfFiles

#End Region

  End Class

End Class
