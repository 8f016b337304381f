Imports System.Runtime.InteropServices

''' <summary>
''' The OpenGL 1.1 calls and constants that VBGL's users need, from opengl32.dll, and the glw
''' helpers that wrap the calls taking pointers. The helpers share the temporaries of the VBGL
''' module.
''' </summary>
Public Module GL

    ' Constants
    Public Const GL_ALL_ATTRIB_BITS As UInteger = &HFFFFFFFFUI
    ''' <summary>
    ''' Each value is the one the OpenGL 1.1 headers give the name, held as UInteger to match the
    ''' GLenum and GLbitfield parameters declared below.
    ''' </summary>
    Public Const GL_BACK As UInteger = &H405UI
    ''' <summary>
    ''' Pixel data whose bytes run blue, green, red, the order of a 24-bit GDI+ bitmap; it comes
    ''' from an extension rather than from core 1.1.
    ''' </summary>
    Public Const GL_BGR_EXT As UInteger = &H80E0UI
    Public Const GL_BLEND As UInteger = &HBE2UI
    Public Const GL_CCW As UInteger = &H901UI
    Public Const GL_CLAMP As UInteger = &H2900UI
    ''' <summary>
    ''' Buffer bits are ORed into one glClear mask, so ReDraw's colour and depth pair gives
    ''' &amp;H4100.
    ''' </summary>
    Public Const GL_COLOR_BUFFER_BIT As UInteger = &H4000UI
    Public Const GL_COMPILE As UInteger = &H1300UI
    Public Const GL_CULL_FACE As UInteger = &HB44UI
    Public Const GL_DEPTH_BUFFER_BIT As UInteger = &H100UI
    Public Const GL_DEPTH_TEST As UInteger = &HB71UI
    Public Const GL_EXTENSIONS As UInteger = &H1F03UI
    Public Const GL_FALSE As UInteger = 0UI
    Public Const GL_LEQUAL As UInteger = &H203UI
    ''' <summary>
    ''' Equal to GL_COLOR_BUFFER_BIT, which does no harm because one names a light and the other a
    ''' clear bit. Light n is GL_LIGHT0 + n, so GL_LIGHT1 is one more, and n stays below the count
    ''' glwGetInteger(GL_MAX_LIGHTS) returns.
    ''' </summary>
    Public Const GL_LIGHT0 As UInteger = &H4000UI
    Public Const GL_LIGHT1 As UInteger = &H4001UI
    Public Const GL_LIGHTING As UInteger = &HB50UI
    Public Const GL_LIGHT_MODEL_AMBIENT As UInteger = &HB53UI
    Public Const GL_LIGHT_MODEL_LOCAL_VIEWER As UInteger = &HB51UI
    Public Const GL_LIGHT_MODEL_TWO_SIDE As UInteger = &HB52UI
    Public Const GL_LINEAR As UInteger = &H2601UI
    Public Const GL_LINE_SMOOTH As UInteger = &HB20UI
    Public Const GL_LINE_SMOOTH_HINT As UInteger = &HC52UI
    ''' <summary>
    ''' Limits read with glwGetInteger; each answers with one integer, such as how many lights exist
    ''' or how deep glPushMatrix may nest under each matrix mode.
    ''' </summary>
    Public Const GL_MAX_LIGHTS As UInteger = &HD31UI
    Public Const GL_MAX_MODELVIEW_STACK_DEPTH As UInteger = &HD36UI
    Public Const GL_MAX_PIXEL_MAP_TABLE As UInteger = &HD34UI
    Public Const GL_MAX_PROJECTION_STACK_DEPTH As UInteger = &HD38UI
    Public Const GL_MAX_TEXTURE_STACK_DEPTH As UInteger = &HD39UI
    Public Const GL_MODELVIEW As UInteger = &H1700UI
    Public Const GL_MODULATE As UInteger = &H2100UI
    Public Const GL_NICEST As UInteger = &H1102UI
    Public Const GL_ONE_MINUS_SRC_ALPHA As UInteger = &H303UI
    Public Const GL_PERSPECTIVE_CORRECTION_HINT As UInteger = &HC50UI
    Public Const GL_POINT_SMOOTH As UInteger = &HB10UI
    Public Const GL_POINT_SMOOTH_HINT As UInteger = &HC51UI
    Public Const GL_POLYGON_SMOOTH As UInteger = &HB41UI
    Public Const GL_PROJECTION As UInteger = &H1701UI
    ''' <summary>
    ''' DrawInfoQuad and DrawNumber give glBegin this mode, so every four vertices before glEnd make
    ''' one quad; DrawNumber's loop over N digits sends 4N vertices.
    ''' </summary>
    Public Const GL_QUADS As UInteger = &H7UI
    Public Const GL_RENDERER As UInteger = &H1F01UI
    Public Const GL_REPEAT As UInteger = &H2901UI
    ''' <summary>
    ''' glTexImage2D declares internalformat as Integer, so under Option Strict On a caller must
    ''' convert this UInteger before passing it.
    ''' </summary>
    Public Const GL_RGB8 As UInteger = &H8051UI
    Public Const GL_SMOOTH As UInteger = &H1D01UI
    Public Const GL_SRC_ALPHA As UInteger = &H302UI
    Public Const GL_TEXTURE_2D As UInteger = &HDE1UI
    Public Const GL_TEXTURE_ENV As UInteger = &H2300UI
    Public Const GL_TEXTURE_ENV_MODE As UInteger = &H2200UI
    Public Const GL_TEXTURE_MAG_FILTER As UInteger = &H2800UI
    Public Const GL_TEXTURE_MIN_FILTER As UInteger = &H2801UI
    Public Const GL_TEXTURE_WRAP_S As UInteger = &H2802UI
    Public Const GL_TEXTURE_WRAP_T As UInteger = &H2803UI
    Public Const GL_TRIANGLES As UInteger = &H4UI
    Public Const GL_TRUE As UInteger = 1UI
    ''' <summary>
    ''' Rows of unpacked pixels start on multiples of this alignment, four bytes unless
    ''' glPixelStorei changes it; a row 5 pixels wide at 3 bytes each is 15 bytes and would be read
    ''' as if padded to 16.
    ''' </summary>
    Public Const GL_UNPACK_ALIGNMENT As UInteger = &HCF5UI
    Public Const GL_UNSIGNED_BYTE As UInteger = &H1401UI
    Public Const GL_VENDOR As UInteger = &H1F00UI
    Public Const GL_VERSION As UInteger = &H1F02UI

    ' Used by the helpers only
    Private Const GL_AMBIENT As UInteger = &H1200UI
    ''' <summary>
    ''' Light and material names that only glwLight and glwMaterial pass, together with the private
    ''' pointer-taking calls further down.
    ''' </summary>
    Private Const GL_DIFFUSE As UInteger = &H1201UI
    Private Const GL_SPECULAR As UInteger = &H1202UI
    Private Const GL_POSITION As UInteger = &H1203UI
    Private Const GL_SHININESS As UInteger = &H1601UI
    Private Const GL_FRONT_AND_BACK As UInteger = &H408UI

    ' Declarations
    Public Declare Sub glBegin Lib "opengl32.dll" (ByVal mode As UInteger)
    Public Declare Sub glBindTexture Lib "opengl32.dll" (ByVal target As UInteger, ByVal texture As UInteger)
    Public Declare Sub glBlendFunc Lib "opengl32.dll" (ByVal sfactor As UInteger, ByVal dfactor As UInteger)
    ''' <summary>
    ''' Runs a list compiled between glNewList with GL_COMPILE and glEndList; the number must be one
    ''' that glGenLists handed out.
    ''' </summary>
    Public Declare Sub glCallList Lib "opengl32.dll" (ByVal list As UInteger)
    Public Declare Sub glClear Lib "opengl32.dll" (ByVal mask As UInteger)
    Public Declare Sub glClearColor Lib "opengl32.dll" (ByVal red As Single, ByVal green As Single, ByVal blue As Single, ByVal alpha As Single)
    Public Declare Sub glClearDepth Lib "opengl32.dll" (ByVal depth As Double)
    Public Declare Sub glColor4d Lib "opengl32.dll" (ByVal red As Double, ByVal green As Double, ByVal blue As Double, ByVal alpha As Double)
    Public Declare Sub glCullFace Lib "opengl32.dll" (ByVal mode As UInteger)
    ''' <summary>
    ''' Frees range lists numbered from list upward, the block that a glGenLists(range) call
    ''' returned.
    ''' </summary>
    Public Declare Sub glDeleteLists Lib "opengl32.dll" (ByVal list As UInteger, ByVal range As Integer)
    ''' <summary>
    ''' textures is the first of n names, read onward from there.
    ''' </summary>
    Public Declare Sub glDeleteTextures Lib "opengl32.dll" (ByVal n As Integer, ByRef textures As UInteger)
    Public Declare Sub glDepthFunc Lib "opengl32.dll" (ByVal func As UInteger)
    Public Declare Sub glDisable Lib "opengl32.dll" (ByVal cap As UInteger)
    Public Declare Sub glEnable Lib "opengl32.dll" (ByVal cap As UInteger)
    Public Declare Sub glEnd Lib "opengl32.dll" ()
    Public Declare Sub glEndList Lib "opengl32.dll" ()
    Public Declare Sub glFrontFace Lib "opengl32.dll" (ByVal mode As UInteger)
    ''' <summary>
    ''' Returns the first of range consecutive unused list numbers, or 0 when no such block exists,
    ''' so 0 is never a valid list.
    ''' </summary>
    Public Declare Function glGenLists Lib "opengl32.dll" (ByVal range As Integer) As UInteger
    ''' <summary>
    ''' The n new names are written from textures onward.
    ''' </summary>
    Public Declare Sub glGenTextures Lib "opengl32.dll" (ByVal n As Integer, ByRef textures As UInteger)
    ''' <summary>
    ''' Returns one recorded error and clears it, or 0 when none is left; calling until it gives 0
    ''' drains every pending error.
    ''' </summary>
    Public Declare Function glGetError Lib "opengl32.dll" () As UInteger
    Public Declare Sub glHint Lib "opengl32.dll" (ByVal target As UInteger, ByVal mode As UInteger)
    ''' <summary>
    ''' params is the first of the four values, read onward from there.
    ''' </summary>
    Public Declare Sub glLightModelfv Lib "opengl32.dll" (ByVal pname As UInteger, ByRef params As Single)
    Public Declare Sub glLightModeli Lib "opengl32.dll" (ByVal pname As UInteger, ByVal param As Integer)
    Public Declare Sub glLoadIdentity Lib "opengl32.dll" ()
    ''' <summary>
    ''' Chooses which matrix later glLoadIdentity, glOrtho, glTranslated and glRotated calls change.
    ''' </summary>
    Public Declare Sub glMatrixMode Lib "opengl32.dll" (ByVal mode As UInteger)
    Public Declare Sub glNewList Lib "opengl32.dll" (ByVal list As UInteger, ByVal mode As UInteger)
    Public Declare Sub glNormal3d Lib "opengl32.dll" (ByVal nx As Double, ByVal ny As Double, ByVal nz As Double)
    Public Declare Sub glOrtho Lib "opengl32.dll" (ByVal left As Double, ByVal right As Double, ByVal bottom As Double, ByVal top As Double, ByVal zNear As Double, ByVal zFar As Double)
    Public Declare Sub glPixelStorei Lib "opengl32.dll" (ByVal pname As UInteger, ByVal param As Integer)
    ''' <summary>
    ''' Each push must be matched by one pop in the same context; attribute and matrix pushes use
    ''' separate stacks, so their pairs may nest in either order.
    ''' </summary>
    Public Declare Sub glPopAttrib Lib "opengl32.dll" ()
    Public Declare Sub glPopMatrix Lib "opengl32.dll" ()
    Public Declare Sub glPushAttrib Lib "opengl32.dll" (ByVal mask As UInteger)
    Public Declare Sub glPushMatrix Lib "opengl32.dll" ()
    Public Declare Sub glRotated Lib "opengl32.dll" (ByVal angle As Double, ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Public Declare Sub glShadeModel Lib "opengl32.dll" (ByVal mode As UInteger)
    Public Declare Sub glTexCoord2d Lib "opengl32.dll" (ByVal s As Double, ByVal t As Double)
    Public Declare Sub glTexEnvi Lib "opengl32.dll" (ByVal target As UInteger, ByVal pname As UInteger, ByVal param As Integer)
    ''' <summary>
    ''' pixels points to unmanaged image data that is read during the call, so memory such as a
    ''' locked bitmap's Scan0 has to stay valid only until it returns.
    ''' </summary>
    Public Declare Sub glTexImage2D Lib "opengl32.dll" (ByVal target As UInteger, ByVal level As Integer, ByVal internalformat As Integer, ByVal width As Integer, ByVal height As Integer, ByVal border As Integer, ByVal format As UInteger, ByVal type As UInteger, ByVal pixels As IntPtr)
    Public Declare Sub glTexParameteri Lib "opengl32.dll" (ByVal target As UInteger, ByVal pname As UInteger, ByVal param As Integer)
    ''' <summary>
    ''' Multiplies the current matrix, so DrawGamePlay wraps each call in glPushMatrix and
    ''' glPopMatrix to keep one brick's offset from adding to the next.
    ''' </summary>
    Public Declare Sub glTranslated Lib "opengl32.dll" (ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Public Declare Sub glVertex2d Lib "opengl32.dll" (ByVal x As Double, ByVal y As Double)
    Public Declare Sub glVertex3d Lib "opengl32.dll" (ByVal x As Double, ByVal y As Double, ByVal z As Double)
    Public Declare Sub glViewport Lib "opengl32.dll" (ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)

    ' Used by the helpers only
    Private Declare Function glGetString Lib "opengl32.dll" (ByVal name As UInteger) As IntPtr
    ''' <summary>
    ''' A ByRef array element passes its address, so GL reads or writes from that element onward;
    ''' keeping these private leaves the helpers as the only callers, each passing a shared
    ''' temporary's first element.
    ''' </summary>
    Private Declare Sub glGetIntegerv Lib "opengl32.dll" (ByVal pname As UInteger, ByRef params As Integer)
    Private Declare Sub glLightfv Lib "opengl32.dll" (ByVal light As UInteger, ByVal pname As UInteger, ByRef params As Single)
    Private Declare Sub glMaterialf Lib "opengl32.dll" (ByVal face As UInteger, ByVal pname As UInteger, ByVal param As Single)
    Private Declare Sub glMaterialfv Lib "opengl32.dll" (ByVal face As UInteger, ByVal pname As UInteger, ByRef params As Single)

    ' Helpers

    ''' <summary>
    ''' A GL string such as GL_VENDOR, or Nothing where GL gives none (no current context, or an
    ''' unknown name).
    ''' </summary>
    Public Function glwGetString(ByVal name As UInteger) As String
        ' PtrToStringAnsi copies the text up to its terminating zero, so the pointer, which GL
        ' owns, is neither kept nor freed.
        Return Marshal.PtrToStringAnsi(glGetString(name))
    End Function

    ''' <summary>
    ''' The first integer that glGetIntegerv gives for pname. Room is left for the longest answer.
    ''' </summary>
    Public Function glwGetInteger(ByVal pname As UInteger) As Integer
        ' Cleared first so a pname GL rejects, which leaves the buffer untouched, returns 0 rather
        ' than an earlier call's value.
        tmpIntegerV(0) = 0
        glGetIntegerv(pname, tmpIntegerV(0))
        ' Only the first value comes back, so a pname that answers with several values yields just
        ' its first.
        Return tmpIntegerV(0)
    End Function

    ''' <summary>
    ''' Sets a light's position and colours. A positional light sits at x, y, z (w = 1); otherwise
    ''' it shines from that direction (w = 0). The position is taken through the current modelview.
    ''' </summary>
    Public Sub glwLight(ByVal light As UInteger, ByVal x As Single, ByVal y As Single, ByVal z As Single,
                        ByVal ambientR As Single, ByVal ambientG As Single, ByVal ambientB As Single,
                        ByVal diffuseR As Single, ByVal diffuseG As Single, ByVal diffuseB As Single,
                        ByVal specularR As Single, ByVal specularG As Single, ByVal specularB As Single,
                        ByVal Positional As Boolean)
        ' w comes from Positional: PreDraw's 0.5, -0.5, 1 with False becomes (0.5, -0.5, 1, 0), a
        ' light infinitely far along that direction, so distance never dims it.
        SetSingleV(x, y, z, If(Positional, 1.0F, 0.0F))
        glLightfv(light, GL_POSITION, tmpSingleV(0))
        ' Each fill must be read by its glLightfv before the next SetSingleV overwrites the shared
        ' buffer, so fill and call stay paired in this order. Light colours get alpha 1: PreDraw's
        ' ambient 0.3 becomes (0.3, 0.3, 0.3, 1).
        SetSingleV(ambientR, ambientG, ambientB, 1.0F)
        glLightfv(light, GL_AMBIENT, tmpSingleV(0))
        SetSingleV(diffuseR, diffuseG, diffuseB, 1.0F)
        glLightfv(light, GL_DIFFUSE, tmpSingleV(0))
        SetSingleV(specularR, specularG, specularB, 1.0F)
        glLightfv(light, GL_SPECULAR, tmpSingleV(0))
    End Sub

    ''' <summary>
    ''' Sets the material of both faces; alpha goes with every colour.
    ''' </summary>
    Public Sub glwMaterial(ByVal ambientR As Single, ByVal ambientG As Single, ByVal ambientB As Single,
                           ByVal diffuseR As Single, ByVal diffuseG As Single, ByVal diffuseB As Single,
                           ByVal specularR As Single, ByVal specularG As Single, ByVal specularB As Single,
                           ByVal shininess As Single, ByVal alpha As Single)
        ' With lighting on, the lit colour's alpha is the diffuse alpha, so an alpha below 1 shows
        ' through only where GL_BLEND is enabled with GL_SRC_ALPHA and GL_ONE_MINUS_SRC_ALPHA.
        SetSingleV(ambientR, ambientG, ambientB, alpha)
        glMaterialfv(GL_FRONT_AND_BACK, GL_AMBIENT, tmpSingleV(0))
        SetSingleV(diffuseR, diffuseG, diffuseB, alpha)
        glMaterialfv(GL_FRONT_AND_BACK, GL_DIFFUSE, tmpSingleV(0))
        SetSingleV(specularR, specularG, specularB, alpha)
        glMaterialfv(GL_FRONT_AND_BACK, GL_SPECULAR, tmpSingleV(0))
        ' Shininess is one value, so it goes by value without the buffer; GL accepts 0 to 128 and
        ' records GL_INVALID_VALUE for anything else.
        glMaterialf(GL_FRONT_AND_BACK, GL_SHININESS, shininess)
    End Sub

    ''' <summary>
    ''' Fills the first four tmpSingleV elements. Pass tmpSingleV(0) itself ByRef, so that the call
    ''' reads the four in place.
    ''' </summary>
    Private Sub SetSingleV(ByVal v0 As Single, ByVal v1 As Single, ByVal v2 As Single, ByVal v3 As Single)
        ' Nothing between this fill and the GL call that reads it may touch tmpSingleV, or GL
        ' would read other values.
        tmpSingleV(0) = v0
        tmpSingleV(1) = v1
        tmpSingleV(2) = v2
        tmpSingleV(3) = v3
    End Sub

End Module
