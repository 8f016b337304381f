Imports System.Runtime.InteropServices

''' <summary>
''' Thin wrappers over the Win32 and WGL entry points. Handles are passed as IntPtr so the same code
''' works in 32-bit and 64-bit processes.
''' </summary>
Public Module Sys

    Private Const PFD_DOUBLEBUFFER As Short = &H1S                     ' Using double buffering
    Private Const PFD_STEREO As Short = &H2S                           ' Using stereo ( not necessary set )
    Private Const PFD_DRAW_TO_WINDOW As Short = &H4S                   ' Support onscreen draw
    Private Const PFD_DRAW_TO_BITMAP As Short = &H8S                   ' Support offscreen draw
    Private Const PFD_SUPPORT_GDI As Short = &H10S                     ' Support GDI
    Private Const PFD_SUPPORT_OPENGL As Short = &H20S                  ' Support OpenGL
    Private Const PFD_GENERIC_FORMAT As Short = &H40S                  ' Supports Generic Format? ( not necessary set )
    Private Const PFD_NEED_PALETTE As Short = &H80S                    ' The pixel format accelerated? ( not necessary set )
    Private Const PFD_NEED_SYSTEM_PALETTE As Short = &H100S            ' Is The System Palet supported? ( not necessary set )
    Private Const PFD_SWAP_EXCHANGE As Short = &H200S                  ' No idea, but i think it enables Bufferswapping
    Private Const PFD_SWAP_COPY As Short = &H400S                      ' Uses Copyswapping
    Private Const PFD_SWAP_LAYER_BUFFERS As Short = &H800S             ' Uses Layerswapping
    Private Const PFD_GENERIC_ACCELERATED As Short = &H1000S           ' No idea, but it should be always set
    Private Const PFD_SUPPORT_DIRECTDRAW As Short = &H2000S            ' Suppport DirectDraw
    ''' <summary>
    ''' These are layer plane numbers, not bit flags. Do not OR them into dwFlags.
    ''' </summary>
    Private Const PFD_MAIN_PLANE As Short = 0S                         ' The plane if not using overlay or underlay
    Private Const PFD_OVERLAY_PLANE As Short = 1S                      ' The overlay plane
    Private Const PFD_UNDERLAY_PLANE As Short = -1S                    ' The underlay plane
    ''' <summary>
    ''' These DONTCARE values sit above bit 15, so they cannot be Short like the flags above.
    ''' </summary>
    Private Const PFD_DEPTH_DONTCARE As Long = &H20000000L
    Private Const PFD_DOUBLEBUFFER_DONTCARE As Long = &H40000000L
    Private Const PFD_STEREO_DONTCARE As Long = &H80000000
    Private Const PFD_TYPE_RGBA As Short = 0S                          ' Uses an RGBA type system
    Private Const PFD_TYPE_COLORINDEX As Short = 1S                    ' Uses an ColorIndex type

    ''' <summary>
    ''' VB structures are laid out sequentially by default, so field order and widths here are the
    ''' native layout: 2+2+4 bytes, then 20 single bytes, then three UInt32 masks, 40 bytes in all.
    ''' Reordering or retyping any field breaks that layout.
    ''' </summary>
    Private Structure PIXELFORMATDESCRIPTOR
        Public nSize As UInt16                    'The size of this data structure
        Public nVersion As UInt16                 'The version of this data structure
        Public dwFlags As UInt32                  'A set of bit flags
        Public iPixelType As Byte                 'The type of pixel data (PFD_TYPE_RGBA or PFD_TYPE_COLORINDEX)
        Public cColorBits As Byte                 'The number of color bitplanes in a color buffer
        Public cRedBits As Byte
        Public cRedShift As Byte
        Public cGreenBits As Byte
        Public cGreenShift As Byte
        Public cBlueBits As Byte
        Public cBlueShift As Byte
        Public cAlphaBits As Byte
        Public cAlphaShift As Byte
        Public cAccumBits As Byte
        Public cAccumRedBits As Byte
        Public cAccumGreenBits As Byte
        Public cAccumBlueBits As Byte
        Public cAccumAlphaBits As Byte
        Public cDepthBits As Byte
        Public cStencilBits As Byte
        Public cAuxBuffers As Byte
        Public iLayerType As Byte
        Public bReserved As Byte
        Public dwLayerMask As UInt32
        Public dwVisibleMask As UInt32
        Public dwDamageMask As UInt32
    End Structure

    Private Structure GLYPHMETRICSFLOAT
        Public gmfBlackBoxX As Single
        Public gmfBlackBoxY As Single
        Public gmfCellIncX As Single
        Public gmfCellIncY As Single
    End Structure

    Private Structure POINTFLOAT
        Public x As Single
        Public y As Single
    End Structure

    ' wgl Constants
    Private Const WGL_FONT_LINES As Short = &H0S
    Private Const WGL_FONT_POLYGONS As Short = &H1S

    ' Declarations
    Private Declare Function GetPixelFormat Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer

    ''' <summary>
    ''' Returns the format of the device that best matches ppfd, or 0 when none does.
    ''' </summary>
    Private Declare Function ChoosePixelFormat Lib "gdi32.dll" (ByVal hdc As IntPtr, ByRef ppfd As PIXELFORMATDESCRIPTOR) As Integer

    Private Declare Function SetPixelFormat Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal format As Integer, ByRef ppfd As PIXELFORMATDESCRIPTOR) As Boolean

    ' wgl Extension Procedures

    Private Declare Function wglCreateContext Lib "opengl32.dll" (ByVal hdc As IntPtr) As IntPtr

    Private Declare Function wglDeleteContext Lib "opengl32.dll" (ByVal hglrc As IntPtr) As Boolean

    Private Declare Function wglGetCurrentContext Lib "opengl32.dll" () As IntPtr

    Private Declare Function wglGetCurrentDC Lib "opengl32.dll" () As IntPtr

    Private Declare Function wglMakeCurrent Lib "opengl32.dll" (ByVal hdc As IntPtr, ByVal hglrc As IntPtr) As Boolean

    Private Declare Function wglSwapBuffers Lib "opengl32.dll" (ByVal hdc As IntPtr) As Boolean

    Private Declare Function wglShareLists Lib "opengl32.dll" (ByVal hglrc1 As IntPtr, ByVal hglrc2 As IntPtr) As Boolean

    ''' <summary>
    ''' The ANSI variant. It builds count display lists from listBase, one for each character code
    ''' from first, and needs a current context.
    ''' </summary>
    Private Declare Function wglUseFontBitmaps Lib "opengl32.dll" Alias "wglUseFontBitmapsA" (ByVal hdc As IntPtr, ByVal first As UInteger, ByVal count As UInteger, ByVal listBase As UInteger) As Boolean

    ''' <summary>
    ''' Returns IntPtr.Zero when the name is not found. Results are only meaningful while a context
    ''' is current.
    ''' </summary>
    Private Declare Function wglGetProcAddress Lib "opengl32.dll" (ByVal lpszProc As String) As IntPtr

    Private Declare Function CallWindowProc Lib "user32.dll" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' The returned DC is the handle that swCreateContext, swSetContext and swSwapBuffers expect.
    ''' </summary>
    Private Declare Function GetDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr

    Public Function swGetDevice(ByVal hWnd As IntPtr) As IntPtr
        Return GetDC(hWnd)
    End Function

    ''' <summary>
    ''' Chooses and sets an RGBA pixel format that draws OpenGL to the window, double buffered when
    ''' asked, with 24 colour and 16 depth bits. Returns False when no format fits or it can't be
    ''' set; swCreateContext needs it set first.
    ''' </summary>
    Public Function swChoosePixelFormat(ByVal hDC As IntPtr, ByVal DoubleBuffered As Boolean) As Boolean
        Dim pfd As PIXELFORMATDESCRIPTOR
        Dim Format As Integer

        pfd.nSize = Marshal.SizeOf(pfd)
        pfd.nVersion = 1
        pfd.dwFlags = PFD_DRAW_TO_WINDOW Or PFD_SUPPORT_OPENGL Or If(DoubleBuffered, PFD_DOUBLEBUFFER, 0S)
        pfd.iPixelType = PFD_TYPE_RGBA
        pfd.cColorBits = 24
        pfd.cDepthBits = 16
        pfd.iLayerType = PFD_MAIN_PLANE

        Format = ChoosePixelFormat(hDC, pfd)
        If Format = 0 Then Return False
        Return SetPixelFormat(hDC, Format, pfd)
    End Function

    ''' <summary>
    ''' Returns IntPtr.Zero on failure, which includes a DC whose pixel format has not yet been set.
    ''' </summary>
    Public Function swCreateContext(hDC As IntPtr) As IntPtr
        Return wglCreateContext(hDC)
    End Function

    Public Function swGetContext() As IntPtr
        Return wglGetCurrentContext()
    End Function

    ''' <summary>
    ''' Passing IntPtr.Zero as hGLRC releases the calling thread's current context.
    ''' </summary>
    Public Function swSetContext(hDC As IntPtr, hGLRC As IntPtr) As Boolean
        Return wglMakeCurrent(hDC, hGLRC)
    End Function

    Public Function swSwapBuffers(hDC As IntPtr) As Boolean
        Return wglSwapBuffers(hDC)
    End Function

    ''' <summary>
    ''' The context is released before it is deleted. If releasing fails, this returns False and the
    ''' context is left alive.
    ''' </summary>
    Public Function swDestroyContext(hDC As IntPtr, hGLRC As IntPtr) As Boolean
        If wglMakeCurrent(hDC, IntPtr.Zero) = False Then Return False
        Return wglDeleteContext(hGLRC)
    End Function

End Module
