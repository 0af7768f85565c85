' Stand-in for the maker's licence check TORTERIO.RegUpdate.Registration, which cannot be had here.
' It always refuses, whatever it is given.
Namespace TORTERIO.RegUpdate.Registration

  Public Class Registration
    Public Shared Function TORTERIO_isregistered(ByVal AppName As String, ByVal AppID As String, ByVal AppVersion As String, ByVal BuildDate As String,
                                                 ByVal ShowDialog As Boolean, ByVal AllowUpdate As Boolean, ByVal HostProductVersion As String, ByVal Silent As Boolean) As Boolean
      Return False
    End Function
  End Class

End Namespace
