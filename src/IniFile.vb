' Moves a fixed set of string settings between an INI file and public variables of the program,
' through the Windows private-profile API. ini_read copies each key into its global, and ini_write
' writes those globals back under the same sections and keys. The exception is get_ver, which
' receives AppVersion rather than the value that was read. iniFileName must hold the file path
' before either routine runs. Any exception shows a message naming the routine and then asks the
' application to exit.
Imports System.Runtime.InteropServices

Module IniFile
    ''' <summary>
    ''' Return value of the most recent API call only. Every call in ini_read and ini_write
    ''' overwrites it, so earlier results are lost.
    ''' </summary>
    Public LastResult As Integer
    ''' <summary>
    ''' Path of the INI file passed to every API call. A bare name with no folder makes Windows look
    ''' in its own directory rather than the program's.
    ''' </summary>
    Public iniFileName As String

    Public Declare Function GetPrivateProfileInt Lib "kernel32" _
        Alias "GetPrivateProfileIntA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
         ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI declaration taking a String buffer, which the caller must pre-size because the API
    ''' writes into it in place. The calls in ini_read pass a StringBuilder, so they do not bind to
    ''' this form.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
         ByVal lpDefault As String, ByVal lpReturnedString As String, _
         ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Function WritePrivateProfileString Lib "kernel32" _
        Alias "WritePrivateProfileStringA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
         <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Fills a String buffer with each key=value line of one section, each ended by a null, and the
    ''' list ends with a second null.
    ''' </summary>
    Public Declare Function GetPrivateProfileSection Lib "kernel32" _
        Alias "GetPrivateProfileSectionA" _
        (ByVal lpAppName As String, ByVal lpReturnedString As String, _
         ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Overload that binds whenever the buffer is a StringBuilder, as in ini_read. With
    ''' CharSet.Auto the marshaller uses the Unicode entry point on current Windows and copies the
    ''' returned text back into the builder.
    ''' </summary>
    <DllImport("KERNEL32.DLL", CharSet:=CharSet.Auto)> _
    Public Function GetPrivateProfileString( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As System.Text.StringBuilder, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer
    End Function


    Public Sub ini_read()
        Try
            Dim tBuf1 As String = New String(" "c, 255) 'APIは常に255バイトで格納するため
            Dim sb As New System.Text.StringBuilder 'lpReturnedString
            ' nSize counts characters including the terminating null, so a value longer than 255
            ' characters comes back cut to 255. One builder serves every key, because each call
            ' replaces its contents.
            sb.Capacity = 256 '容量
            ' A key or section missing from the file yields the default "", so the global becomes
            ' an empty string rather than Nothing. LastResult then holds 0; otherwise it holds the
            ' number of characters copied.
            LastResult = GetPrivateProfileString("Config", "get_ver", "", sb, sb.Capacity, iniFileName)
            get_ver = sb.ToString()
            'ini から データを取り込む
            'Module2用構造体用データ
            LastResult = GetPrivateProfileString("Config", "set_mng_rmks", "", sb, sb.Capacity, iniFileName)
            set_mng_rmks = sb.ToString()
            ' Not every key is in Config: this one lives in section cty.dat, the next in
            ' DX425News_no, and three later ones in Update. ini_write must use the same section
            ' and key pairs or the values will not round-trip.
            LastResult = GetPrivateProfileString("cty.dat", "cty_dat_ver_ini", "", sb, sb.Capacity, iniFileName)
            cty_dat_ver_ini = sb.ToString()
            'DX425のNOを取得するため
            LastResult = GetPrivateProfileString("DX425News_no", "DX425News_no_ini", "", sb, sb.Capacity, iniFileName)
            DX425News_no_ini = sb.ToString()
            LastResult = GetPrivateProfileString("Config", "auto_download", "", sb, sb.Capacity, iniFileName)
            auto_download = sb.ToString()
            LastResult = GetPrivateProfileString("Config", "thw_window_active", "", sb, sb.Capacity, iniFileName)
            thw_window_active = sb.ToString()
            LastResult = GetPrivateProfileString("Update", "cty_dat_update", "", sb, sb.Capacity, iniFileName)
            cty_dat_update = sb.ToString()
            LastResult = GetPrivateProfileString("Update", "DX425News_update", "", sb, sb.Capacity, iniFileName)
            DX425News_update = sb.ToString()
            LastResult = GetPrivateProfileString("Update", "LoTW_Users_update", "", sb, sb.Capacity, iniFileName)
            LoTW_Users_update = sb.ToString()
            LastResult = GetPrivateProfileString("Config", "disp_msgbox", "", sb, sb.Capacity, iniFileName)
            disp_msgbox = sb.ToString()
            ' thw_window_active and this_window_active are separate keys, each read into its own
            ' global.
            LastResult = GetPrivateProfileString("Config", "this_window_active", "", sb, sb.Capacity, iniFileName)
            this_window_active = sb.ToString()
        Catch ex As Exception
            ' Application.Exit closes the message loops but does not halt this method, so control
            ' still returns to the caller after the Catch.
            MessageBox.Show("ini.vb_ini_read()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub

    Public Sub ini_write()
        Try
            ' Saves AppVersion rather than get_ver, so the next ini_read sets get_ver to the
            ' version of the program that last saved.
            LastResult = WritePrivateProfileString("Config", "get_ver", AppVersion, iniFileName)
            ' WritePrivateProfileString creates the file, section or key when absent and replaces
            ' an existing value in place.
            LastResult = WritePrivateProfileString("Config", "set_mng_rmks", set_mng_rmks, iniFileName)
            LastResult = WritePrivateProfileString("cty.dat", "cty_dat_ver_ini", cty_dat_ver_ini, iniFileName)
            LastResult = WritePrivateProfileString("DX425News_no", "DX425News_no_ini", DX425News_no_ini, iniFileName)
            LastResult = WritePrivateProfileString("Config", "auto_download", auto_download, iniFileName)
            LastResult = WritePrivateProfileString("Config", "thw_window_active", thw_window_active, iniFileName)
            LastResult = WritePrivateProfileString("Update", "cty_dat_update", cty_dat_update, iniFileName)
            LastResult = WritePrivateProfileString("Update", "DX425News_update", DX425News_update, iniFileName)
            LastResult = WritePrivateProfileString("Update", "LoTW_Users_update", LoTW_Users_update, iniFileName)
            LastResult = WritePrivateProfileString("Config", "disp_msgbox", disp_msgbox, iniFileName)
            LastResult = WritePrivateProfileString("Config", "this_window_active", this_window_active, iniFileName)
        Catch ex As Exception
            MessageBox.Show("ini.vb_ini_write()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub

End Module
