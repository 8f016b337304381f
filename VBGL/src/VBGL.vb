Imports System.Runtime.InteropServices

'*************************************************
'
' VBGL.vb
'
' This module contains common definitions and
' temporary variable declarations used in VBGL.
'
'*************************************************

''' <summary>
''' These temporaries are module-wide, so every caller shares one copy. A value held across a call
''' that also uses them can be overwritten.
''' </summary>
Public Module VBGL

#Region "System Definitions"

    ' The names of the system specifications
    Friend Const OS_WIN32 As String = "windows"
    Friend Const OS_LINUX As String = "linux"
    Friend Const OS_MACOS As String = "mac"

    ' The target operating system type
    Friend Const TARGET_OS As String = OS_WIN32

#End Region 'System Definitions

#Region "Library Definitions"

    ' The maximum length of the temp arrays
    Friend Const MAX_TEMP_ARRAY As Integer = 16
    ' Temporary variables
    Friend tmpBoolean As Boolean
    Friend tmpSByte As SByte
    Friend tmpByte As Byte
    Friend tmpShort As Short
    Friend tmpUShort As UInt16
    Friend tmpInteger As Integer
    Friend tmpUInteger As UInt32
    Friend tmpSingle As Single
    Friend tmpDouble As Double
    Friend tmpIntPtr As IntPtr

    ' Temporary arrays
    Friend tmpBooleanV(MAX_TEMP_ARRAY - 1) As Boolean
    ''' <summary>
    ''' Like tmpBooleanV, each array is declared with upper bound MAX_TEMP_ARRAY - 1, giving 16
    ''' elements indexed 0 to 15.
    ''' </summary>
    Friend tmpSByteV(MAX_TEMP_ARRAY - 1) As SByte
    Friend tmpByteV(MAX_TEMP_ARRAY - 1) As Byte
    Friend tmpShortV(MAX_TEMP_ARRAY - 1) As Short
    Friend tmpUShortV(MAX_TEMP_ARRAY - 1) As UInt16
    Friend tmpIntegerV(MAX_TEMP_ARRAY - 1) As Integer
    Friend tmpUIntegerV(MAX_TEMP_ARRAY - 1) As UInt32
    Friend tmpSingleV(MAX_TEMP_ARRAY - 1) As Single
    Friend tmpDoubleV(MAX_TEMP_ARRAY - 1) As Double

#End Region 'Library Definitions

End Module
