' Stand-in for the client program that loads the plug-in: its translation service, which gives the
' text back with %1 and %2 filled in.
Public Class Translation
  Public RightToLeft As System.Windows.Forms.RightToLeft = System.Windows.Forms.RightToLeft.No

  Public Function Translate(sText As String, bAccelerator As Boolean, sP1 As String, sP2 As String) As String
    Return Replace(Replace(sText, "%1", sP1), "%2", sP2)
  End Function

End Class
