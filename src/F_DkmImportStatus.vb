''' <summary>
''' Modeless status window of the DKM import: shows which file of how many is being imported.
''' Esc in the window asks to stop after the current file.
''' </summary>
Public Class F_DkmImportStatus
  Inherits Form

  Private ReadOnly L_File As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
  Private FileCount As Integer
  Private FileIndex As Integer

  ''' <summary>
  ''' True once Esc was pressed in the window.
  ''' </summary>
  Public Property ESCPressed As Boolean

  Public Sub New()
    Text = "TORTERIO_DkmTools - DKM-Import"
    Size = New Size(500, 110)
    FormBorderStyle = FormBorderStyle.FixedToolWindow
    StartPosition = FormStartPosition.CenterScreen
    KeyPreview = True
    Controls.Add(L_File)
  End Sub

  Public Sub Initialize(ByVal Count As Integer)
    FileCount = Count
    FileIndex = 0
    ESCPressed = False
  End Sub

  Public Sub setNextFile(ByVal FileName As String)
    FileIndex += 1
    L_File.Text = "Datei " & FileIndex & " von " & FileCount & ": " & FileName & vbCrLf & "(Esc: Abbruch nach dieser Datei)"
    Refresh()
  End Sub

  Private Sub F_DkmImportStatus_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    If e.KeyCode = Keys.Escape Then ESCPressed = True
  End Sub

End Class
