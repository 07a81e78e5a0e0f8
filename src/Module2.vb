' Declares the native log-database entry points and window-message helpers the program calls, the
' structures and globals those calls fill, and loaders for callsign and LoTW lists kept in text
' files under strPath. Handle structures are module-level globals whose byte arrays must be
' allocated by Initialize before a DLL call receives them by reference. The two manager-list
' readers split each comma line into the parallel lists ary_thw_callsign and ary_mng_callsign. The
' LoTW routines download a page to pull its update date into settings and the form title, download
' the user list, and read it line by line into lotw_user_txt_ary. In every loader, a line with
' double-byte characters or an exception shows a message and calls Application.Exit.
Option Strict Off
Option Explicit On

Imports System.IO

Module Module2

    ''' <summary>
    ''' Passed ByRef to the dbf_ functions, so the DLL reads and writes these fields in place; the
    ''' MarshalAs sizes fix the byte arrays' lengths in the unmanaged layout.
    ''' </summary>
    Public Structure DbfHandle
        <VBFixedArray(4), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4)> Public LastUpdate() As Byte
        Public Rcount As Integer
        Public hsize As Integer
        Public RecordNumber As Integer
        Public FileHandle As Integer
        <VBFixedArray(260), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=260)> Public Temp() As Byte 'DBFTmp ï÷î≠
        ''' <summary>
        ''' In a new structure, LastUpdate and Temp are Nothing until this runs, so call it before
        ''' handing the structure to the DLL.
        ''' </summary>
        Public Sub Initialize()
            ReDim LastUpdate(4)
            ReDim Temp(260)
        End Sub
    End Structure

    Public Dbf As DbfHandle

    '=====
    ' HAMLOG50.DLL ÇÃÇ›Ç≈égópâ¬î\Ç»ç\ë¢ëÃ (TidxhÇçÌèúÇµÇ»Ç¢Ç≈Ç≠ÇæÇ≥Ç¢ÅB)

    '----
    ' 50ÉoÅ[ÉWÉáÉìílÇ∂Ç·Ç»Ç¢
    '----
    Public Structure IndexHandle
        Public Position As Integer            ' with DllImport32.pas  Integer->Longint
        Public FileHandle As Integer         ' with DllImport32.pas  Integer->Longint
        <VBFixedArray(260), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=260)> Public Temp() As Byte
        Public Sub Initialize()
            ReDim Temp(260)
        End Sub

    End Structure
    ''' <summary>
    ''' One shared IndexHandle for the idx_ calls: idx_open fills it, idx_search and idx_next work
    ''' through it, and idx_close releases it.
    ''' </summary>
    Public THindx As IndexHandle

    Public log As TThLog
    ''' <summary>
    ''' An opaque block of bytes whose layout is left to the Vidx_ functions, which get it ByRef.
    ''' </summary>
    Public Structure TThLog
        <VBFixedArray(3927), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3927)> Public QsoData() As Byte
        Public Sub Initialize()
            ReDim QsoData(3927)
        End Sub

    End Structure

    Public DbsCallDX As Byte ' Dbsearch ãNìÆéûÇ…égÇ§ÅiÉRÅ[ÉãÉTÉCÉìåüçıópÅj

    Public hamlog_exe_flag As Integer


    'Windows Msssage Define all
    '  Define posted from WinRelay
    Public CopyData As Hamlog.COPYDATASTRUCT


    '  Messase BdCastCommand
    Public Const THW_ENTER As Integer = &H10000
    Public Const THW_SAVEBOX_ON As Integer = &H40000
    Public Const THW_SAVEBOX_OFF As Integer = &H80000
    Public Const THW_APPLIHWND As Integer = &H100000
    Public Const THW_RMKS_RIGHT As Integer = &H20
    Public Const THW_RMKS_LEFT As Integer = &H40
    Public Const THW_SHUUSEI_WIN As Integer = &H200000 'HAMLOGèCê≥âÊñ 
    Public Const THW_SHUUSEIWIN4 As Integer = &H400000 'HAMLOGèCê≥âÊñ 4

    ' Windows Msssage Define all
    'Register MessagaeÇÕItemdataÇ…ïœçX
    'Msg     ID==WPARAM
    'Command HWND==LPARAM
    'Use 32 bit version FindWindow
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="FindWindow")> Public Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As System.IntPtr
    End Function

    ''' <summary>
    ''' lParam is ByRef, so the COPYDATASTRUCT is passed to the window as a pointer to the
    ''' structure.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> Public Function SendMessage(ByVal hWnd As System.IntPtr, ByVal Msg As Integer, ByVal wParam As System.IntPtr, ByRef lParam As Hamlog.COPYDATASTRUCT) As System.IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetForegroundWindow")> Public Function SetForegroundWindow(ByVal wnd As Integer) As System.IntPtr
    End Function

    ''' <summary>
    ''' VBFixedString keeps this at 256 characters in fixed-length contexts, padding shorter values
    ''' and truncating longer ones.
    ''' </summary>
    <VBFixedString(256)> Public cbuff As String 'Í ListViewSendMessage
    Public got_mng As String
    Public got_mng_Len As Integer
    Public set_mng_rmks As String


    'pInvoke32.pas 2008.0124
    Public Declare Function GetThdllVersion Lib "Hamlog50.dll" () As Integer
    ''' <summary>
    ''' d is filled in place on open; the same handle then goes to dbf_rcount, dbf_read and
    ''' dbf_close.
    ''' </summary>
    Public Declare Function dbf_open Lib "Hamlog50.dll" (ByVal s As String, ByRef d As DbfHandle) As Integer
    Public Declare Sub dbf_close Lib "Hamlog50.dll" (ByRef d As DbfHandle)
    Public Declare Function dbf_rcount Lib "Hamlog50.dll" (ByRef d As DbfHandle) As Integer
    Public Declare Function dbf_read Lib "Hamlog50.dll" (ByRef d As DbfHandle, ByVal n As Integer, ByVal s As String) As Integer
    Public Declare Sub GetDxEntity Lib "Hamlog50.dll" (ByVal calls As String, ByVal buff As String)
    Public Declare Function idx_open Lib "Hamlog50.dll" (ByVal s As String, ByRef p As IndexHandle) As Integer
    Public Declare Sub idx_close Lib "Hamlog50.dll" (ByRef p As IndexHandle)
    Public Declare Function idx_search Lib "Hamlog50.dll" (ByRef p As IndexHandle, ByVal s As String, ByVal l As Integer) As Integer
    Public Declare Function idx_next Lib "Hamlog50.dll" (ByRef p As IndexHandle) As Integer
    'Used by Rainscatter Calendar
    Public Declare Function SetDbsShare Lib "Hamlog50.dll" (ByVal i As Integer) As Boolean

    ''' <summary>
    ''' Unlike the idx_ family, every Vidx_ call takes the TThLog block together with an integer n.
    ''' </summary>
    Public Declare Function Vidx_open Lib "Thdll2Vb.dll" (ByVal s As String, ByRef p As TThLog, ByVal n As Integer) As Integer
    Public Declare Sub Vidx_close Lib "Thdll2Vb.dll" (ByRef p As TThLog, ByVal n As Integer)
    Public Declare Function Vidx_search Lib "Thdll2Vb.dll" (ByRef p As TThLog, ByVal s As String, ByVal n As Integer) As Integer
    Public Declare Function Vidx_next Lib "Thdll2Vb.dll" (ByRef p As TThLog, ByVal n As Integer) As Integer


    ''' <summary>
    ''' Parallel lists: entry i of one pairs with entry i of the other, because both readers add to
    ''' them together. Nothing here clears them, so each read appends.
    ''' </summary>
    Public ary_thw_callsign As New List(Of String) '/mng/mng_full.txt thw_callsign
    Public ary_mng_callsign As New List(Of String) '/mng/mng_full.txt mng_callsign
    Public find_mng_flag As Integer = 0
    Public mng_full_mas_flag As Integer = 0

    ''' <summary>
    ''' Loads THW_MNG_full.mas from strPath into the two callsign lists, one pair per line.
    ''' </summary>
    Sub read_mng_full_mas_sub() 'THW_MNG_full.mas
        Dim ary() As String

        Try
            fileName21 = strPath & "THW_MNG_full.mas"
            Dim sr As New StreamReader(fileName21, System.Text.Encoding.Default)
            FilePointer = 0
            Do While sr.Peek <> -1
                tmp = sr.ReadLine()
                ' Only lines that encode as one byte per character in Shift-JIS are accepted.
                If isOneByteChar(tmp) Then
                    ' With "JA1XYZ , JA1MGR", Buffer1 becomes "JA1XYZ" and Buffer2 "JA1MGR";
                    ' fields after the second are ignored. A line with no comma has no ary(1), so
                    ' the exception lands in the Catch.
                    ary = tmp.Split(New String() {","}, StringSplitOptions.None)
                    Buffer1 = Trim(ary(0))
                    Buffer2 = Trim(ary(1))
                    ary_thw_callsign.Add(Buffer1)
                    ary_mng_callsign.Add(Buffer2)
                Else
                    ' The message says the file contains full-width characters and the program
                    ' will close.
                    Dim dr23 As DialogResult = MessageBox.Show("全角が含まれるので終了します。", fileName21, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    If dr23 = Windows.Forms.DialogResult.OK Then
                        Application.Exit()
                    End If
                End If
            Loop
            sr.Close()
        Catch ex As Exception
            ' Any read or parse failure reports the routine name and the error text, then exits.
            MessageBox.Show("Module2.vb_read_mng_full_mas_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Code page 932 encodes ASCII and half-width characters in one byte and double-byte characters
    ''' in two. "JA1ABC" gives 6 bytes for 6 characters, so True; a 3-character string holding one
    ''' full-width character gives 4 bytes, so False.
    ''' </summary>
    Function isOneByteChar(ByVal str As String) As Boolean
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
        Dim byteArray As Byte() = enc.GetBytes(str)
        If byteArray.Length = str.Length Then
            '１バイト文字
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Reads mng_full.txt the same way as read_mng_full_mas_sub and appends to the same lists, so
    ''' calling both merges the two files.
    ''' </summary>
    Sub read_mng_full_txt_sub()
        Dim ary() As String

        Try
            fileName21 = strPath & "mng_full.txt"
            Dim sr As New StreamReader(fileName21, System.Text.Encoding.Default)
            FilePointer = 0
            Do While sr.Peek <> -1
                tmp = sr.ReadLine()
                If isOneByteChar(tmp) Then
                    ary = tmp.Split(New String() {","}, StringSplitOptions.None)
                    Buffer1 = Trim(ary(0))
                    Buffer2 = Trim(ary(1))
                    ary_thw_callsign.Add(Buffer1)
                    ary_mng_callsign.Add(Buffer2)
                Else
                    Dim dr24 As DialogResult = MessageBox.Show("全角が含まれるので終了します。", fileName21, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    If dr24 = Windows.Forms.DialogResult.OK Then
                        Application.Exit()
                    End If
                End If
            Loop
            sr.Close()
        Catch ex As Exception
            MessageBox.Show("Module2.vb_read_mng_full_txt_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the list page to web_url.htm and extracts the "updated on" date text into
    ''' update_lotw_user_list.txt, the date globals, the form title and the ini settings.
    ''' </summary>
    Sub get_lotw_user_list_date_sub()
        Dim ary() As String

        Try
            web_url = "http://lotw-list.example/lotw-users-list"
            save_fileName2 = strPath & "web_url.htm"
            ' URLDownloadToFile returns 0 on success; any other result skips the parsing, and no
            ' update file is written.
            IniFile.LastResult = URLDownloadToFile(0, web_url, save_fileName2, 0, 0)
            If IniFile.LastResult = 0 Then
                fileName22 = strPath & "update_lotw_user_list.txt"
                ' OpenMode.Output truncates the file, so it holds only the dates found in this
                ' download.
                FileOpen(fileNo22, fileName22, OpenMode.Output)
                Dim sr32 As New StreamReader(save_fileName2, System.Text.Encoding.Default)
                Do While sr32.Peek <> -1
                    tmp = sr32.ReadLine()
                    If InStr(tmp, "- updated on ") > 0 Then
                        ary = tmp.Split(New String() {"- updated on "}, StringSplitOptions.None)
                        buf = ary(1)
                        buf = Replace(buf, "<strong><strong>", "")
                        buf = Replace(buf, "</span></strong></strong>)</strong></h1>", "")
                        ' After the markers are removed, the text after the first ">" is kept:
                        ' "<span x>DATE" splits into "<span x", "DATE", and Buffer1 is "DATE".
                        ary = buf.Split(New String() {">"}, StringSplitOptions.None)
                        Buffer1 = ary(1)
                        PrintLine(fileNo22, Buffer1)
                        update_lotw_user_date_now = Buffer1
                        update_lotw_user_date = Buffer1
                        Form1.Text = " " & update_lotw_user_date

                        LoTW_Users_update = Buffer1
                        ' Settings are saved on each match, so a matching line that appears twice
                        ' leaves the last date both in memory and in the ini.
                        IniFile.ini_write()

                    End If
                Loop
                sr32.Close()
                FileClose(fileNo22)
            End If
        Catch ex As Exception
            MessageBox.Show("Module2.vb_get_lotw_user_list_date_sub()_1" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
        ' Runs after the Try in every case, whether or not a date line was found.
        IniFile.ini_write()
    End Sub
    Sub Download_lotw_user_list_sub()
        web_url = "http://lotw-list.example/lotw/lotw1.txt"
        save_fileName2 = strPath & "lotw1.txt"
        ' The result is stored in IniFile.LastResult and not checked here; read_lotw_user_txt_sub
        ' reads the same lotw1.txt path.
        IniFile.LastResult = URLDownloadToFile(0, web_url, save_fileName2, 0, 0)
    End Sub

    ''' <summary>
    ''' Reads lotw1.txt line by line into lotw_user_txt_ary without splitting it, using the same
    ''' single-byte check.
    ''' </summary>
    Sub read_lotw_user_txt_sub()

        Try
            fileName24 = strPath & "lotw1.txt"
            Dim sr As New StreamReader(fileName24, System.Text.Encoding.Default)
            Do While sr.Peek <> -1
                Hamlog.str1 = sr.ReadLine()
                If isOneByteChar(Hamlog.str1) Then
                    ' Lines are appended as they are, blanks included, and the list is not cleared
                    ' first.
                    lotw_user_txt_ary.Add(Hamlog.str1)
                Else
                    Dim dr42 As DialogResult = MessageBox.Show("全角が含まれるので終了します。", fileName24, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    If dr42 = Windows.Forms.DialogResult.OK Then
                        System.Windows.Forms.Application.Exit()
                    End If
                End If

            Loop
            sr.Close()
        Catch ex As Exception
            MessageBox.Show("Module2.vb_read_lotw_user_txt_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub
End Module
