Imports System.Runtime.InteropServices

''' <summary>
''' What the program exchanges with the logging program through WM_COPYDATA: the message, its
''' data block, the window handles and the command last sent.
''' </summary>
Module Hamlog
    Public Const WM_COPYDATA As Integer = &H4A

    ''' <summary>
    ''' dwData carries the command, lpData the text and cbData its length in bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As String
    End Structure

    Public str1 As String
    Public str2 As String
    Public Hwnd1 As Integer
    Public Hwnd2 As Integer
    Public cmmd As Integer

    ''' <summary>
    ''' The byte count of the text in the logging program's code page (932).
    ''' </summary>
    Public Function LenB(ByVal str As String) As Integer
        Return System.Text.Encoding.GetEncoding(932).GetByteCount(str)
    End Function
End Module
