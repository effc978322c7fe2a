' Stands in for Managed DirectX 9 (Microsoft.DirectX, Microsoft.DirectX.Direct3D), which can't run
' here: only what Form1 names, drawn with System.Drawing on a back buffer that Present copies into
' the window.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.DirectX
    Public Structure Matrix
        Public M41, M42, M43 As Single

        Public Shared Function Translation(ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Matrix
            Translation.M41 = X
            Translation.M42 = Y
            Translation.M43 = Z
        End Function
    End Structure
End Namespace

Namespace Microsoft.DirectX.Direct3D
    Public Enum Format
        Unknown
        A8R8G8B8
    End Enum

    Public Enum SwapEffect
        Discard
    End Enum

    Public Enum DepthFormat
        D16
    End Enum

    Public Enum DeviceType
        Hardware
    End Enum

    <Flags()> Public Enum CreateFlags
        FpuPreserve = 1
        SoftwareVertexProcessing = 2
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum SpriteFlags
        AlphaBlend
    End Enum

    Public Enum Usage
        None
    End Enum

    Public Enum Pool
        Managed
    End Enum

    Public Enum Filter
        None
    End Enum

    Public Class PresentParameters
        Public BackBufferWidth As Integer
        Public BackBufferHeight As Integer
        Public BackBufferFormat As Format
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public BackBufferCount As Integer
        Public DeviceWindowHandle As IntPtr
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly Window As Control
        Private ReadOnly BackBuffer As Bitmap
        Friend ReadOnly Canvas As Graphics
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

        Public Sub New(ByVal Adapter As Integer, ByVal Type As DeviceType, ByVal Handle As IntPtr, ByVal Flags As CreateFlags, ByVal Parameters As PresentParameters)
            Window = Control.FromHandle(Handle)
            BackBuffer = New Bitmap(Parameters.BackBufferWidth, Parameters.BackBufferHeight)
            Canvas = Graphics.FromImage(BackBuffer)
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Clear(ByVal Flags As ClearFlags, ByVal Color As Color, ByVal Z As Single, ByVal Stencil As Integer)
            Canvas.Clear(Color)
        End Sub

        ' Waits out the rest of a 60th of a second since the last Present, as the default
        ' presentation interval waits for the display, then shows the back buffer.
        Public Sub Present()
            Dim Wait As Long = 1000 \ 60 - Clock.ElapsedMilliseconds
            If Wait > 0 Then Threading.Thread.Sleep(CInt(Wait))
            Clock.Restart()
            Using Screen As Graphics = Window.CreateGraphics()
                Screen.DrawImageUnscaled(BackBuffer, 0, 0)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Canvas.Dispose()
            BackBuffer.Dispose()
        End Sub
    End Class

    Public Class Sprite
        Implements IDisposable

        Friend ReadOnly Device As Device
        Public Transform As Matrix

        Public Sub New(ByVal Device As Device)
            Me.Device = Device
        End Sub

        Public Sub Begin(ByVal Flags As SpriteFlags)
        End Sub

        Public Sub [End]()
        End Sub

        ' Draws in the order of the calls, so a later sprite covers an earlier one. Form1 turns
        ' and tints nothing, so the angle and the colour are not applied.
        Public Sub Draw2D(ByVal Tex As Texture, ByVal RotationCenter As PointF, ByVal RotationAngle As Single, ByVal Position As PointF, ByVal Color As Color)
            Device.Canvas.DrawImage(Tex.Image, Position.X, Position.Y, Tex.Image.Width, Tex.Image.Height)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Font
        Private ReadOnly Face As System.Drawing.Font

        ' Keeps a copy: the caller may dispose its own font at once.
        Public Sub New(ByVal Device As Device, ByVal Face As System.Drawing.Font)
            Me.Face = CType(Face.Clone(), System.Drawing.Font)
        End Sub

        Public Sub DrawText(ByVal Sprite As Sprite, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Color As Color)
            Using Brush As New SolidBrush(Color)
                Sprite.Device.Canvas.DrawString(Text, Face, Brush, X + Sprite.Transform.M41, Y + Sprite.Transform.M42)
            End Using
        End Sub
    End Class

    Public Class Texture
        Friend ReadOnly Image As Bitmap

        Friend Sub New(ByVal Image As Bitmap)
            Me.Image = Image
        End Sub

        Public Function GetSurfaceLevel(ByVal Level As Integer) As Surface
            Return New Surface(Image)
        End Function
    End Class

    Public Class Surface
        Private ReadOnly Image As Bitmap

        Friend Sub New(ByVal Image As Bitmap)
            Me.Image = Image
        End Sub

        Public Function GetGraphics() As Graphics
            Return Graphics.FromImage(Image)
        End Function
    End Class

    Public Class TextureLoader
        ' Loads the file at Width x Height, 0 keeping the file's own size, and makes the pixels
        ' of the colour key transparent.
        Public Shared Function FromFile(ByVal Device As Device, ByVal File As String, ByVal Width As Integer, ByVal Height As Integer, ByVal MipLevels As Integer, ByVal Usage As Usage, ByVal Format As Format, ByVal Pool As Pool, ByVal Filter As Filter, ByVal MipFilter As Filter, ByVal ColorKey As Integer, ByVal SourceInformation As Object, ByVal Palette As Object) As Texture
            Using Image As New Bitmap(File)
                Dim Tex As New Texture(New Bitmap(Image, If(Width = 0, Image.Width, Width), If(Height = 0, Image.Height, Height)))
                Tex.Image.MakeTransparent(Color.FromArgb(ColorKey))
                Return Tex
            End Using
        End Function
    End Class
End Namespace
