Imports System.Runtime.InteropServices

Namespace VISA

''' <summary>
''' VISA library declarations (visa32.dll). Sessions and statuses are 32-bit values; 0 is
''' success.
''' </summary>
Friend Module API

    ''' <summary>
    ''' The new resource manager session comes back through Session.
    ''' </summary>
    Friend Declare Function viOpenDefaultRM Lib "visa32.dll" (ByRef Session As Integer) As Integer
    ''' <summary>
    ''' Desc points to caller-allocated unmanaged memory that receives the first matching resource
    ''' string, and FindList and RetCount are then used to step through the rest with viFindNext.
    ''' </summary>
    Friend Declare Function viFindRsrc Lib "visa32.dll" (ByVal Session As Integer, ByVal Expr As String, ByRef FindList As Integer, ByRef RetCount As Integer, ByVal Desc As IntPtr) As Integer
    Friend Declare Function viFindNext Lib "visa32.dll" (ByVal FindList As Integer, ByVal Desc As IntPtr) As Integer
    Friend Declare Function viOpen Lib "visa32.dll" (ByVal Session As Integer, ByVal Desc As String, ByVal Mode As Integer, ByVal Timeout As Integer, ByRef Vi As Integer) As Integer
    Friend Declare Function viClose Lib "visa32.dll" (ByVal Vi As Integer) As Integer
    ''' <summary>
    ''' Buffer is unmanaged memory that the caller allocates and frees, and RetCount gives the
    ''' number of bytes actually stored in it.
    ''' </summary>
    Friend Declare Function viRead Lib "visa32.dll" (ByVal Vi As Integer, ByVal Buffer As IntPtr, ByVal Count As Integer, ByRef RetCount As Integer) As Integer
    ''' <summary>
    ''' A Declare without a charset marshals Buffer as ANSI.
    ''' </summary>
    Friend Declare Function viWrite Lib "visa32.dll" (ByVal Vi As Integer, ByVal Buffer As String, ByVal Count As Integer, ByRef RetCount As Integer) As Integer

End Module

End Namespace
