' Stand-in for the DirectDraw part of DirectX 7 for Visual Basic (DxVBLib), a Windows-only COM
' type library. It is no renderer: surfaces are bitmaps, and what reaches the primary surface is
' drawn into the window given to SetCooperativeLevel. Only what Form1 uses is here.
Imports System.Drawing.Imaging
Imports System.IO

Public Class DirectX7
    Public Function DirectDrawCreate(ByVal guid As String) As DirectDraw7
        Return New DirectDraw7
    End Function

    Public Function DirectSoundCreate(ByVal guid As String) As DirectSound
        Return New DirectSound
    End Function
End Class

Public Class DirectDraw7
    Private window As Control
    Private displaySize As Size

    Public Sub SetCooperativeLevel(ByVal hdl As Integer, ByVal flags As CONST_DDSCLFLAGS)
        window = Control.FromHandle(New IntPtr(hdl))
        ' Exclusive mode brings the window forward and gives it the keyboard.
        If (flags And CONST_DDSCLFLAGS.DDSCL_EXCLUSIVE) <> 0 Then
            window.BringToFront()
            window.FindForm().Activate()
            window.Focus()
        End If
    End Sub

    ' No real display changes mode.
    Public Sub SetDisplayMode(ByVal w As Integer, ByVal h As Integer, ByVal bpp As Integer, ByVal refresh As Integer, ByVal flags As CONST_DDSDMFLAGS)
        displaySize = New Size(w, h)
    End Sub

    ''' <summary>
    ''' The body is empty, so the display is left as it is; in DirectDraw this call puts back the
    ''' display mode that was in force before SetDisplayMode.
    ''' </summary>
    Public Sub RestoreDisplayMode()
    End Sub

    Public Function CreateSurface(ByRef dd As DDSURFACEDESC2) As DirectDrawSurface7
        If (dd.ddsCaps.lCaps And CONST_DDSURFACECAPSFLAGS.DDSCAPS_PRIMARYSURFACE) = 0 Then
            Return New DirectDrawSurface7(Blank(dd.lWidth, dd.lHeight), Nothing)
        End If
        Dim primary As New DirectDrawSurface7(Blank(displaySize.Width, displaySize.Height), window)
        If dd.lBackBufferCount > 0 Then
            primary.backBuffer = New DirectDrawSurface7(Blank(displaySize.Width, displaySize.Height), Nothing)
        End If
        Return primary
    End Function

    ' Reads the BMP file, stretched to the described size; a missing file raises an error.
    Public Function CreateSurfaceFromFile(ByVal file As String, ByRef dd As DDSURFACEDESC2) As DirectDrawSurface7
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read), picture As New Bitmap(stream)
            Dim surface As New DirectDrawSurface7(Blank(dd.lWidth, dd.lHeight), Nothing)
            surface.Copy(New RECT With {.Right = dd.lWidth, .Bottom = dd.lHeight}, New DirectDrawSurface7(picture, Nothing), _
                         New RECT With {.Right = picture.Width, .Bottom = picture.Height}, False)
            Return surface
        End Using
    End Function

    ' A new surface is opaque black.
    Private Shared Function Blank(ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim image As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(Color.Black)
        End Using
        Return image
    End Function
End Class

Public Class DirectDrawSurface7
    Private ReadOnly image As Bitmap
    Private ReadOnly window As Control
    Friend backBuffer As DirectDrawSurface7
    Private keyAttributes As ImageAttributes
    Private foreColor As Color = Color.Black
    Private drawWidth As Integer = 1
    Private Shared ReadOnly textFont As New Font(FontFamily.GenericMonospace, 14, GraphicsUnit.Pixel)

    Friend Sub New(ByVal image As Bitmap, ByVal window As Control)
        Me.image = image
        Me.window = window
    End Sub

    ''' <summary>
    ''' The caps argument is ignored: any request gives the back buffer, or Nothing on a surface
    ''' made without one, where DirectDraw returns the attached surface matching the caps and raises
    ''' an error when none does.
    ''' </summary>
    Public Function GetAttachedSurface(ByRef caps As DDSCAPS2) As DirectDrawSurface7
        Return backBuffer
    End Function

    Public Sub GetSurfaceDesc(ByRef dd As DDSURFACEDESC2)
        dd.lWidth = image.Width
        dd.lHeight = image.Height
    End Sub

    Public Sub SetForeColor(ByVal color As Integer)
        foreColor = ColorTranslator.FromOle(color)
    End Sub

    ' Text is always drawn with a transparent background.
    Public Sub SetFontTransparency(ByVal b As Boolean)
    End Sub

    Public Sub SetDrawWidth(ByVal w As Integer)
        drawWidth = w
    End Sub

    ' Source pixels from low to high are skipped by keyed blits.
    Public Sub SetColorKey(ByVal flags As CONST_DDCKEYFLAGS, ByRef val As DDCOLORKEY)
        keyAttributes = New ImageAttributes
        keyAttributes.SetColorKey(Color.FromArgb(&HFF000000 Or val.low), Color.FromArgb(&HFF000000 Or val.high))
    End Sub

    Public Sub DrawLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Using g As Graphics = Graphics.FromImage(image), pen As New Pen(foreColor, drawWidth)
            g.DrawLine(pen, x1, y1, x2, y2)
        End Using
        Present()
    End Sub

    Public Sub DrawText(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal b As Boolean)
        Using g As Graphics = Graphics.FromImage(image), brush As New SolidBrush(foreColor)
            g.DrawString(text, textFont, brush, x, y)
        End Using
        Present()
    End Sub

    Public Function BltFast(ByVal dx As Integer, ByVal dy As Integer, ByVal ddS As DirectDrawSurface7, ByRef srcRect As RECT, ByVal trans As CONST_DDBLTFASTFLAGS) As Integer
        Dim destRect As New RECT With {.Left = dx, .Top = dy, .Right = dx + srcRect.Right - srcRect.Left, .Bottom = dy + srcRect.Bottom - srcRect.Top}
        Copy(destRect, ddS, srcRect, (trans And CONST_DDBLTFASTFLAGS.DDBLTFAST_SRCCOLORKEY) <> 0)
        Return 0
    End Function

    ' Scales the source rectangle into the destination rectangle.
    Public Function Blt(ByRef destRect As RECT, ByVal ddS As DirectDrawSurface7, ByRef srcRect As RECT, ByVal flags As CONST_DDBLTFLAGS) As Integer
        Copy(destRect, ddS, srcRect, (flags And CONST_DDBLTFLAGS.DDBLT_KEYSRC) <> 0)
        Return 0
    End Function

    ' Shows the back buffer on this primary surface.
    Public Sub Flip(ByVal flipTo As DirectDrawSurface7, ByVal flags As CONST_DDFLIPFLAGS)
        ' A DirectDraw flip swaps the front and back buffers. This stub instead copies the whole
        ' back buffer onto the primary surface, so the back buffer keeps its contents and frames
        ' stay wherever they were drawn.
        Dim r As New RECT With {.Right = image.Width, .Bottom = image.Height}
        Copy(r, backBuffer, r, False)
    End Sub

    Friend Sub Copy(ByVal destRect As RECT, ByVal source As DirectDrawSurface7, ByVal srcRect As RECT, ByVal keyed As Boolean)
        If destRect.Right <= destRect.Left Or destRect.Bottom <= destRect.Top Then Exit Sub
        If srcRect.Right <= srcRect.Left Or srcRect.Bottom <= srcRect.Top Then Exit Sub
        Using g As Graphics = Graphics.FromImage(image)
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            g.DrawImage(source.image, Rectangle.FromLTRB(destRect.Left, destRect.Top, destRect.Right, destRect.Bottom), _
                        srcRect.Left, srcRect.Top, srcRect.Right - srcRect.Left, srcRect.Bottom - srcRect.Top, _
                        GraphicsUnit.Pixel, If(keyed, source.keyAttributes, Nothing))
        End Using
        Present()
    End Sub

    ' What reaches the primary surface is drawn into its window.
    Private Sub Present()
        If window Is Nothing Then Exit Sub
        Using g As Graphics = window.CreateGraphics()
            g.DrawImageUnscaled(image, 0, 0)
        End Using
    End Sub
End Class

Public Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

Public Structure DDSCAPS2
    Public lCaps As CONST_DDSURFACECAPSFLAGS
End Structure

Public Structure DDSURFACEDESC2
    Public lFlags As CONST_DDSURFACEDESCFLAGS
    Public ddsCaps As DDSCAPS2
    Public lBackBufferCount As Integer
    Public lWidth As Integer
    Public lHeight As Integer
End Structure

' Pixel values as &HRRGGBB.
Public Structure DDCOLORKEY
    Public low As Integer
    Public high As Integer
End Structure

Public Enum CONST_DDSCLFLAGS
    DDSCL_FULLSCREEN = 1
    DDSCL_NORMAL = 8
    DDSCL_EXCLUSIVE = 16
    DDSCL_ALLOWMODEX = 64
End Enum

Public Enum CONST_DDSDMFLAGS
    DDSDM_DEFAULT = 0
End Enum

Public Enum CONST_DDSURFACEDESCFLAGS
    DDSD_CAPS = 1
    DDSD_HEIGHT = 2
    DDSD_WIDTH = 4
    DDSD_BACKBUFFERCOUNT = 32
End Enum

Public Enum CONST_DDSURFACECAPSFLAGS
    DDSCAPS_BACKBUFFER = 4
    DDSCAPS_COMPLEX = 8
    DDSCAPS_FLIP = 16
    DDSCAPS_OFFSCREENPLAIN = 64
    DDSCAPS_PRIMARYSURFACE = 512
End Enum

Public Enum CONST_DDCKEYFLAGS
    DDCKEY_SRCBLT = 8
End Enum

Public Enum CONST_DDBLTFASTFLAGS
    DDBLTFAST_SRCCOLORKEY = 1
    DDBLTFAST_WAIT = 16
End Enum

Public Enum CONST_DDBLTFLAGS
    DDBLT_WAIT = &H1000000
    DDBLT_KEYSRC = &H8000
End Enum

Public Enum CONST_DDFLIPFLAGS
    DDFLIP_WAIT = 1
End Enum
