Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms
Imports NUnit.Framework

''' <summary>
''' Tests Form1 in this process, either through its public members alone or by showing it and
''' pumping the message loop with Application.DoEvents until a deadline. The shown-window tests
''' switch to the test folder first, click with xdotool and read the window's pixels through
''' Screen.Pixel. They end by disposing the form rather than closing it. A timer steps into the
''' running round, and an exception thrown from its Tick, passed on through
''' Application.ThreadException, ends the round.
''' </summary>
<TestFixture()> _
Public Class Form1Tests

    <Test()> _
    Public Sub ShownItLoadsTheArtAndShowsTheStartPicture()
        ' Relative paths, such as the one Bitmap opens in TextureLoader.FromFile, resolve against
        ' the current directory.
        Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory
        Dim Game As New Form1()
        Game.Show()
        ' A second of pumped messages gives the form time to load its art and for Present to copy
        ' the back buffer into the window.
        Dim Until As DateTime = DateTime.Now.AddSeconds(1)
        Do While DateTime.Now < Until
            Application.DoEvents()
        Loop
        Assert.That({Game.Haus, Game.Tier, Game.Tier2, Game.Knochen, Game.Vogel, Game.Vogel2, Game.Busch, Game.Baum, Game.Wolke, Game.Back, Game.Start}, Has.None.Null)
        Assert.That({Game.ImgHaus, Game.ImgTier, Game.ImgTier2, Game.ImgKnochen, Game.ImgVogel, Game.ImgVogel2, Game.ImgBusch, Game.ImgBaum, Game.ImgWolke}, Has.None.Null)
        ' The pixel at 400,300 is read from what the X server shows, so it passes only once a
        ' frame has really reached the window.
        Assert.That(Pixel(Game.Handle.ToString(), 400, 300), [Is].EqualTo(StartColour))
        ' Disposed, not closed: FormClosing ends the process.
        Game.Dispose()
        Application.DoEvents()
    End Sub

    <Test()> _
    Public Sub AShotHitsOnlyTheFrontObject()
        Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory
        Dim Game As New Form1()
        Game.Show()
        Application.DoEvents()
        ' The round runs in the Click handler and ends in End: a timer steps in between its frames,
        ' and an exception, handed on by Rethrow, leaves it.
        Dim Until As DateTime = DateTime.Now.AddSeconds(5)
        Dim Frames As New Timer With {.Interval = 1}
        AddHandler Frames.Tick, Sub()
                                    ' Adding the birds only while slot 8 is free makes this run
                                    ' once; later ticks wait for the front bird to be hit or for
                                    ' time to run out.
                                    If Game.running AndAlso Not Game.Obj(8).used Then
                                        ' Slots 0 to 6 hold the scenery; the bird behind, in layer 1, takes the lower slot.
                                        Game.AddObj(1, True, 330, 100, 0, 0, Game.Vogel, Game.ImgVogel)
                                        Game.AddObj(0, True, 330, 100, 0, 0, Game.Vogel2, Game.ImgVogel2)
                                        ' Later than a double click, too soon for a bird to fly in.
                                        Process.Start("xdotool", "sleep 0.6 click 1")
                                    ElseIf Game.Obj(8).used AndAlso (Not Game.Obj(8).CanDestroy OrElse DateTime.Now > Until) Then
                                        ' Application.ThreadException sends this to Rethrow, which
                                        ' throws it out of DoEvents into the Catch below.
                                        Throw New OperationCanceledException()
                                    End If
                                End Sub
        Dim Rethrow As Threading.ThreadExceptionEventHandler = Sub(Sender, Args) Throw Args.Exception
        AddHandler Application.ThreadException, Rethrow
        Frames.Start()
        ' The birds sit at 330,100, so this point lies 10,10 inside both, and the delayed click
        ' lands there too.
        Process.Start("xdotool", "mousemove --window " & Game.Handle.ToString() & " 340 110 click 1")
        Try
            Do While DateTime.Now < Until
                Application.DoEvents()
            Loop
        Catch Ended As OperationCanceledException
        Finally
            Frames.Stop()
            RemoveHandler Application.ThreadException, Rethrow
            Game.Dispose()
            Application.DoEvents()
        End Try
        ' A shot object has CanDestroy cleared, so False here means hit.
        Assert.That(Game.Obj(8).CanDestroy, [Is].False, "in front")
        Assert.That(Game.Obj(7).CanDestroy, [Is].True, "behind")
    End Sub

    <Test()> _
    Public Sub AddObjTakesTheFirstFreeSlotUntilAllAreUsed()
        Dim Game As New Form1()
        ' Setting x to the slot number lets the check on Obj(8).x below confirm that the slots
        ' fill in order, 0 to 1000.
        For Slot As Integer = 0 To 1000
            Assert.That(Game.AddObj(0, False, Slot, 0, 0, 0, Nothing, Nothing), [Is].True)
        Next
        Assert.That(Game.AddObj(0, False, 0, 0, 0, 0, Nothing, Nothing), [Is].False)
        ' Freeing slot 7 makes it the first free one, so the next AddObj must fill that slot.
        Game.Obj(7).used = False
        Assert.That(Game.AddObj(2, True, 50, 60, -3, 4, Nothing, Nothing), [Is].True)
        With Game.Obj(7)
            Assert.That({.layer, .x, .y, .MoveX, .MoveY}, [Is].EqualTo({2, 50, 60, -3, 4}))
            Assert.That(.CanDestroy, [Is].True)
        End With
        Assert.That(Game.Obj(8).x, [Is].EqualTo(8))
    End Sub

    <Test()> _
    Public Sub OnlyOpaquePixelsInsideTheBitmapAreHit()
        Dim Game As New Form1()
        Dim Key As Integer = Color.Magenta.ToArgb()
        Using Bmp As New Bitmap(2, 2)
            Bmp.SetPixel(1, 0, Color.Magenta)
            Bmp.SetPixel(1, 1, Color.Red)
            ' The point 11,21 falls on pixel 1,1 of a bitmap at 10,20, which is red, so it counts
            ' as a hit.
            Assert.That(Game.TestBitmapCollisionWithPoint(Bmp, 10, 20, 11, 21, Key), [Is].True)
            Assert.That(Game.TestBitmapCollisionWithPoint(Bmp, 10, 20, 11, 20, Key), [Is].False, "colour key")
            ' x 12 maps to pixel column 2, which lies past the width of 2.
            Assert.That(Game.TestBitmapCollisionWithPoint(Bmp, 10, 20, 12, 21, Key), [Is].False, "right edge")
            Assert.That(Game.TestBitmapCollisionWithPoint(Bmp, 10, 20, 11, 22, Key), [Is].False, "bottom edge")
        End Using
    End Sub
End Class
