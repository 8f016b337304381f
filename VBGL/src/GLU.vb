Imports System.Runtime.InteropServices

''' <summary>
''' The GLU calls and constants that VBGL's users need, from glu32.dll, and the gluw helpers.
''' </summary>
Public Module GLU

    ' Constants
    Public Const GLU_SMOOTH As UInteger = 100000UI
    Public Const GLU_FILL As UInteger = 100012UI
    Public Const GLU_OUTSIDE As UInteger = 100020UI

    ' Declarations
    Public Declare Sub gluCylinder Lib "glu32.dll" (ByVal quad As IntPtr, ByVal baseRadius As Double, ByVal topRadius As Double, ByVal height As Double, ByVal slices As Integer, ByVal stacks As Integer)
    Public Declare Sub gluDeleteQuadric Lib "glu32.dll" (ByVal quad As IntPtr)
    Public Declare Sub gluDisk Lib "glu32.dll" (ByVal quad As IntPtr, ByVal inner As Double, ByVal outer As Double, ByVal slices As Integer, ByVal loops As Integer)
    Public Declare Function gluNewQuadric Lib "glu32.dll" () As IntPtr
    Public Declare Sub gluPartialDisk Lib "glu32.dll" (ByVal quad As IntPtr, ByVal inner As Double, ByVal outer As Double, ByVal slices As Integer, ByVal loops As Integer, ByVal start As Double, ByVal sweep As Double)
    Public Declare Sub gluPerspective Lib "glu32.dll" (ByVal fovy As Double, ByVal aspect As Double, ByVal zNear As Double, ByVal zFar As Double)
    Public Declare Sub gluSphere Lib "glu32.dll" (ByVal quad As IntPtr, ByVal radius As Double, ByVal slices As Integer, ByVal stacks As Integer)

    ' Used by the helpers only
    Private Declare Function gluErrorString Lib "glu32.dll" (ByVal errorCode As UInteger) As IntPtr
    Private Declare Sub gluQuadricDrawStyle Lib "glu32.dll" (ByVal quad As IntPtr, ByVal draw As UInteger)
    Private Declare Sub gluQuadricNormals Lib "glu32.dll" (ByVal quad As IntPtr, ByVal normal As UInteger)
    Private Declare Sub gluQuadricOrientation Lib "glu32.dll" (ByVal quad As IntPtr, ByVal orientation As UInteger)
    Private Declare Sub gluQuadricTexture Lib "glu32.dll" (ByVal quad As IntPtr, ByVal texture As Byte)

    ' Helpers

    ''' <summary>
    ''' Sets how a quadric draws: its normals, texture coordinates on or off, orientation and style.
    ''' </summary>
    Public Sub gluwSetQuadric(ByVal quad As IntPtr, ByVal normals As UInteger, ByVal textureCoords As Boolean,
                              ByVal orientation As UInteger, ByVal drawStyle As UInteger)
        gluQuadricNormals(quad, normals)
        gluQuadricTexture(quad, If(textureCoords, CByte(GL_TRUE), CByte(GL_FALSE)))
        gluQuadricOrientation(quad, orientation)
        gluQuadricDrawStyle(quad, drawStyle)
    End Sub

    ''' <summary>
    ''' The text of a GL or GLU error code, or Nothing for a code that GLU does not know.
    ''' </summary>
    Public Function gluwErrorString(ByVal errorCode As UInteger) As String
        Return Marshal.PtrToStringAnsi(gluErrorString(errorCode))
    End Function

End Module
