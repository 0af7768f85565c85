' Stand-in for the maker's library TORTERIO.TORTERIOTools, which cannot be had here: the message
' list (shown on the command line, this process's standard output) and a string helper.
Namespace TORTERIO.TORTERIOTools

  Public Class TORTERIOMessaging
    Public Enum MsgTypes
      All
    End Enum

    Private Shared ReadOnly Messages As New List(Of String)

    ''' <summary>Keeps a message under the next id (1, 2, ...); the plug-in never asks to show it at once.</summary>
    Public Shared Sub MessageAdd(ByVal Text As String, ByVal Source As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowNow As Boolean, ByVal Owner As Object)
      Messages.Add(Text & If(Ex Is Nothing, "", ": " & Ex.Message) & " [" & Source & "]")
    End Sub

    Public Shared Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
      Return Messages.Count
    End Function

    ''' <summary>Shows the messages after FromID. The stand-in has no message window, so the flags for it are not used.</summary>
    Public Shared Sub MessagesShow(ByVal FromID As Long, ByVal MsgType As MsgTypes, ByVal Owner As Object, ByVal Modal As Boolean, ByVal ShowSource As Boolean, ByVal ClearAfter As Boolean)
      For i As Integer = CInt(FromID) To Messages.Count - 1
        Console.WriteLine(Messages(i))
      Next
    End Sub
  End Class

  Public Class TORTERIOString
    ''' <summary>The part of Text at Index (0-based; -1 is the last) when split at Separator, else "".</summary>
    Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
      Dim parts() As String = Split(Text, Separator)
      If Index = -1 Then Index = parts.Length - 1
      Return If(Index >= 0 AndAlso Index < parts.Length, parts(Index), "")
    End Function
  End Class

End Namespace
