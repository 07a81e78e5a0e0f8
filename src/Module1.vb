' Holds the program-wide state that routines share: settings mirrored to the INI file, download
' lists, file names and legacy file numbers, prefix and entity lists, and LoTW user lines grouped
' by first character. It also provides two helper routines. The helpers take input and return
' output only through these globals. check_JA_DX_sub reads calls_chk and sets ja_flag, and
' read_lotw_user_txt_split_sub loads lotw1.txt from the startup folder into the lotw_*_ary lists.
' Set calls_chk before calling the check. Call the loader only once, because it appends without
' clearing.
Imports System.IO
Imports System.Text


Module Module1

    ''' <summary>
    ''' Written to the INI key get_ver by ini_write, so the INI file records which version last
    ''' saved it.
    ''' </summary>
    Public AppVersion As String = "0.11"
    Public get_ver As String
    Public cty_dat_ver_web As String
    Public cty_dat_ver_ini As String
    Public cty_dat_ver_web_url As String
    Public cty_dat_ver_web_tmpl As String
    Public tenso_fp As Integer
    Public Hamlog_GetLastWriteTime As String
    Public Hamlog_path As String
    Public this_window_active As String
    Public DX425News_no_web As String
    Public DX425News_no_web_url As String
    Public DX425News_no_ini As String
    Public List_ary_fp As Integer
    Public URL_ary_fp As Integer
    Public f_name_ary_fp As Integer
    ''' <summary>
    ''' VB array bounds are inclusive, so this and the next two arrays each have 501 slots, indexes
    ''' 0 to 500.
    ''' </summary>
    Public List_ary(500) As String 'ダウンロードする元のファイル名(部分)格納用
    Public URL_ary(500) As String 'ダウンロードURL格納用
    Public f_name_ary(500) As String 'ダウンロード先ipfilter.dat格納用
    Public IsOdd As Boolean
    Public PendingCount As Integer
    Public disp_msgbox As String
    ''' <summary>
    ''' Ends with a backslash so that file names can be appended directly;
    ''' read_lotw_user_txt_split_sub builds its path as strPath &amp; "lotw1.txt".
    ''' </summary>
    Public strPath As String = Application.StartupPath & "\"
    Public Form1_Load_flag As Integer = 0
    Public Form1_Top As String
    Public Form1_Left As String
    Public Form1_Height As String
    Public Form1_Width As String
    Public fileName1 As String
    Public fileName2 As String
    Public fileName3 As String
    Public fileName4 As String
    Public fileName5 As String
    Public fileName6 As String
    Public fileName7 As String
    Public fileName8 As String
    Public fileName9 As String
    Public fileName10 As String
    Public fileName11 As String
    Public fileName12 As String
    Public fileName13 As String
    Public fileName14 As String
    Public fileName15 As String
    Public fileName16 As String
    Public fileName21 As String
    Public fileName22 As String
    Public fileName24 As String
    Public fileName31 As String
    Public fileName32 As String
    Public fileName33 As String
    Public fileName34 As String
    Public fileName35 As String
    Public fileName36 As String
    Public fileName37 As String
    Public fileName38 As String
    Public fileName39 As String
    Public fileName40 As String
    Public fileName41 As String
    Public fileName42 As String
    Public fileName43 As String
    Public fileName44 As String
    Public fileName45 As String
    Public fileName46 As String

    ''' <summary>
    ''' ANSI entry point of the URL download API. It returns 0 on success and a nonzero HRESULT on
    ''' failure. pCaller and lpfnCB are declared as Integer, so callers pass 0 for both.
    ''' </summary>
    Public Declare Function URLDownloadToFile Lib "urlmon" _
        Alias "URLDownloadToFileA" (ByVal pCaller As Integer, _
        ByVal szURL As String, _
        ByVal szFileName As String, _
        ByVal dwReserved As Integer, _
        ByVal lpfnCB As Integer) As Integer
    Public DelFileName As String
    Public tmp As String
    Public FilePointer As Integer
    Public FilePointer1 As Integer
    Public FilePointer2 As Integer
    Public FilePointer3 As Integer
    Public FilePointer4 As Integer
    ''' <summary>
    ''' These fields are set when the module first initializes. FreeFile reserves nothing, so with
    ''' no file open every call returns 1, and this number is 1, fileNo2 is 2, and so on up to
    ''' fileNo16 at 16.
    ''' </summary>
    Public fileNo1 As Integer = FreeFile() 'ファイル番号(1から始まる)取得
    Public fileNo2 As Integer = FreeFile() + 1 'ファイル番号(2から始まる)取得
    Public fileNo3 As Integer = FreeFile() + 2 'ファイル番号(3から始まる)取得
    Public fileNo4 As Integer = FreeFile() + 3 'ファイル番号(4から始まる)取得
    Public fileNo5 As Integer = FreeFile() + 4 'ファイル番号(5から始まる)取得
    Public fileNo6 As Integer = FreeFile() + 5 'ファイル番号(6から始まる)取得
    Public fileNo7 As Integer = FreeFile() + 6 'ファイル番号(7から始まる)取得
    Public fileNo8 As Integer = FreeFile() + 7 'ファイル番号(8から始まる)取得
    Public fileNo9 As Integer = FreeFile() + 8 'ファイル番号(9から始まる)取得
    Public fileNo10 As Integer = FreeFile() + 9 'ファイル番号(10から始まる)取得
    Public fileNo11 As Integer = FreeFile() + 10 'ファイル番号(11から始まる)取得
    Public fileNo12 As Integer = FreeFile() + 11 'ファイル番号(12から始まる)取得
    Public fileNo13 As Integer = FreeFile() + 12 'ファイル番号(13から始まる)取得
    Public fileNo14 As Integer = FreeFile() + 13 'ファイル番号(14から始まる)取得
    Public fileNo15 As Integer = FreeFile() + 14 'ファイル番号(15から始まる)取得
    Public fileNo16 As Integer = FreeFile() + 15 'ファイル番号(16から始まる)取得
    ''' <summary>
    ''' From here the offset equals the name's suffix, so with FreeFile() returning 1 this number is
    ''' 22, fileNo24 is 25 and fileNo46 is 47.
    ''' </summary>
    Public fileNo21 As Integer = FreeFile() + 21 'ファイル番号(21から始まる)取得
    Public fileNo22 As Integer = FreeFile() + 22 'ファイル番号(22から始まる)取得
    Public fileNo24 As Integer = FreeFile() + 24 'ファイル番号(24から始まる)取得
    Public fileNo31 As Integer = FreeFile() + 31 'ファイル番号(31から始まる)取得
    Public fileNo32 As Integer = FreeFile() + 32 'ファイル番号(32から始まる)取得
    Public fileNo33 As Integer = FreeFile() + 33 'ファイル番号(33から始まる)取得
    Public fileNo34 As Integer = FreeFile() + 34 'ファイル番号(34から始まる)取得
    Public fileNo35 As Integer = FreeFile() + 35 'ファイル番号(35から始まる)取得
    Public fileNo36 As Integer = FreeFile() + 36 'ファイル番号(36から始まる)取得
    Public fileNo37 As Integer = FreeFile() + 37 'ファイル番号(37から始まる)取得
    Public fileNo38 As Integer = FreeFile() + 38 'ファイル番号(38から始まる)取得
    Public fileNo39 As Integer = FreeFile() + 39 'ファイル番号(39から始まる)取得
    Public fileNo40 As Integer = FreeFile() + 40 'ファイル番号(40から始まる)取得
    Public fileNo41 As Integer = FreeFile() + 41 'ファイル番号(41から始まる)取得
    Public fileNo42 As Integer = FreeFile() + 42 'ファイル番号(42から始まる)取得
    Public fileNo43 As Integer = FreeFile() + 43 'ファイル番号(43から始まる)取得
    Public fileNo44 As Integer = FreeFile() + 44 'ファイル番号(44から始まる)取得
    Public fileNo45 As Integer = FreeFile() + 45 'ファイル番号(45から始まる)取得
    Public fileNo46 As Integer = FreeFile() + 46 'ファイル番号(46から始まる)取得

    Public search_callsign As String
    Public hamlog_hdb_dir As String
    ''' <summary>
    ''' Holds 51 slots, indexes 0 to 50.
    ''' </summary>
    Public num_tmp_ary(50) As String
    Public num_tmp_ary_fp As Integer
    Public disp_flag As Integer = 0
    Public entity As String
    Public entity_name As String
    Public entity_ As String
    Public DX425News_date As String
    Public DX425News_date_yyyy_mm_dd As String
    Public months1 As String
    Public months2 As String
    Public DX425News_no As String
    Public tmp_mae As String
    Public TempText1 As String
    Public TempText2 As String
    Public TempText3 As String
    Public TempText4 As String
    Public TempText5 As String
    Public buf As String
    Public Buffer1 As String
    Public Buffer2 As String
    Public Buffer3 As String
    Public Buffer4 As String
    Public ForwardFilePointer As Integer
    Public ForwardFilePointer1 As Integer
    Public ForwardFilePointer2 As Integer
    Public ForwardFilePointer3 As Integer
    Public ForwardFilePointer4 As Integer
    Public ForwardFilePointer5 As Integer
    Public len_fp As Integer = 0
    Public index As Integer = 0
    Public index1 As Integer
    Public index2 As Integer
    Public index3 As Integer
    Public index_lotw As Integer
    Public index_thw As Integer
    Public buf_left As String
    Public buf_right As String
    Public len_left As Integer
    Public len_right As Integer
    Public iFind As Integer
    Public ary_prefix_Len1 As New List(Of String)
    Public ary_prefix_Len2 As New List(Of String)
    Public ary_prefix_Len3 As New List(Of String)
    Public ary_prefix_Len4 As New List(Of String)
    Public ary_prefix_Len5 As New List(Of String)
    Public ary_prefix_Len6 As New List(Of String)
    Public ary_entity_Len1 As New List(Of String)
    Public ary_entity_Len2 As New List(Of String)
    Public ary_entity_Len3 As New List(Of String)
    Public ary_entity_Len4 As New List(Of String)
    Public ary_entity_Len5 As New List(Of String)
    Public ary_entity_Len6 As New List(Of String)
    ''' <summary>
    ''' Filled with unique entity callsigns. ary_entity_Unique_callsign_find_flag on the next line
    ''' is a separate integer.
    ''' </summary>
    Public ary_entity_Unique_callsign As New List(Of String) 'UniqueなENTITYのCALLSIGN用
    Public ary_entity_Unique_callsign_find_flag As Integer
    Public ary_entity As New List(Of String) 'ENTITY収録用
    Public ary_prefix_Unique_callsign As New List(Of String) 'UniqueなPREFIXのCALLSIGN用
    Public Button4_sub_flag As Integer
    Public ary_entity_mas As New List(Of String) 'DX425Newsのデータから
    'CWやSSBのQSLマネージャーをHamlogのHDBファイルに登録するときに、
    'QSLマネージャーをCSV形式の文字列にまとめるため、一時格納用
    Public ary_thw_code_mas As New List(Of String) 'DX425Newsのデータから
    Public ary_entity_name_mas As New List(Of String) 'DX425Newsのデータから
    Public kidou_size As String
    Public sstr As String
    Public update_lotw_user_list As String
    Public update_lotw_user_date As String
    Public update_lotw_user_date_now As String
    Public update_lotw_user_date_mae As String
    Public auto_download As String
    Public thw_window_active As String
    Public str_thw_code_qth_qsl_mng As String
    Public get_from_thw_code As String
    Public tmp_thw As String
    Public get_call As String
    Public get_code As String
    Public get_qth As String
    Public thw_call As String
    Public thw_date As String
    Public thw_date_flag As Integer
    Public thw_code As String
    Public thw_qth As String
    Public WndProc_str As String
    Public search_hl_call As String
    Public get_from_thw_code_mae As String
    Public get_from_thw_call_mae As String
    Public get_code_Len As Long
    Public get_qth_Len As Long
    Public get_code_flag As Integer
    Public send_str_Len As Integer
    Public send_code As String
    Public send_qth As String
    Public send_qsl As String
    Public send_rmks1 As String
    Public send_rmks2 As String
    Public send_mng As String
    Public save_fileName As String
    Public save_fileName1 As String
    Public save_fileName2 As String
    Public save_fileName3 As String
    Public save_fileName4 As String
    Public web_url As String
    ''' <summary>
    ''' The A to Z and 0 to 9 lists below are filled by read_lotw_user_txt_split_sub, one list per
    ''' leading character of a lotw1.txt line.
    ''' </summary>
    Public lotw_user_txt_ary As New List(Of String)
    Public lotw_A_ary As New List(Of String)
    Public lotw_B_ary As New List(Of String)
    Public lotw_C_ary As New List(Of String)
    Public lotw_D_ary As New List(Of String)
    Public lotw_E_ary As New List(Of String)
    Public lotw_F_ary As New List(Of String)
    Public lotw_G_ary As New List(Of String)
    Public lotw_H_ary As New List(Of String)
    Public lotw_I_ary As New List(Of String)
    Public lotw_J_ary As New List(Of String)
    Public lotw_K_ary As New List(Of String)
    Public lotw_L_ary As New List(Of String)
    Public lotw_M_ary As New List(Of String)
    Public lotw_N_ary As New List(Of String)
    Public lotw_O_ary As New List(Of String)
    Public lotw_P_ary As New List(Of String)
    Public lotw_Q_ary As New List(Of String)
    Public lotw_R_ary As New List(Of String)
    Public lotw_S_ary As New List(Of String)
    Public lotw_T_ary As New List(Of String)
    Public lotw_U_ary As New List(Of String)
    Public lotw_V_ary As New List(Of String)
    Public lotw_W_ary As New List(Of String)
    Public lotw_X_ary As New List(Of String)
    Public lotw_Y_ary As New List(Of String)
    Public lotw_Z_ary As New List(Of String)
    Public lotw_0_ary As New List(Of String)
    Public lotw_1_ary As New List(Of String)
    Public lotw_2_ary As New List(Of String)
    Public lotw_3_ary As New List(Of String)
    Public lotw_4_ary As New List(Of String)
    Public lotw_5_ary As New List(Of String)
    Public lotw_6_ary As New List(Of String)
    Public lotw_7_ary As New List(Of String)
    Public lotw_8_ary As New List(Of String)
    Public lotw_9_ary As New List(Of String)

    ''' <summary>
    ''' These three are read from and written to the INI section Update by ini_read and ini_write.
    ''' The _mae counterparts below are not part of the INI round trip.
    ''' </summary>
    Public cty_dat_update As String
    Public DX425News_update As String
    Public LoTW_Users_update As String
    Public cty_dat_update_mae As String
    Public DX425News_update_mae As String
    Public LoTW_Users_update_mae As String

    ''' <summary>
    ''' Declared without a type, so it is an Object. Here it only ever holds the Boolean result of a
    ''' Like test.
    ''' </summary>
    Public MyCheck
    Public MyCheck_fp As Integer
    Public calls_chk As String
    ''' <summary>
    ''' Only check_JA_DX_sub sets this. It stays at 0 until that routine runs.
    ''' </summary>
    Public ja_flag As Integer '1 = JA, 0 = DX

    ''' <summary>
    ''' Sets ja_flag to 1 when calls_chk starts with 7 or 8 followed by J to N and a digit, or with
    ''' J followed by A to S and a digit; otherwise it resets ja_flag to 0. For example, "JA1ABC"
    ''' and "7K4XYZ" give 1, while "W1AW" and "JT1AA" give 0 (T lies outside A to S). Under the
    ''' default binary Option Compare the test is case-sensitive, so "ja1abc" gives 0.
    ''' </summary>
    Sub check_JA_DX_sub()
        ' Counters are reset first so a previous call's result cannot leak into this one.
        MyCheck_fp = 0
        ja_flag = 0
        ' In Like, [J-N] matches one character in that range, # matches one digit and * matches
        ' any rest, including nothing. So "7J1" matches, but "7J" does not.
        MyCheck = calls_chk Like "7[J-N]#*"
        If MyCheck = True Then
            MyCheck_fp += 1
        End If
        MyCheck = calls_chk Like "8[J-N]#*"
        If MyCheck = True Then
            MyCheck_fp += 1
        End If
        MyCheck = calls_chk Like "J[A-S]#*"
        If MyCheck = True Then
            MyCheck_fp += 1
        End If
        ' The three patterns begin with different characters (7, 8 and J), so at most one can
        ' match and the count is 0 or 1. Testing for greater than 0 makes the order of the tests
        ' irrelevant.
        If MyCheck_fp > 0 Then
            ja_flag = 1
        End If
    End Sub 'check_JA_DX_sub

    ''' <summary>
    ''' Reads lotw1.txt line by line and appends each whole line to the list for its first
    ''' character. Lines starting with anything else, including lowercase letters, symbols and empty
    ''' lines, go to no list. The lists are never cleared here, so a second call duplicates every
    ''' entry.
    ''' </summary>
    Sub read_lotw_user_txt_split_sub()
        'lotw1.txtを読み込み、先頭の1文字ごとに
        '全て(0-9とA-Z)をArray変数に登録
        fileName4 = strPath & "lotw1.txt"
        ' Encoding.Default is the system ANSI code page. If lotw1.txt is missing, this constructor
        ' throws, and with no handler here the exception reaches the caller.
        Dim reader As New StreamReader(fileName4, Encoding.Default)
        ' Peek returns -1 only at end of stream, so the loop ends after the last line, including
        ' one with no trailing newline.
        While reader.Peek <> -1
            sstr = reader.ReadLine()
            ' Left returns "" for an empty line, which matches no Case below. Hamlog.str1 is
            ' overwritten on every line, so after the loop it holds the first character of the
            ' final line.
            Hamlog.str1 = Left(sstr, 1)
            'str1に先頭の1文字を格納

            Select Case Hamlog.str1
                Case "A"
                    lotw_A_ary.Add(sstr)
                Case "B"
                    lotw_B_ary.Add(sstr)
                Case "C"
                    lotw_C_ary.Add(sstr)
                Case "D"
                    lotw_D_ary.Add(sstr)
                Case "E"
                    lotw_E_ary.Add(sstr)
                Case "F"
                    lotw_F_ary.Add(sstr)
                Case "G"
                    lotw_G_ary.Add(sstr)
                Case "H"
                    lotw_H_ary.Add(sstr)
                Case "I"
                    lotw_I_ary.Add(sstr)
                Case "J"
                    lotw_J_ary.Add(sstr)
                Case "K"
                    lotw_K_ary.Add(sstr)
                Case "L"
                    lotw_L_ary.Add(sstr)
                Case "M"
                    lotw_M_ary.Add(sstr)
                Case "N"
                    lotw_N_ary.Add(sstr)
                Case "O"
                    lotw_O_ary.Add(sstr)
                Case "P"
                    lotw_P_ary.Add(sstr)
                Case "Q"
                    lotw_Q_ary.Add(sstr)
                Case "R"
                    lotw_R_ary.Add(sstr)
                Case "S"
                    lotw_S_ary.Add(sstr)
                Case "T"
                    lotw_T_ary.Add(sstr)
                Case "U"
                    lotw_U_ary.Add(sstr)
                Case "V"
                    lotw_V_ary.Add(sstr)
                Case "W"
                    lotw_W_ary.Add(sstr)
                Case "X"
                    lotw_X_ary.Add(sstr)
                Case "Y"
                    lotw_Y_ary.Add(sstr)
                Case "Z"
                    lotw_Z_ary.Add(sstr)
                Case "0"
                    lotw_0_ary.Add(sstr)
                Case "1"
                    lotw_1_ary.Add(sstr)
                Case "2"
                    lotw_2_ary.Add(sstr)
                Case "3"
                    lotw_3_ary.Add(sstr)
                Case "4"
                    lotw_4_ary.Add(sstr)
                Case "5"
                    lotw_5_ary.Add(sstr)
                Case "6"
                    lotw_6_ary.Add(sstr)
                Case "7"
                    lotw_7_ary.Add(sstr)
                Case "8"
                    lotw_8_ary.Add(sstr)
                Case "9"
                    lotw_9_ary.Add(sstr)
            End Select
        End While
        ' Releases the file handle so that lotw1.txt can be replaced, for example by a later
        ' download.
        reader.Close()
    End Sub 'read_lotw_user_txt_split_sub
End Module
