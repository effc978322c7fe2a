' A click-to-hit mini game drawn with Managed DirectX 9 onto the form itself. On load, the form
' creates the device and loads each image twice: once as a texture for drawing and once as a GDI+
' Bitmap for pixel-exact hit tests. Until the game starts, a timer repaints the start screen. The
' first click runs a blocking loop inside the click handler that spawns objects at random into a
' fixed slot array, draws and moves them back to front by layer, and turns queued clicks into hit
' tests at the mouse position. The drawing helpers share two flags so a scene and a sprite batch
' open lazily on the first draw and close in Clear or Present.
Imports System
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Form1

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    Public lTextureSize As Integer = 256
    Public lScreenWidth As Integer = 640
    Public lScreenHeight As Integer = 320
    Public aTexture(lTextureSize, lTextureSize)
    Public aDistance(lScreenWidth, lScreenHeight)
    Public aAngle(lScreenWidth, lScreenHeight)
    Public aBuffer(lScreenWidth, lScreenHeight)
    'Variablen
    Public nDX9_pp As Direct3D.PresentParameters ' PresentParameter
    Public nDX9_Dev As Direct3D.Device ' Device
    Public nDX9_Sprite As Direct3D.Sprite ' Sprite
    Public nDX9_DefaultFont As Direct3D.Font ' Font
    Public nDX9_TextureLoader As Direct3D.TextureLoader
    ''' <summary>
    ''' These two flags track whether BeginScene and Sprite.Begin are currently open; the draw
    ''' helpers set them and nDX9_Present and nDX9_Clear reset them.
    ''' </summary>
    Public nDX9_BeginScene As Boolean ' BeginScene
    Public nDX9_BeginSprite As Boolean ' BeginSprite

    ''' <summary>
    ''' The back buffer takes the given size, and the depth buffer is 16-bit. Every other nDX9
    ''' helper uses nDX9_Dev, nDX9_Sprite or the default font created here, so this must run first.
    ''' </summary>
    Public Function nDX9_CreateDevice(ByVal Handle As IntPtr, ByVal Width As Integer, ByVal Height As Integer) As Boolean
        nDX9_pp = New Direct3D.PresentParameters()
        nDX9_pp.BackBufferWidth = Width
        nDX9_pp.BackBufferHeight = Height
        nDX9_pp.BackBufferFormat = Direct3D.Format.Unknown
        nDX9_pp.Windowed = True
        nDX9_pp.SwapEffect = Direct3D.SwapEffect.Discard
        nDX9_pp.BackBufferCount = 1
        nDX9_pp.DeviceWindowHandle = Handle
        nDX9_pp.EnableAutoDepthStencil = True
        nDX9_pp.AutoDepthStencilFormat = Direct3D.DepthFormat.D16
        nDX9_Dev = New Direct3D.Device(0, Direct3D.DeviceType.Hardware, Handle, Direct3D.CreateFlags.FpuPreserve Or Direct3D.CreateFlags.SoftwareVertexProcessing, nDX9_pp)
        nDX9_Sprite = New Direct3D.Sprite(nDX9_Dev)
        Dim Schriftart As New System.Drawing.Font("Arial", 16)
        nDX9_DefaultFont = New Direct3D.Font(nDX9_Dev, Schriftart)
        Schriftart.Dispose()
    End Function
    Public Sub nDX9_CloseDevice()
        nDX9_Sprite.Dispose()
        nDX9_Dev.Dispose()
    End Sub
     ''' <summary>
     ''' Builds an extra font for nDX9_DrawText; the caller keeps the returned font.
     ''' </summary>
     Public Function nDX9_LoadFont(ByVal Name As String, ByVal Size As Single) As Direct3D.Font
        Dim FontObj As New System.Drawing.Font(Name, Size)
        Dim nDX9_Font As New Direct3D.Font(nDX9_Dev, FontObj)
        FontObj.Dispose()
        Return nDX9_Font
    End Function
    ''' <summary>
    ''' Colors are ARGB integers, and the default &amp;HFFFFFFFF is opaque white. The scene and
    ''' sprite batch are opened only if they are not already open, so many draws in one frame share
    ''' one batch.
    ''' </summary>
    Public Sub nDX9_DrawText(ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, Optional ByVal nDX9_Font As Direct3D.Font = Nothing, Optional ByVal Color As Integer = &HFFFFFFFF)
        If nDX9_Font Is Nothing Then nDX9_Font = nDX9_DefaultFont
        If nDX9_BeginScene = False Then
            nDX9_Dev.BeginScene()
            nDX9_BeginScene = True
        End If
        If nDX9_BeginSprite = False Then
            nDX9_Sprite.Begin(Direct3D.SpriteFlags.AlphaBlend)
            nDX9_BeginSprite = True
        End If
        ' Resets the sprite transform so the text is placed at X, Y in back-buffer pixels.
        nDX9_Sprite.Transform = Matrix.Translation(0, 0, 0)
        nDX9_Font.DrawText(nDX9_Sprite, Text, X, Y, System.Drawing.Color.FromArgb(Color))
    End Sub
    ''' <summary>
    ''' The sprite batch is ended before the scene, and both flags are cleared so the next draw call
    ''' reopens them for the next frame.
    ''' </summary>
    Public Sub nDX9_Present()
        If nDX9_BeginSprite = True Then
            nDX9_Sprite.End()
            nDX9_BeginSprite = False
        End If
        If nDX9_BeginScene = True Then
            nDX9_Dev.EndScene()
            nDX9_BeginScene = False
        End If
        nDX9_Dev.Present()
    End Sub
    ''' <summary>
    ''' Clear runs outside a scene, so any open batch and scene are closed first; color and depth
    ''' are reset, with depth set to 1.0.
    ''' </summary>
    Public Sub nDX9_Clear(Optional ByVal Color As Integer = 0)
        If nDX9_BeginSprite = True Then
            nDX9_Sprite.End()
            nDX9_BeginSprite = False
        End If
        If nDX9_BeginScene = True Then
            nDX9_Dev.EndScene()
            nDX9_BeginScene = False
        End If
        nDX9_Dev.Clear(Direct3D.ClearFlags.Target Or Direct3D.ClearFlags.ZBuffer, System.Drawing.Color.FromArgb(Color), 1.0, 0)
    End Sub
''' <summary>
''' Loads the texture at the file's own size with one mip level, in 32-bit ARGB, with no filtering.
''' Pixels equal to Colorkey become fully transparent; every asset here uses opaque magenta
''' &amp;HFFFF00FF.
''' </summary>
Public Function nDX9_LoadSprite(ByVal File As String, ByVal Colorkey As Integer) As Direct3D.Texture
        Return Direct3D.TextureLoader.FromFile(nDX9_Dev, File, 0, 0, 1, Direct3D.Usage.None, Direct3D.Format.A8R8G8B8, Direct3D.Pool.Managed, Direct3D.Filter.None, Direct3D.Filter.None, Colorkey, Nothing, Nothing)
    End Function

    Public Function nDX9_GetSpriteGraphics(ByVal Tex As Direct3D.Texture) As System.Drawing.Graphics
        Dim Surf As Direct3D.Surface = Tex.GetSurfaceLevel(0)
        Return Surf.GetGraphics()
    End Function

    ''' <summary>
    ''' Draw2D gets an empty PointF as its rotation center and X, Y as its position, so Angle turns
    ''' the sprite around its top-left corner.
    ''' </summary>
    Public Sub nDX9_DrawSprite2D(ByVal Tex As Direct3D.Texture, ByVal X As Single, ByVal Y As Single, Optional ByVal Angle As Single = 0, Optional ByVal Color As Integer = &HFFFFFFFF)
        If nDX9_BeginScene = False Then
            nDX9_Dev.BeginScene()
            nDX9_BeginScene = True
        End If
        If nDX9_BeginSprite = False Then
            nDX9_Sprite.Begin(Direct3D.SpriteFlags.AlphaBlend)
            nDX9_BeginSprite = True
        End If
        nDX9_Sprite.Draw2D(Tex, New System.Drawing.PointF(), Angle, New System.Drawing.PointF(X, Y), System.Drawing.Color.FromArgb(Color))
    End Sub

    ''' <summary>
    ''' Hit test of one point against a sprite. If a 1x1 rectangle at the point overlaps the
    ''' bitmap's bounds placed at x, y, the pixel under the point counts as a hit unless it equals
    ''' colorkey. Example: a 50x40 sprite at (100,550) clicked at (120,560) reads pixel (20,10). The
    ''' colorkey must include alpha FF, because ToArgb returns the full ARGB value.
    ''' </summary>
    Function TestBitmapCollisionWithPoint(ByVal Bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ptx As Integer, pty As Integer, colorkey As Integer) As Boolean
        Dim rc1 As Rectangle
        Dim rc As Rectangle
        rc1.X = ptx
        rc1.Y = pty
        rc1.Width = 1
        rc1.Height = 1
        rc.X = x
        rc.Y = y
        rc.Width = Bmp.Size.Width
        rc.Height = Bmp.Size.Height
        If rc.IntersectsWith(rc1) Then
            Dim col As Integer = Bmp.GetPixel(ptx - rc.X, pty - rc.Y).ToArgb
            If col <> colorkey Then Return True
        End If
        Return False
    End Function
    Sub nPlaySound(ByVal File As String)
        My.Computer.Audio.Play(File, AudioPlayMode.Background)
    End Sub
''' <summary>
''' One pool slot. Layer 0 is the front and 2 the back, and MoveX and MoveY are the pixels the
''' object moves each frame.
''' </summary>
Structure GameObject
        Public used As Boolean
        Public x As Integer
        Public y As Integer
        Public layer As Integer
        Public Bmp As Bitmap
        Public Tex As Texture
        Public CanDestroy As Boolean
        Public MoveX As Integer
        Public MoveY As Integer
    End Structure

    ''' <summary>
    ''' The pool has 1001 slots (0 to 1000); a slot is freed by clearing used.
    ''' </summary>
    Public Obj(1000) As GameObject

    ''' <summary>
    ''' First-fit search for a free slot. It returns False when all slots are taken, so that spawn
    ''' is simply dropped.
    ''' </summary>
    Public Function AddObj(ByVal Layer As Integer, ByVal CanDestroy As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal MoveX As Integer, ByVal MoveY As Integer, ByVal Tex As Texture, ByVal Bmp As Bitmap)
        'Sucht leeres Element und fügt ein GameObject ein
        For ctr As Integer = 0 To 1000
            If Obj(ctr).used = False Then
                Obj(ctr).used = True
                Obj(ctr).layer = Layer
                Obj(ctr).CanDestroy = CanDestroy
                Obj(ctr).x = x
                Obj(ctr).y = y
                Obj(ctr).MoveX = MoveX
                Obj(ctr).MoveY = MoveY
                Obj(ctr).Tex = Tex
                Obj(ctr).Bmp = Bmp
                Return True
            End If
        Next

        Return False
    End Function

    <DllImport("User32.dll")> _
Public Shared Function GetAsyncKeyState(ByVal VK As Integer) As Integer
    End Function

    ''' <summary>
    ''' Virtual-key code for Escape, polled with GetAsyncKeyState.
    ''' </summary>
    Private Const VK_ESCAPE = &H1B

    ''' <summary>
    ''' MouseButton counts clicks not yet turned into hit tests; the game loop consumes one per
    ''' frame.
    ''' </summary>
    Dim MouseX As Integer
    Dim MouseY As Integer
    Dim MouseButton As Integer

    Public Haus As Direct3D.Texture
    Public Tier As Direct3D.Texture
    Public Tier2 As Direct3D.Texture
    Public Knochen As Direct3D.Texture
    Public Vogel As Direct3D.Texture
    Public Vogel2 As Direct3D.Texture
    Public Busch As Direct3D.Texture
    Public Baum As Direct3D.Texture
    Public Wolke As Direct3D.Texture
    Public Back As Direct3D.Texture
    Public Start As Direct3D.Texture


    Public ImgHaus As Bitmap
    Public ImgTier As Bitmap
    Public ImgTier2 As Bitmap
    Public ImgKnochen As Bitmap
    Public ImgVogel As Bitmap
    Public ImgVogel2 As Bitmap
    Public ImgBusch As Bitmap
    Public ImgBaum As Bitmap
    Public ImgWolke As Bitmap

    ''' <summary>
    ''' Set when the game loop starts; it stops a second loop from starting and stops the timer from
    ''' drawing the start screen.
    ''' </summary>
    Public running As Boolean

    Private Sub Form1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        ' The click is counted before the running check, so the starting click also queues a hit
        ' test for the first frame.
        MouseButton += 1

        If running = False Then
            running = True

            Dim TimeStart As Integer = Environment.TickCount
            AddObj(2, False, 200, 200, 0, 0, Busch, ImgBusch)
            AddObj(2, False, 500, 250, 0, 0, Busch, ImgBusch)
            AddObj(0, False, 650, 450, 0, 0, Busch, ImgBusch)
            AddObj(0, False, 0, 300, 0, 0, Baum, ImgBaum)
            AddObj(2, False, 400, 10, 0, 0, Baum, ImgBaum)
            AddObj(0, True, 100, 550, 0, 0, Knochen, ImgKnochen)
            AddObj(2, False, 600, 250, 0, 0, Haus, ImgHaus)

            Dim Layer As Integer
            Dim Hit As Boolean
            Dim ctr As Integer
            Dim Points As Integer

            Do
                ' Rnd() > 0.999 fires about once per 1000 frames. Clouds from the left move +1
                ' pixel per frame and clouds from the right move -1.
                If Rnd() > 0.999 Then AddObj(0, False, -200, Rnd() * 300, 1, 0, Wolke, ImgWolke)
                If Rnd() > 0.999 Then AddObj(0, False, 800, Rnd() * 300, -1, 0, Wolke, ImgWolke)


                ' Int(Rnd() + 0.5) picks layer 0 or 1 about evenly. -Rnd() * 10 - 1 lies in (-11,
                ' -1] and is converted to Integer for MoveX, so birds fly leftward at varying
                ' speeds.
                If Rnd() > 0.99 Then AddObj(Int(Rnd() + 0.5), True, 800, Rnd() * 400, -Rnd() * 10 - 1, 0, Vogel, ImgVogel)
                If Rnd() > 0.99 Then AddObj(Int(Rnd() + 0.5), True, -200, Rnd() * 400, Rnd() * 10 + 1, 0, Vogel2, ImgVogel2)
                If Rnd() > 0.999 Then AddObj(0, True, 800, Rnd() * 200 + 350, -Rnd() * 2 - 1, 0, Tier, ImgTier)
                If Rnd() > 0.999 Then AddObj(0, True, -200, Rnd() * 200 + 350, Rnd() * 2 + 1, 0, Tier2, ImgTier2)

                nDX9_DrawSprite2D(Back, 0, 0, 0, &HFFFFFFFF)

                ' Layers are drawn 2, 1, 0, so lower layers overdraw higher ones.
                For Layer = 2 To 0 Step -1
                    For ctr = 0 To 1000 'Alle Objekte zeichnen
                        If Obj(ctr).used = True Then
                            If Obj(ctr).layer = Layer Then
                                ' An object outside the bounds is freed here but still drawn and
                                ' moved once in this frame.
                                If Obj(ctr).x < -1000 Or Obj(ctr).x > 1000 Or Obj(ctr).y < -1000 Or Obj(ctr).y > 10000 Then Obj(ctr).used = False
                                nDX9_DrawSprite2D(Obj(ctr).Tex, Obj(ctr).x, Obj(ctr).y, 0, &HFFFFFFFF)
                                Obj(ctr).x += Obj(ctr).MoveX
                                Obj(ctr).y += Obj(ctr).MoveY
                            End If
                        End If
                    Next
                Next

                'Treffertests
                If MouseButton > 0 Then
                    ' Only one queued click is handled per frame.
                    MouseButton -= 1
                    Hit = False
                    ' The first pass tests only layer 0, the next adds layer 1, and so on, so
                    ' objects in front win. Once Hit is set nothing else is tested, and within a
                    ' layer the lowest slot index wins.
                    For Layer = 0 To 2 'Von allen Objekten
                        For ctr = 0 To 1000
                            If Hit = False AndAlso Obj(ctr).used = True AndAlso Obj(ctr).layer <= Layer AndAlso TestBitmapCollisionWithPoint(Obj(ctr).Bmp, Obj(ctr).x, Obj(ctr).y, MouseX, MouseY, &HFFFF00FF) Then
                                Hit = True
                                ' A destroyable object that is hit starts falling 4 pixels per
                                ' frame and keeps its MoveX until it leaves the bounds. CanDestroy
                                ' is cleared so it scores only once. A hit on a fixed object such
                                ' as a bush still sets Hit and shields the objects behind it.
                                If Obj(ctr).CanDestroy = True Then 'Getroffenes Objekt fallen lassen
                                    Obj(ctr).MoveY = 4
                                    Obj(ctr).CanDestroy = False
                                    Points += 10
                                    nPlaySound("GAME/3.wav")
                                End If
                            End If
                        Next
                    Next
                End If

                ' Remaining time is 60 minus the whole seconds elapsed: for example, 12500 ms
                ' gives Int(12.5) = 12, so 48 is shown. The text color is opaque blue.
                nDX9_DrawText(Str(Points) + " Punkte   " + Str(60 - Int((Environment.TickCount - TimeStart) / 1000)) + " Secs", 5, 5, Nothing, &HFF0000FF)

                nDX9_Present()
                ' DoEvents lets mouse, click and timer events run during the loop. Clicks re-enter
                ' Form1_Click, but with running set they only raise the counter.
                My.Application.DoEvents()
            Loop Until ((GetAsyncKeyState(VK_ESCAPE) And &H8000) <> 0) Or (Environment.TickCount - TimeStart > 60000)

            ' The loop ends when the high bit of Escape's key state is set or after 60000 ms.
            MsgBox("Du hast " + Str(Points) + " Punkte erreicht!")


            ' End stops the whole process after the device is released, so the form never returns
            ' to the start screen.
            nDX9_CloseDevice()
            End
        End If

    End Sub

    ''' <summary>
    ''' The client area is sized before the device is created so the 800x600 back buffer matches it
    ''' one to one. The timer redraws the start screen every 50 ms until the game runs.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer1.Interval = 50
        Timer1.Start()
        Me.ClientSize = New Size(800, 600)
        nDX9_CreateDevice(Me.Handle, 800, 600)
        Haus = nDX9_LoadSprite("GAME/Haus.bmp", &HFFFF00FF)
        Tier = nDX9_LoadSprite("GAME/Tier.bmp", &HFFFF00FF)
        Tier2 = nDX9_LoadSprite("GAME/Tier2.bmp", &HFFFF00FF)
        Knochen = nDX9_LoadSprite("GAME/Knochen.bmp", &HFFFF00FF)
        Vogel = nDX9_LoadSprite("GAME/Vogel.bmp", &HFFFF00FF)
        Vogel2 = nDX9_LoadSprite("GAME/Vogel2.bmp", &HFFFF00FF)
        Busch = nDX9_LoadSprite("GAME/Busch.bmp", &HFFFF00FF)
        Baum = nDX9_LoadSprite("GAME/Baum.bmp", &HFFFF00FF)
        Wolke = nDX9_LoadSprite("GAME/Wolke.bmp", &HFFFF00FF)
        Back = nDX9_LoadSprite("GAME/Back.jpg", &HFFFF00FF)
        Start = nDX9_LoadSprite("GAME/Start.bmp", &HFFFF00FF)

        ImgHaus = New Bitmap("GAME/Haus.bmp")
        ImgTier = New Bitmap("GAME/Tier.bmp")
        ImgTier2 = New Bitmap("GAME/Tier2.bmp")
        ImgKnochen = New Bitmap("GAME/Knochen.bmp")
        ImgVogel = New Bitmap("GAME/Vogel.bmp")
        ImgVogel2 = New Bitmap("GAME/Vogel2.bmp")
        ImgBusch = New Bitmap("GAME/Busch.bmp")
        ImgBaum = New Bitmap("GAME/Baum.bmp")
        ImgWolke = New Bitmap("GAME/Wolke.bmp")
    End Sub

    ''' <summary>
    ''' Closing the window releases the device and ends the process.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        nDX9_CloseDevice()
        End
    End Sub


    ''' <summary>
    ''' Client coordinates match sprite positions because the back buffer equals the client size.
    ''' </summary>
    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        MouseX = e.X
        MouseY = e.Y

    End Sub

    ''' <summary>
    ''' This does nothing once running is set, including ticks delivered through DoEvents during the
    ''' game loop.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If running = False Then
            nDX9_DrawSprite2D(Start, 0, 0, 0, &HFFFFFFFF)
            nDX9_Present()
        End If
    End Sub


End Class
