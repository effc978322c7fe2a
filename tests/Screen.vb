Imports System.Diagnostics

Public Module Screen
    ' The plain colours of the placeholder art in src/GAME.
    Public Const StartColour As String = "3C8C3C"
    Public Const BackColour As String = "87CEEA"
    Public Const BoneColour As String = "F5F5DC"

    Public Function Run(ByVal Command As String) As String
        Using Bash As Process = Process.Start(New ProcessStartInfo("bash", "-c """ & Command & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Run = Bash.StandardOutput.ReadToEnd().Trim()
            Bash.WaitForExit()
        End Using
    End Function

    ' The colour of the window's pixel at X,Y, as the X server shows it.
    Public Function Pixel(ByVal Window As String, ByVal X As Integer, ByVal Y As Integer) As String
        Return Run("xwd -silent -id " & Window & " | convert xwd:- -format '%[hex:p{" & X & "," & Y & "}]' info:")
    End Function
End Module
