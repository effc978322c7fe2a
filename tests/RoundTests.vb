Imports System.Diagnostics
Imports NUnit.Framework

' A round ends in MsgBox and End, and closing the window calls End too: so these start the built
' program as a user does and drive its window with xdotool.
<TestFixture()> _
Public Class RoundTests
    Private Game As Process
    Private Window As String

    <SetUp()> _
    Public Sub StartTheGame()
        Game = Process.Start(New ProcessStartInfo("mono", "MiniGame.exe") With {.WorkingDirectory = TestContext.CurrentContext.TestDirectory, .UseShellExecute = False})
        Window = Run("xdotool search --sync --onlyvisible --name HUHN")
        Threading.Thread.Sleep(500)
    End Sub

    <TearDown()> _
    Public Sub StopTheGame()
        If Not Game.HasExited Then Game.Kill()
    End Sub

    Private Sub Click(ByVal X As Integer, ByVal Y As Integer)
        Run("xdotool mousemove --window " & Window & " " & X & " " & Y & " click 1")
    End Sub

    <Test()> _
    Public Sub EscapeEndsTheRound()
        Click(400, 100)
        Threading.Thread.Sleep(500)
        Run("xdotool keydown Escape; sleep 0.3; xdotool keyup Escape")
        ' Each further Escape answers the message that the round ends with.
        For Answer As Integer = 1 To 5
            If Game.WaitForExit(1000) Then Exit For
            Run("xdotool key Escape")
        Next
        Assert.That(Game.HasExited AndAlso Game.ExitCode = 0)
    End Sub

    <Test()> _
    Public Sub AShotMakesTheBoneFall()
        ' The bone lies at 100,550; nothing that moves can reach it in the first second.
        Click(400, 100)
        Threading.Thread.Sleep(300)
        Assert.That(Pixel(Window, 135, 565), [Is].EqualTo(BoneColour))
        Click(135, 565)
        Threading.Thread.Sleep(300)
        Assert.That(Pixel(Window, 135, 565), [Is].EqualTo(BackColour))
    End Sub

    <Test()> _
    Public Sub ClosingTheWindowEndsTheGame()
        Dim WindowManager As Process = Process.Start("openbox")
        Try
            Threading.Thread.Sleep(1000)
            Run("wmctrl -i -c " & Window)
            Assert.That(Game.WaitForExit(10000) AndAlso Game.ExitCode = 0)
        Finally
            If Not WindowManager.HasExited Then WindowManager.Kill()
        End Try
    End Sub
End Class
