' Runs beside a logging program whose main window has the class "TThwin". It answers each record
' that program sends by WM_COPYDATA with the entity code, QTH and QSL details, and flags LoTW
' users. Startup is split: Form1_Load only prepares folders, settings and the window position, and
' Form1_Load_sub runs on the first Activated event to check the data files, refresh the downloads
' and build the in-memory prefix tables through Button4_sub. WndProc then resolves the callsign
' through Button5_sub, queries the QRZ and JARL pages and the manager list, and sends a
' DATA.TXT-style block back. Timer1 polls for the logging window once a second. The methods pass
' data through shared variables such as tmp, buf, Buffer1 and FilePointer1, which many steps
' overwrite, so the order of calls matters.
Imports System.IO
Imports System.Text

Public Class Form1
    ''' <summary>
    ''' Address handed to WebBrowser1. SNo tells WebBrowser1_DocumentCompleted which page was
    ''' requested.
    ''' </summary>
    Dim myUrl As String
    ''' <summary>
    ''' 3 means the cty.dat page and 4 means the DX news index. WebBrowser1_DocumentCompleted picks
    ''' its parser from this value.
    ''' </summary>
    Dim SNo As Short
    ''' <summary>
    ''' Timer1_Tick sets this to 1 after it has warned once that the logging window is missing, so
    ''' the warning is not repeated every second.
    ''' </summary>
    Dim hamlog_flag As Integer
    ''' <summary>
    ''' Callsign part chosen by search_JARL_sub. WebBrowser2_DocumentCompleted later tests the
    ''' result lines against it, so it must still hold the searched call when that page arrives.
    ''' </summary>
    Dim thw_call_tmp As String
    Dim thw_call_tmp1 As String
    Dim thw_call_tmp2 As String


    ''' <summary>
    ''' Applies the this_window_active setting. With "no" the form is minimised, hidden and not on
    ''' top; with "yes" it is shown normal and on top; any other value leaves the window as it is.
    ''' The 5 ms sleep just pauses before the change.
    ''' </summary>
    Private Sub Form1_Load_0()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        System.Threading.Thread.Sleep(5)
        sw.Stop()

        If this_window_active = "no" Then
            Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
            Me.Visible = False
            Me.TopMost = False
        ElseIf this_window_active = "yes" Then
            Me.Visible = True
            Me.TopMost = True
            Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        End If
        Me.Refresh()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '最初に Form1_Activated()イベントより先に実行されるのでここは初期設定用のみSubに記載
        '　Form1_Load_sub()は Form1_Activated() より後実行される
        '----------------------------------------------------
        Label1.Text = ""
        Label3.Text = ""
        Label4.Text = ""
        Label5.Text = ""
        Label6.Text = ""
        Label9.Text = ""
        Label10.Text = ""
        Label12.Text = ""
        Label13.Text = ""

        ' Form1_Load_flag = 0 lets the first Activated event run Form1_Load_sub. Button4_sub_flag
        ' = 0 lets the prefix tables be built once, by whichever download path reaches that step
        ' first.
        Form1_Load_flag = 0
        Button4_sub_flag = 0


        hamlog_flag = 0

        Dim ret01 As New System.Windows.Forms.DialogResult
        ' Shows a notice that closes by itself after one second, before the slow downloads start.
        ret01 = CreateObject("WScript.Shell").Popup("cty.dat と DX425News の取得時は暫く時間が掛かります。", 1, "自動的に閉じます", MessageBoxButtons.OK)

        '-------------------------------------------------------------

        Try
            ' strPath must end with a path separator, because every file name below is appended to
            ' it directly.
            System.IO.Directory.CreateDirectory(strPath)

            IniFile.iniFileName = strPath & "get_CytMng.ini"
            ' Without an ini file the settings keep their in-memory values; Form1_Load_sub fills
            ' the empty ones and writes them back.
            If System.IO.File.Exists(IniFile.iniFileName) = True Then
                IniFile.ini_read()
            End If


            '旧のファイルを削除
            If (get_ver = "") Or ((Val(get_ver) * 100) < 3) Then
                ' Reached when get_ver is empty or Val(get_ver)*100 is below 3, for example "0.02"
                ' gives 2. The old ini and position files are deleted, but values ini_read has
                ' already loaded are not cleared here.
                Dim file01 As String = strPath & "get_CytMng.ini"
                If System.IO.File.Exists(file01) Then
                    Dim fi1 As New System.IO.FileInfo(file01)
                    fi1.Delete()
                End If

                Dim file02 As String = strPath & "get_CytMng_F1_posi.ini"
                If System.IO.File.Exists(file02) Then
                    Dim fi2 As New System.IO.FileInfo(file02)
                    fi2.Delete()
                End If
            End If


            ' Second threshold: below 9 (for example "0.08" gives 8) only the old position file is
            ' removed. The position file read further down is get_CtyMng_posi.ini, which is a
            ' different name.
            If (get_ver = "") Or ((Val(get_ver) * 100) < 9) Then

                Dim file03 As String = strPath & "get_CytMng_F1_posi.ini"
                If System.IO.File.Exists(file03) Then
                    Dim fi3 As New System.IO.FileInfo(file03)
                    fi3.Delete()
                End If

            End If

            ' Keeps the stored LoTW list date as the previous value. Form1_Load_sub compares it
            ' with the current date to decide whether to download the list again.
            update_lotw_user_date_mae = LoTW_Users_update

            ToolStripStatusLabel1.Text = "    " & "get_CtyMng.exe   ver : " & AppVersion & "          @EVVOTEC"

            ' Creates the folders that the DX news download, the QRZ lookup and the JARL result
            ' files write into. CreateDirectory does nothing when a folder already exists.
            System.IO.Directory.CreateDirectory(strPath & "DX425News\html\")
            System.IO.Directory.CreateDirectory(strPath & "DX425News\txt\tmp\")
            System.IO.Directory.CreateDirectory(strPath & "QRZcom\")
            System.IO.Directory.CreateDirectory(strPath & "JARL\")

            ' The positions are read as strings and converted with Val, so a value that is not
            ' numeric becomes 0.
            If System.IO.File.Exists(strPath & "get_CtyMng_posi.ini") = True Then
                load_posi_Form1()
                Me.Top = Val(Form1_Top)
                Me.Left = Val(Form1_Left)
                Me.Height = Val(Form1_Height)
                Me.Width = Val(Form1_Width)
            End If

        Catch ex As Exception
            ' The message begins with a tag naming the method, so the failing step can be found.
            ' The program then ends.
            MessageBox.Show("Form1.vb_Form1_Load()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Activated fires every time the form gains focus. The flag lets Form1_Load_sub run only the
    ''' first time, because it sets Form1_Load_flag to 1 as its first step.
    ''' </summary>
    Private Sub Form1_Activated(sender As Object, e As System.EventArgs) Handles MyBase.Activated
        If Form1_Load_flag = 0 Then
            Form1_Load_sub()
        End If
    End Sub


    ''' <summary>
    ''' Runs the heavy startup after the form has first appeared. It syncs the controls with the
    ''' settings, checks the required data files and refreshes the LoTW list. It then starts the
    ''' cty.dat and DX news downloads, builds the prefix tables, loads the manager list, starts
    ''' Timer1 and sends an empty record to the logging window.
    ''' </summary>
    Private Sub Form1_Load_sub()
        '----------------------------------------------------
        'Form1_Load　動作後に実行される
        'Form1_Load　動作時にForm1.Visible = true　とすると上下に非表示の画面がチラチラ見える

        Try
            ' Set before anything else, so that a second Activated event raised while this method
            ' shows message boxes or downloads does not start it again.
            Form1_Load_flag = 1

            ' FilePointer1 and FilePointer2 become 1 when cty.dat and ctydat2thwcode.mas exist.
            ' Their sum of 2 later gates the downloads, the table building and the timer.
            FilePointer1 = 0
            FilePointer2 = 0

            FilePointer3 = 1


            ' When Checked changes here, CheckBox1_CheckedChanged also runs and writes the ini
            ' file again with the same value.
            If auto_download = "yes" Then
                CheckBox1.Checked = True
                CheckBox1.ForeColor = Color.Blue
            Else
                CheckBox1.Checked = False
                CheckBox1.ForeColor = Color.Black
            End If

            If disp_msgbox = "yes" Then
                CheckBox3.Checked = True
                CheckBox3.ForeColor = Color.DeepPink
            Else
                CheckBox3.Checked = False
                CheckBox3.ForeColor = Color.Black
            End If


            '----------------------------------------------------------------
            '　　ラジオボタン
            '----------------------------------------------------------------
            If set_mng_rmks = "" Then
                ' An empty choice defaults to the Remarks 2 option and is saved at once. Setting
                ' the radio buttons also runs their CheckedChanged handlers, which store the
                ' choice as well.
                RadioButton1.Checked = False
                RadioButton1.ForeColor = Color.Black
                RadioButton2.Checked = True
                RadioButton2.ForeColor = Color.Blue
                set_mng_rmks = "rmks2"
                IniFile.ini_write()

            ElseIf set_mng_rmks = "rmks1" Then
                RadioButton1.Checked = True
                RadioButton2.Checked = False
                RadioButton1.ForeColor = Color.Blue
                RadioButton2.ForeColor = Color.Black

            ElseIf set_mng_rmks = "rmks2" Then
                RadioButton1.Checked = False
                RadioButton2.Checked = True
                RadioButton1.ForeColor = Color.Black
                RadioButton2.ForeColor = Color.Blue

            End If
            '---------------------------------------------------------------


            If thw_window_active = "" Then
                ' An empty value becomes "no" and is written back, so the next start finds a
                ' stored value. this_window_active below is handled the same way.
                CheckBox2.Checked = False
                CheckBox2.ForeColor = Color.Black
                thw_window_active = "no"
                IniFile.ini_write()
            ElseIf thw_window_active = "yes" Then
                CheckBox2.Checked = True
                CheckBox2.ForeColor = Color.Blue
            ElseIf thw_window_active = "no" Then
                CheckBox2.Checked = False
                CheckBox2.ForeColor = Color.Black
            End If

            If this_window_active = "" Then
                CheckBox4.Checked = False
                CheckBox4.ForeColor = Color.Black
                this_window_active = "no"
                IniFile.ini_write()
            ElseIf this_window_active = "yes" Then
                CheckBox4.Checked = True
                CheckBox4.ForeColor = Color.Blue
            ElseIf this_window_active = "no" Then
                CheckBox4.Checked = False
                CheckBox4.ForeColor = Color.Black
            End If

            '--------------------------------------------------

            Dim cty_dat_file As String
            Dim ctydat2thwcode_mas_file As String

            cty_dat_file = strPath & "cty.dat"
            ' Application.Exit returns to this method, so the remaining steps still run before the
            ' program closes. FilePointer1 stays 0 here, which keeps the downloads and table
            ' building further down from running.
            If System.IO.File.Exists(cty_dat_file) Then
                FilePointer1 = 1
            Else
                MessageBox.Show("ファイル[" & cty_dat_file & "]は存在しません。コピーして下さい。")
                Application.Exit()
            End If

            ctydat2thwcode_mas_file = strPath & "ctydat2thwcode.mas"
            If System.IO.File.Exists(ctydat2thwcode_mas_file) Then
                FilePointer2 = 1

            Else
                MessageBox.Show("ファイル[" & ctydat2thwcode_mas_file & "]は存在しません。コピーして下さい。")
                Application.Exit()
            End If

        Catch ex As Exception
            MessageBox.Show("Form1.vb_Form1_Load()_sub_1" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        ' After get_lotw_user_list_date_sub, update_lotw_user_date_now is compared with the stored
        ' date. Only a different value downloads the list again and stores the new date in the ini
        ' file.
        get_lotw_user_list_date_sub()
        If update_lotw_user_date_mae = update_lotw_user_date_now Then
            update_lotw_user_date = update_lotw_user_date_mae
        Else
            Download_lotw_user_list_sub()
            update_lotw_user_date_mae = update_lotw_user_date_now
            update_lotw_user_date = update_lotw_user_date_now
            IniFile.ini_write()
        End If

        Dim cty_dir_csv_file As String
        ' read_cty_dir_csv_sub needs cty_dir.csv before any lookup. Without it a message is shown
        ' and the program is told to exit.
        cty_dir_csv_file = strPath & "cty_dir.csv"
        If System.IO.File.Exists(cty_dir_csv_file) Then
            read_cty_dir_csv_sub()
        Else
            MessageBox.Show(strPath & "cty_dir.csv がありません！")
            Application.Exit()
        End If

        '-----------------------------------------------　' LoTW　

        Dim lotw_user_file As String
        lotw_user_file = strPath & "lotw1.txt"

        If System.IO.File.Exists(lotw_user_file) Then

            ' Reads lotw1.txt into memory for the two LoTW checks that WndProc runs for each
            ' record.
            read_lotw_user_txt_split_sub()

            ForwardFilePointer1 = 1
            ' With no stored date, the file's last-write time is used instead. Its string form is
            ' split at the first space and only the date part before it is kept.
            If update_lotw_user_date = "" Then
                Dim attr As String = System.IO.File.GetLastWriteTime(strPath & "lotw1.txt")
                Dim cc(0) As String
                cc(0) = " "
                Dim d() As String = attr.Split(cc, StringSplitOptions.None)
                update_lotw_user_date = d(0)
            End If
        Else
            MessageBox.Show(strPath & "lotw1.txt がありません！　インターネット接続はＯＫ？")
            Application.Exit()
        End If

        ' The title bar shows the LoTW list date, so the user can see how current the list is.
        Text = " LoTW : " & update_lotw_user_date

        Try

            ' Both data files must be present; otherwise no download, table building, manager
            ' loading or timer start happens.
            If (FilePointer1 + FilePointer2) = 2 Then

                ' No stored setting, as at the first start, counts as yes.
                If auto_download = "" Then auto_download = "yes"
                If auto_download = "yes" Then

                    ' SNo is set before each download. get_cty_dat_url_sub downloads and parses
                    ' synchronously, while get_DX425News_url_sub only starts navigation, so its
                    ' work finishes later in WebBrowser1_DocumentCompleted.
                    SNo = 3
                    get_cty_dat_url_sub()

                    SNo = 4
                    get_DX425News_url_sub()
                End If

                ' If the cty.dat download step did not already build the prefix tables, they are
                ' built from the local cty.dat now.
                If Button4_sub_flag = 0 Then
                    Button4_sub()
                    Button4_sub_flag = 1
                End If

                ' The form is minimised before the manager list loads. Form1_Load_0, at the end of
                ' this method, may then hide it or restore it according to the setting.
                Me.WindowState = FormWindowState.Minimized

                Dim mng_full_file As String = strPath & "mng_full.txt"
                If System.IO.File.Exists(mng_full_file) Then
                    ' mng_full_mas_flag = 1 tells WndProc that the manager list is in memory. When
                    ' the file is missing, the flag is not set here and the manager search is
                    ' skipped.
                    mng_full_mas_flag = 1
                    read_mng_full_text_split_sub()
                Else
                    MessageBox.Show("ファイル[" & mng_full_file & "]は存在しません。")

                End If

                ' The logging window receives command 30 with "1" before Timer1 starts polling
                ' once a second.
                stop_DX_Entity_Window_sub()
                Timer1.Enabled = True
                Timer1.Interval = 1000
            End If

            ' A handle below 1 means the logging window is not running. Only when it is found are
            ' its executable path and file time read and the window brought to the front.
            Hwnd1 = FindWindow("TThwin", vbNullString)
            If Hwnd1 < 1 Then
            Else
                get_Hamlog_GetLastWriteTime_sub()
                SetForegroundWindow(Hwnd1)
            End If

            ' Fifteen CRLF pairs make a record with every field empty. It is sent as the
            ' initialisation signal described below.
            tmp = vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & vbCrLf
            tmp = tmp & ""

            'Hamlogに初期化のための信号を送る
            cmmd = 15    'Windows申送りコマンド　DATA.TXT 形式　
            CopyData.dwData = cmmd
            cbuff = "" & tmp
            ' cbData is LenB of the text plus one.
            send_str_Len = LenB(tmp)

            CopyData.cbData = send_str_Len + 1
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

            SetForegroundWindow(Hwnd2)

            ' The show/hide setting is applied last, after the minimise above. The JARL member
            ' search page is then loaded, so search_JARL_sub can fill in its form later.
            Form1_Load_0()
            WebBrowser2.Navigate("https://www.jarl.com/Page/Search/MemberSearch.aspx?Language=Jp")

        Catch ex As Exception
            MessageBox.Show("Form1.vb_Form1_Load()_sub_3" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Sends command 30 with "1" when the logging window exists, and does nothing otherwise. cbData
    ''' is 1 here, while thw_Minimized_sub and thw_Normal_sub pass 2 for their one character.
    ''' </summary>
    Private Sub stop_DX_Entity_Window_sub()

        Hwnd1 = FindWindow("TThwin", vbNullString)
        If Hwnd1 < 1 Then

        Else
            cmmd = 30     '30:SetForegroundWindow  1:DX Entity 2:最小化 3:移動せず 4:移動する
            CopyData.dwData = cmmd
            cbuff = "1"
            CopyData.cbData = 1
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

        End If
    End Sub

    ''' <summary>
    ''' Builds the in-memory prefix tables from cty.dat in stages that use temporary files. All
    ''' lines are joined into one, split at ";" into one record per entity, then each record's ":"
    ''' fields and "," prefix list are sorted into the length lists and the exact-call lists.
    ''' Finally ctydat2thwcode.mas is loaded into three parallel lists and the temporary files are
    ''' deleted.
    ''' </summary>
    Private Sub Button4_sub()
        Try

            fileName10 = strPath & "cty.dat"
            Dim sr As New System.IO.StreamReader(fileName10, System.Text.Encoding.Default)

            fileName11 = strPath & "cty_01.txt"
            FileOpen(fileNo11, fileName11, OpenMode.Output)

            ' ReadLine drops the line ends, so the lines are simply concatenated, and a record
            ' spread over several lines becomes one continuous string.
            Buffer1 = ""
            While sr.Peek <> -1
                tmp = sr.ReadLine()
                Buffer1 = Buffer1 & Replace(tmp, vbCrLf, "")
            End While

            sr.Close()
            PrintLine(fileNo11, Buffer1)
            FileClose(fileNo11)
        Catch ex As Exception
            MessageBox.Show("Form1.vb_Button4()_sub_1" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try

            fileName10 = strPath & "cty_01.txt"
            Dim sr As New System.IO.StreamReader(fileName10, System.Text.Encoding.Default)

            fileName11 = strPath & "cty_02.txt"
            FileOpen(fileNo11, fileName11, OpenMode.Output)

            While sr.Peek <> -1

                tmp = sr.ReadLine()

                Dim cc As String
                cc = ";"
                Dim c(0) As String
                c(0) = cc
                ' Each ";" ends an entity record, so each non-blank piece written to cty_02.txt is
                ' one entity with its prefix list. Blank pieces, such as the one after the last
                ' ";", are dropped.
                Dim d() As String = tmp.Split(c, StringSplitOptions.None)
                For i As Integer = d.GetLowerBound(0) To d.GetUpperBound(0)

                    If Trim(d(i)) <> "" Then
                        PrintLine(fileNo11, d(i))
                    End If
                Next
            End While
            sr.Close()

            FileClose(fileNo11)
        Catch ex As Exception
            MessageBox.Show("Form1.vb_Button4()_sub_2" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try

            fileName11 = strPath & "cty_02.txt"
            Dim sr As New System.IO.StreamReader(fileName11, System.Text.Encoding.Default)

            fileName12 = strPath & "cty_03.txt"
            FileOpen(fileNo12, fileName12, OpenMode.Output)

            fileName13 = strPath & "cty_030.txt"
            FileOpen(fileNo13, fileName13, OpenMode.Output)

            fileName14 = strPath & "Unique_callsign.txt"
            FileOpen(fileNo14, fileName14, OpenMode.Output)

            '-----------------------------------------
            FilePointer = 0
            ' FilePointer numbers the entity records from 0. It is written with each line of
            ' cty_03.txt and cty_030.txt.
            ForwardFilePointer5 = 0
            '-----------------------------------------

            While sr.Peek <> -1
                tmp = sr.ReadLine()

                Dim cc As String
                cc = ":"
                Dim c(0) As String
                c(0) = cc
                ' After splitting at ":", d(0) is the entity name, d(7) the primary prefix and
                ' d(8) the comma list of prefixes and exact calls. A record with fewer than nine
                ' fields raises, and the Catch ends the program.
                Dim d() As String = tmp.Split(c, StringSplitOptions.None)
                entity_name = d(0)
                entity = Trim(d(7))

                PrintLine(fileNo12, entity & "," & entity_name & "," & FilePointer.ToString)

                cc = ","
                Dim c2(0) As String
                c2(0) = cc
                Dim d2() As String = d(8).Split(c2, StringSplitOptions.None)
                For ii As Integer = d2.GetLowerBound(0) To d2.GetUpperBound(0)

                    buf = Trim(d2(ii))

                    ' FilePointer1 and FilePointer2 are reused here as character positions, so the
                    ' file-present meaning they had in Form1_Load_sub is gone after this runs.
                    ' Whichever of "(" or "[" comes first ends the prefix. For example,
                    ' "UA9(17)[30]" has "(" at 4 and "[" at 8 and keeps "UA9", while "=XX0XX[75]"
                    ' has only "[" at 7 and keeps "=XX0XX".
                    FilePointer1 = InStr(buf, "(", vbBinaryCompare)
                    FilePointer2 = InStr(buf, "[", vbBinaryCompare)

                    If (FilePointer1 > 0) And (FilePointer2 = 0) Then
                        buf = Strings.Left(buf, FilePointer1 - 1)
                    End If
                    If (FilePointer1 > 0) And (FilePointer2 > 0) Then
                        If FilePointer1 < FilePointer2 Then
                            buf = Strings.Left(buf, FilePointer1 - 1)
                        End If
                    End If
                    If (FilePointer1 = 0) And (FilePointer2 > 0) Then
                        buf = Strings.Left(buf, FilePointer2 - 1)
                    End If
                    If (FilePointer1 > 0) And (FilePointer2 > 0) Then
                        If FilePointer1 > FilePointer2 Then
                            buf = Strings.Left(buf, FilePointer2 - 1)
                        End If
                    End If


                    PrintLine(fileNo12, "  " & buf & "," & entity & "," & FilePointer.ToString)

                    ' An entry containing "=" is a full callsign, not a prefix. It goes, without
                    ' the "=", into the exact-call lists. Unique_callsign.txt gets the same call
                    ' with its entity, where the star-marked entities are mapped to a plain
                    ' prefix.
                    If InStr(buf, "=", vbBinaryCompare) > 0 Then

                        buf = Replace(buf, "=", "")

                        ary_prefix_Unique_callsign.Add(buf)
                        ary_entity_Unique_callsign.Add(entity)

                        ' This is the same star mapping as in Button5_sub, but it is applied only
                        ' to the file output. The in-memory list keeps the original entity, and
                        ' Button5_sub maps it later.
                        entity_ = entity
                        Select Case entity
                            Case "*4U1V"
                                entity_ = "OE"
                            Case "*JW/b"
                                entity_ = "JW"
                            Case "*GM/s"
                                entity_ = "GM"
                            Case "*IG9"
                                entity_ = "I"
                            Case "*IT9"
                                entity_ = "I"
                            Case "*TA1"
                                entity_ = "TA"
                            Case "*Z6"
                                entity_ = ""
                        End Select

                        PrintLine(fileNo14, buf & "," & entity_)
                    Else

                        ' Prefixes are bucketed by length so that Button5_sub can search each
                        ' trimmed length in its own list. Lengths 0 and above 6 match no Case and
                        ' are kept only in the files.
                        len_fp = Len(buf)
                        Select Case len_fp
                            Case 1
                                ary_prefix_Len1.Add(buf)
                                ary_entity_Len1.Add(entity)
                            Case 2
                                ary_prefix_Len2.Add(buf)
                                ary_entity_Len2.Add(entity)
                            Case 3
                                ary_prefix_Len3.Add(buf)
                                ary_entity_Len3.Add(entity)
                            Case 4
                                ary_prefix_Len4.Add(buf)
                                ary_entity_Len4.Add(entity)
                            Case 5
                                ary_prefix_Len5.Add(buf)
                                ary_entity_Len5.Add(entity)
                            Case 6
                                ary_prefix_Len6.Add(buf)
                                ary_entity_Len6.Add(entity)
                        End Select

                    End If
                    PrintLine(fileNo13, buf & "," & entity & "," & FilePointer.ToString)

                Next ii

                FilePointer = FilePointer + 1
            End While
            sr.Close()
            FileClose(fileNo12)
            FileClose(fileNo13)
            FileClose(fileNo14)

        Catch ex As Exception
            MessageBox.Show("Form1.vb_Button4()_sub_3" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            fileName11 = strPath & "ctydat2thwcode.mas"
            Dim sr As New System.IO.StreamReader(fileName11, System.Text.Encoding.Default)

            ' Each line is split at ",". Fields 0, 1 and 3 go to ary_entity_mas, ary_thw_code_mas
            ' and ary_entity_name_mas at the same index, which Button5_sub relies on. A line with
            ' fewer than four fields raises.
            FilePointer2 = 0
            While sr.Peek <> -1
                tmp = sr.ReadLine()

                Dim cc As String
                cc = ","
                Dim c(0) As String
                c(0) = cc
                Dim d() As String = tmp.Split(c, StringSplitOptions.None)
                Buffer1 = Trim(d(0))
                Buffer2 = Trim(d(1))
                Buffer3 = Trim(d(3))


                ary_entity_mas.Add(Buffer1)
                ary_thw_code_mas.Add(Buffer2)
                ary_entity_name_mas.Add(Buffer3)

            End While
            sr.Close()

            '-----------------------------------------------

            DelFileName = strPath & "cty_01.txt"
            ' The intermediate files are removed; lookups use only the in-memory lists from here
            ' on.
            If System.IO.File.Exists(DelFileName) Then
                Dim fi1 As New System.IO.FileInfo(DelFileName)
                fi1.Delete()
            End If

            DelFileName = strPath & "cty_02.txt"
            If System.IO.File.Exists(DelFileName) Then
                Dim fi2 As New System.IO.FileInfo(DelFileName)
                fi2.Delete()
            End If

            DelFileName = strPath & "cty_03.txt"
            If System.IO.File.Exists(DelFileName) Then
                Dim fi3 As New System.IO.FileInfo(DelFileName)
                fi3.Delete()
            End If

            DelFileName = strPath & "cty_030.txt"
            If System.IO.File.Exists(DelFileName) Then
                Dim fi4 As New System.IO.FileInfo(DelFileName)
                fi4.Delete()
            End If

            DelFileName = strPath & "Unique_callsign.txt"
            If System.IO.File.Exists(DelFileName) Then
                Dim fi5 As New System.IO.FileInfo(DelFileName)
                fi5.Delete()
            End If


        Catch ex As Exception
            MessageBox.Show("Form1.vb_Button4()_sub_4" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Resolves thw_call to an entity. It first looks for an exact match in the full-call list.
    ''' Otherwise it strips operating suffixes and finds the longest matching prefix, from length 6
    ''' down to 1. The entity is then mapped through the master lists into get_code, get_qth and
    ''' entity_name, and index1 below 0 means no match.
    ''' </summary>
    Private Sub Button5_sub()
        Try
            thw_call = Trim(thw_call)
            buf = thw_call
            iFind = 0
            get_code_flag = 0
            get_code = ""
            get_qth = ""

            ' index1 carries the result out of both search stages. It keeps the exact-call index
            ' if that matched; otherwise it ends as the last IndexOf result of the prefix loop,
            ' which is -1 when nothing matched or buf is empty.
            ary_entity_Unique_callsign_find_flag = 0
            index1 = ary_prefix_Unique_callsign.IndexOf(buf)
            If index1 >= 0 Then
                entity = ary_entity_Unique_callsign(index1)
                iFind = 1

                ary_entity_Unique_callsign_find_flag = 1
                index3 = index1
            End If

        Catch ex As Exception
            MessageBox.Show("Form1.vb_Button5()_sub_1" & vbCrLf & ex.Message)
            Application.Exit()
        End Try


        If iFind = 0 Then
            Try
                ' "/MM" and "/AM" must be removed before "/M", or "/MM" would leave a stray "M".
                ' Digit suffixes "/0" to "/9" are removed as well, so "XX1YY/3" becomes "XX1YY".
                buf = Replace(buf, "/P", "")
                buf = Replace(buf, "/QRP", "")
                buf = Replace(buf, "/MM", "")
                buf = Replace(buf, "/AM", "")
                buf = Replace(buf, "/M", "")
                For i As Integer = 0 To 9
                    buf = Replace(buf, "/" & i.ToString, "")

                Next

                ' When a "/" remains, the shorter side is searched as the prefix, with the left
                ' side chosen on a tie. For example, "XX/YY1ZZ" searches "XX". Only the first two
                ' parts are looked at.
                If InStr(buf, "/") > 0 Then
                    Dim cc As String
                    cc = "/"
                    Dim c(0) As String
                    c(0) = cc
                    Dim d() As String = buf.Split(c, StringSplitOptions.None)
                    buf_left = d(0)
                    buf_right = d(1)

                    len_left = Len(d(0))
                    len_right = Len(d(1))
                    If len_left < len_right Then
                        buf = buf_left
                    ElseIf len_left = len_right Then
                        buf = buf_left
                    Else
                        buf = buf_right
                    End If

                End If

            Catch ex As Exception
                MessageBox.Show("Form1.vb_Button5()_sub_2" & vbCrLf & ex.Message)
                Application.Exit()
            End Try

            Try
                ' Tries the longest leading part first and stops at the first hit, so "XX1YY" is
                ' tried as "XX1YY", "XX1Y", "XX1", "XX" and "X" in turn. Lengths above 6 match no
                ' Case and fall through to shorter ones.
                FilePointer = Len(buf)
                For i As Integer = FilePointer To 1 Step -1
                    FilePointer1 = i
                    search_callsign = Strings.Left(buf, FilePointer1)
                    Select Case FilePointer1
                        Case 6
                            index1 = ary_prefix_Len6.IndexOf(search_callsign)
                            If index1 >= 0 Then
                                entity = ary_entity_Len6(index1)
                                Exit For
                            End If
                        Case 5
                            index1 = ary_prefix_Len5.IndexOf(search_callsign)
                            If index1 >= 0 Then
                                entity = ary_entity_Len5(index1)
                                Exit For
                            End If
                        Case 4
                            index1 = ary_prefix_Len4.IndexOf(search_callsign)
                            If index1 >= 0 Then
                                entity = ary_entity_Len4(index1)
                                Exit For
                            End If
                        Case 3
                            index1 = ary_prefix_Len3.IndexOf(search_callsign)
                            If index1 >= 0 Then
                                entity = ary_entity_Len3(index1)
                                Exit For
                            End If
                        Case 2
                            index1 = ary_prefix_Len2.IndexOf(search_callsign)
                            If index1 >= 0 Then
                                entity = ary_entity_Len2(index1)
                                Exit For
                            End If
                        Case 1
                            index1 = ary_prefix_Len1.IndexOf(search_callsign)
                            If index1 >= 0 Then
                                entity = ary_entity_Len1(index1)
                                Exit For
                            End If
                    End Select

                Next
            Catch ex As Exception
                MessageBox.Show("Form1.vb_Button5()_sub_3" & vbCrLf & ex.Message)
                Application.Exit()
            End Try
        End If

        Try
            '-------------------
            If index1 >= 0 Then
                ' The star-marked entries and the two JD variants are renamed to the entity names
                ' used in ctydat2thwcode.mas before the code lookup.
                get_code_flag = 1
                Select Case entity
                    Case "*4U1V"
                        entity = "OE"
                    Case "*JW/b"
                        entity = "JW"
                    Case "*GM/s"
                        entity = "GM"
                    Case "*IG9"
                        entity = "I"
                    Case "*IT9"
                        entity = "I"
                    Case "*TA1"
                        entity = "TA"
                    Case "*Z6"
                        entity = ""
                    Case "JD/o"
                        entity = "JD1/o"
                    Case "JD/m"
                        entity = "JD1/m"

                End Select
                index2 = ary_entity_mas.IndexOf(entity)
                If index2 >= 0 Then

                    get_code = ary_thw_code_mas(index2)
                    entity_name = ary_entity_name_mas(index2)
                    get_qth = ary_entity_name_mas(index2)

                Else
                    ' An entity found with no master entry gets master row 192 only when it came
                    ' from the exact-call list. A prefix hit without a master entry leaves
                    ' get_code and get_qth empty.
                    If ary_entity_Unique_callsign_find_flag = 1 Then
                        index3 = 192
                        get_code = ary_thw_code_mas(index3)
                        entity_name = ary_entity_name_mas(index3)
                        get_qth = ary_entity_name_mas(index3)
                    End If

                End If

            End If

        Catch ex As Exception
            MessageBox.Show("Form1.vb_Button5()_sub_4" & vbCrLf & ex.Message)
            Application.Exit()
        End Try


    End Sub

    ''' <summary>
    ''' Handles WM_COPYDATA records from the logging program and passes every other message to the
    ''' base class. lpData is split at CR: field 1 is read as the callsign, 2 as the date, 8 as the
    ''' code and 12 as the QTH. The record therefore needs at least 13 fields, and this method has
    ''' no Catch.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = Hamlog.WM_COPYDATA Then

            Dim st As New Hamlog.COPYDATASTRUCT
            st = CType(Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(Hamlog.COPYDATASTRUCT)), Hamlog.COPYDATASTRUCT)
            tmp_thw = st.lpData
            Dim d2() As String = tmp_thw.Split(CChar(vbCr))

            '----------------------------------------------------------------  F1へcall 送信

            thw_call = Trim(d2(1))
            ' Splitting only at CR leaves an LF at the start of each field. The Replace calls
            ' remove it, which Trim alone would not do, since Trim removes spaces only.
            thw_call = Replace(thw_call, vbCr, "")
            thw_call = Replace(thw_call, vbLf, "")
            thw_call = Replace(thw_call, vbCrLf, "")
            Buffer1 = thw_call

            ' Label11 shows progress through a suffix: "_#" on arrival, "_*" once the record
            ' differs from the last one processed, and "_%" when it will be processed.
            Label11.Text = Buffer2 & "_#"
            Label11.Refresh()

            ' The date must be longer than 6 characters after the spaces are removed, or the
            ' record is not processed below.
            thw_date_flag = 0
            thw_date = Trim(d2(2))
            thw_date = Replace(thw_date, " ", "")
            thw_date = Replace(thw_date, " ", "")
            thw_date = Replace(thw_date, " ", "")
            thw_date = Replace(thw_date, " ", "")

            thw_date = Trim(thw_date)

            FilePointer = Len(thw_date)
            If Len(thw_date) > 6 Then
                thw_date_flag = thw_date_flag + 1
            End If

            '-------------------------------------------------------------------------------
            thw_code = Trim(d2(8))
            ' Code and QTH get the same line-end cleanup as the callsign, because both take part
            ' in the repeat check that follows.
            thw_qth = Trim(d2(12))
            thw_code = Replace(thw_code, vbCr, "")
            thw_code = Replace(thw_code, vbLf, "")
            thw_code = Replace(thw_code, vbCrLf, "")
            thw_qth = Replace(thw_qth, vbCr, "")
            thw_qth = Replace(thw_qth, vbLf, "")
            thw_qth = Replace(thw_qth, vbCrLf, "")


            ' The same code and call as the last processed record means nothing has changed, so
            ' the message is ignored. The pair is stored only after a full run below, so a record
            ' that stops early is checked again next time.
            If (get_from_thw_code_mae = thw_code) And (get_from_thw_call_mae = thw_call) Then

                Exit Sub

            End If

            Buffer2 = thw_call

            Label11.Text = Buffer2 & "_*"
            Label11.Refresh()

            If (Trim(thw_call) <> "") And (thw_date_flag > 0) Then

                Buffer3 = thw_call

                Label11.Text = Buffer3 & "_%"
                Label11.Refresh()

                ' Timer1 stays off while the lookups and downloads run and is switched back on at
                ' the end.
                Timer1.Enabled = False
                send_code = ""
                send_qth = ""
                send_qsl = ""
                send_rmks1 = ""
                send_rmks2 = ""
                send_mng = ""
                got_mng = ""

                ' tenso_fp is raised to 1 after the record is sent or when a JARL search starts,
                ' and is reset to 0 after the LoTW checks.
                tenso_fp = 0

                ' Button5_sub fills get_code and get_qth. When it finds no match, they are empty.
                Button5_sub()
                send_code = get_code
                send_qth = get_qth

                ' The beam heading, continent and entity are shown only when get_beem comes back
                ' non-empty; otherwise the three labels are cleared.
                If get_code <> "" Then
                    get_beem = ""
                    get_continent = ""
                    get_entity = ""
                    get_beem_of_get_code_sub()

                    If get_beem <> "" Then

                        Label1.Text = get_beem & "° "
                        Label5.Text = get_continent
                        Label6.Text = get_entity
                    Else
                        Label1.Text = ""
                        Label5.Text = ""
                        Label6.Text = ""
                    End If
                End If

                ' The QRZ page is fetched for every processed record, whatever the code.
                get_QRZcom_sub()


                ' Records whose code is "500A" skip the manager search and are not sent back to
                ' the logging window.
                If get_code <> "500A" Then

                    Label10.Text = ""
                    Label10.Refresh()

                    If mng_full_mas_flag = 1 Then

                        ' find_mng_flag = 1 means a manager was found, and its call is then in
                        ' got_mng.
                        search_mng_full_text_split_sub()

                        If find_mng_flag = 1 Then

                            send_mng = got_mng


                        End If
                    End If

                    ' code_qth_MNG_send_to_THW_sub reads send_mng and got_mng, so the manager
                    ' search above must run first.
                    code_qth_MNG_send_to_THW_sub()

                    tenso_fp = 1

                End If

                ' calls_chk takes the longer side of a "/", with the right side chosen on a tie,
                ' for check_JA_DX_sub. search_JARL_sub splits the call again in its own way.
                If InStr(thw_call, "/") > 0 Then
                    Dim cc As String
                    cc = "/"
                    Dim c(0) As String
                    c(0) = cc
                    Dim d() As String = thw_call.Split(c, StringSplitOptions.None)
                    If Len(d(0)) > Len(d(1)) Then
                        calls_chk = d(0)
                    Else
                        calls_chk = d(1)
                    End If
                Else
                    calls_chk = thw_call
                End If

                '----------------------------------------------------------------
                check_JA_DX_sub()
                If ja_flag = 1 Then

                    tenso_fp = 1

                    search_JARL_sub()

                End If
                '----------------------------------------------------------------

                search_LoTW_User_sub()
                ' Runs after search_LoTW_User_sub on the same call and always sets or clears
                ' Label3 and Label4, so its result is the one left on screen.
                search_LoTW_User_split_sub()

                tenso_fp = 0

                get_from_thw_call_mae = thw_call
                get_from_thw_code_mae = thw_code

                Timer1.Enabled = True

            End If

        Else

            '他のメッセージに対してはデフォルトの処理を行う
            MyBase.WndProc(m)

        End If

    End Sub

    ''' <summary>
    ''' Looks up the exact call in the single full LoTW list. A hit needs an index above 0. A hit is
    ''' shown as a popup or by flashing the form, according to disp_msgbox; otherwise the two labels
    ''' are cleared.
    ''' </summary>
    Private Sub search_LoTW_User_sub()
        index_lotw = 0
        disp_flag = 0

        index_lotw = lotw_user_txt_ary.IndexOf(thw_call)
        If index_lotw > 0 Then

            If disp_msgbox = "yes" Then
                disp_LoTW_User_sub_msgbox()
            Else
                disp_LoTW_User_sub_form1()
            End If

        Else
            Label3.Text = ""
            Label4.Text = ""
            Label3.Refresh()
            Label4.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' The logging window gets command 30 with "3" before the popup and "4" after it. The popup
    ''' closes itself after one second and shows the information icon.
    ''' </summary>
    Private Sub disp_LoTW_User_sub_msgbox()
        ' disp_flag = 1 records that a LoTW hit was shown; both searches reset it to 0 first.
        disp_flag = 1
        Label3.Text = thw_call
        Label3.ForeColor = Color.Blue
        Label4.Text = "LoTW User"
        Label4.ForeColor = Color.Red
        Label3.Refresh()
        Label4.Refresh()

        thw_Minimized_sub()

        Dim ret As New System.Windows.Forms.DialogResult
        ret = CreateObject("WScript.Shell").Popup("　　　ＬｏＴＷ　Ｕｓｅｒ", 1, thw_call, MessageBoxIcon.Information)

        thw_Normal_sub()
    End Sub

    ''' <summary>
    ''' Flashes the form for about one second. From the minimised state it is restored on top and
    ''' then minimised again; otherwise it is only held on top for that second. The Sleep blocks the
    ''' UI thread, so nothing else runs meanwhile.
    ''' </summary>
    Private Sub disp_LoTW_User_sub_form1()
        disp_flag = 1
        Label3.Text = thw_call
        Label3.ForeColor = Color.Blue
        Label4.Text = "LoTW User"
        Label4.ForeColor = Color.Red
        Label3.Refresh()
        Label4.Refresh()
        '--------------------------------------------------------------------------------

        Select Case Me.WindowState
            Case FormWindowState.Minimized

                Me.TopMost = True
                Me.WindowState = System.Windows.Forms.FormWindowState.Normal
                Me.Refresh()
                Dim sw As Stopwatch = Stopwatch.StartNew()
                System.Threading.Thread.Sleep(1000)
                sw.Stop()

                Me.WindowState = FormWindowState.Minimized
                Me.TopMost = False
            Case Else

                Me.TopMost = True
                Dim sw As Stopwatch = Stopwatch.StartNew()
                System.Threading.Thread.Sleep(1000)
                sw.Stop()
                Me.TopMost = False

        End Select

    End Sub

    ''' <summary>
    ''' Sends get_code and get_qth as two separate messages, to the code and QTH fields. Each cbData
    ''' is the character count plus one.
    ''' </summary>
    Private Sub Button6_sub()
        cmmd = 8    'CODE1 データファイル CODE1行目
        cmmd = cmmd Or 131072

        CopyData.dwData = cmmd
        cbuff = "" & get_code

        get_code_Len = Len(get_code)


        CopyData.cbData = get_code_Len + 1
        CopyData.lpData = cbuff
        Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

        '-----------------------------------------------------
        cmmd = 12    'QTH1 データファイル QTH1行目
        cmmd = cmmd Or 131072

        CopyData.dwData = cmmd
        cbuff = "" & get_qth

        get_qth_Len = Len(get_qth)


        CopyData.cbData = get_qth_Len + 1
        CopyData.lpData = cbuff
        Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)
    End Sub

    ''' <summary>
    ''' Exact lookup of thw_call in ary_thw_callsign. The manager is read from ary_mng_callsign at
    ''' the same index, so the two lists must stay parallel. find_mng_flag stays 0 when nothing is
    ''' found.
    ''' </summary>
    Private Sub MNG_search_sub()
        Try
            find_mng_flag = 0
            index1 = ary_thw_callsign.IndexOf(thw_call)
            If index1 >= 0 Then
                got_mng = ary_mng_callsign(index1)
                find_mng_flag = 1

            End If
        Catch ex As Exception
            MessageBox.Show("Form1.vb_MNG_search_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Sends "M" to the QSL field, then the manager call to Remarks 1 or Remarks 2.
    ''' </summary>
    Private Sub MNG_send_to_THW_sub()

        Try

            cmmd = 10   'QSL1 データファイル QSL1行目

            CopyData.dwData = cmmd
            cbuff = "" & "M"

            CopyData.cbData = 2
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

            '---------------------------------------------------

            If set_mng_rmks = "rmks1" Then
                cmmd = 13    'QSL_MANAGER データファイル REMARKS1行目
            ElseIf set_mng_rmks = "rmks2" Then
                cmmd = 14    'QSL_VIA データファイル REMARKS2行目
            End If
            ' If set_mng_rmks is neither "rmks1" nor "rmks2", cmmd is still 10 from the first
            ' send, so the manager call goes to the QSL field.
            CopyData.dwData = cmmd
            cbuff = "" & got_mng
            got_mng_Len = Len(got_mng)

            CopyData.cbData = got_mng_Len + 1
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

            If Hwnd2 > 0 Then
                If Trim(thw_call) = "" Then
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Form1.vb_MNG_send_to_THW_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Sends one record with command 15, with fields in this order: eight empty fields, the code,
    ''' an empty field, the QSL mark, an empty field, the QTH, Remarks 1 and Remarks 2. The code
    ''' lands at field 8 and the QTH at field 12, the same positions WndProc reads them from, so the
    ''' number of empty lines must not change.
    ''' </summary>
    Private Sub code_qth_MNG_send_to_THW_sub()

        ' A found manager sets the QSL mark to "M" and fills only the remarks field chosen by the
        ' radio buttons. The other remarks field stays empty from the reset in WndProc.
        If send_mng <> "" Then
            send_qsl = "M"
            If set_mng_rmks = "rmks1" Then
                send_rmks1 = got_mng
            ElseIf set_mng_rmks = "rmks2" Then
                send_rmks2 = got_mng
            End If
        End If

        Buffer1 = send_code
        Buffer2 = send_qth

        str_thw_code_qth_qsl_mng = vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf

        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & send_code & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & send_qsl & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & send_qth & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & send_rmks1 & vbCrLf
        str_thw_code_qth_qsl_mng = str_thw_code_qth_qsl_mng & send_rmks2


        'Hamlogにデータを送る
        cmmd = 15    'Windows申送りコマンド　DATA.TXT 形式　
        CopyData.dwData = cmmd
        cbuff = "" & str_thw_code_qth_qsl_mng
        send_str_Len = LenB(str_thw_code_qth_qsl_mng)

        CopyData.cbData = send_str_Len + 1
        CopyData.lpData = cbuff
        Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

        SetForegroundWindow(Hwnd2)

    End Sub

    ''' <summary>
    ''' Each change writes the ini file. The button that becomes unchecked only changes colour,
    ''' because the other button's handler stores the new choice.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton1.Checked = True Then
            set_mng_rmks = "rmks1"
            RadioButton1.ForeColor = Color.Blue
        Else
            RadioButton1.ForeColor = Color.Black
        End If
        IniFile.ini_write()
    End Sub

    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked = True Then
            set_mng_rmks = "rmks2"
            RadioButton2.ForeColor = Color.Blue
        Else
            RadioButton2.ForeColor = Color.Black
        End If
        IniFile.ini_write()
    End Sub

    ''' <summary>
    ''' With auto_download "yes", Form1_Load_sub fetches cty.dat and the DX news at the next start.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            CheckBox1.ForeColor = Color.Blue
            auto_download = "yes"
        Else
            CheckBox1.ForeColor = Color.Black
            auto_download = "no"
        End If
        IniFile.ini_write()

    End Sub

    ''' <summary>
    ''' With "yes", Timer1_Tick brings the logging window forward while this form is minimised and
    ''' no call has been received.
    ''' </summary>
    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        If CheckBox2.Checked = True Then
            CheckBox2.ForeColor = Color.Blue
            thw_window_active = "yes"
        Else
            CheckBox2.ForeColor = Color.Black
            thw_window_active = "no"
        End If
        IniFile.ini_write()
    End Sub

    ''' <summary>
    ''' Sets the cty.dat site address and SNo 3 without starting any download.
    ''' </summary>
    Private Sub get_cty_dat_url_sub_org()

        myUrl = "http://www.country-files.com/"
        SNo = 3

    End Sub


    ''' <summary>
    ''' Downloads the cty.dat site's front page and rewrites it so that each tag ends a line. It
    ''' then reads the release label and the first ".zip" download link. When the link's version is
    ''' higher than cty_dat_ver_ini, the zip is downloaded and unpacked, the version is stored and
    ''' the prefix tables are built from the new file.
    ''' </summary>
    Private Sub get_cty_dat_url_sub()

        '-----------------------------------------------------------------------------------
        web_url = "http://www.country-files.com/"
        save_fileName1 = strPath & "cty_dat.htm"
        ' URLDownloadToFile returns 0 on success. Any other result skips this whole method, and
        ' Form1_Load_sub then builds the tables from the local cty.dat.
        IniFile.LastResult = URLDownloadToFile(0, web_url, save_fileName1, 0, 0)
        If IniFile.LastResult = 0 Then    'ダウンロード成功

            fileName16 = strPath & "cty_dat_1.txt"
            FileOpen(fileNo16, fileName16, OpenMode.Output)

            Dim sr As New System.IO.StreamReader(save_fileName1, System.Text.Encoding.Default)
            While sr.Peek <> -1
                tmp = sr.ReadLine()
                ' Breaking the text after every ">" puts each tag end on its own line, so the scan
                ' below can match link text line by line.
                tmp = Replace(tmp, vbCr, vbCrLf)
                tmp = Replace(tmp, vbLf, vbCrLf)
                tmp = Replace(tmp, ">", ">" & vbCrLf)
                PrintLine(fileNo16, tmp)

            End While
            sr.Close()
            FileClose(fileNo16)


            '--------------------------------------------------------------------------------

            fileName15 = strPath & "cty_dat_1.txt"
            ' cty_dat_2.txt receives only the link and version that were found.
            fileName16 = strPath & "cty_dat_2.txt"
            FileOpen(fileNo16, fileName16, OpenMode.Output)

            FilePointer1 = 0
            Dim sr15 As New System.IO.StreamReader(fileName15, System.Text.Encoding.Default)
            While sr15.Peek <> -1
                tmp = sr15.ReadLine()

                tmp = Replace(tmp, vbTab, "")
                tmp = Replace(tmp, Chr(34), "")

                buf = tmp
                ' The first line starting with "CTY-" supplies the release label from the part
                ' after its first ";". FilePointer1 stops later lines from overwriting it.
                If Strings.Left(tmp, 4) = "CTY-" And FilePointer1 = 0 Then
                    Dim cc As String
                    cc = ";"
                    Dim c(0) As String
                    c(0) = cc
                    Dim d() As String = tmp.Split(c, StringSplitOptions.None)
                    TempText1 = d(1)
                    TempText1 = Replace(TempText1, "</a>", "")
                    cty_dat_update = Trim(TempText1)
                    FilePointer1 = 1
                    '--------------------------------------------------
                End If

                If InStr(tmp, "/cty/download/") > 0 Then


                    If InStr(tmp, ".zip") > 0 Then


                        Dim cc As String
                        cc = "</a>"
                        Dim c(0) As String
                        c(0) = cc
                        ' The link line is cut at "</a>" and the href lead-in is removed. The text
                        ' is then split at "/", and d1(5), with "cty-" and ".zip>" removed,
                        ' becomes the web version.
                        Dim d() As String = tmp.Split(c, StringSplitOptions.None)
                        Buffer1 = d(0)
                        Buffer1 = Replace(Buffer1, "Download: [ <a href=", "")

                        cc = "/"
                        Dim c1(0) As String
                        c1(0) = cc
                        Dim d1() As String = Buffer1.Split(c1, StringSplitOptions.None)
                        Buffer2 = d1(1)

                        TempText1 = d1(5)
                        TempText1 = Replace(TempText1, "cty-", "")

                        cty_dat_ver_web = Replace(TempText1, ".zip>", "")

                        cty_dat_ver_web_url = Replace(Buffer1, ">", "")

                        ' Val compares the versions as numbers. A missing or non-numeric stored
                        ' version gives 0, so any numeric web version above 0 starts the download.
                        If (Val(cty_dat_ver_ini)) < (Val(cty_dat_ver_web)) Then

                            cty_dat_ver_web_tmpl = tmp
                            DL_ctydat_sub()
                            unzip_sub()
                            cty_dat_ver_ini = cty_dat_ver_web
                            IniFile.ini_write()

                            If Button4_sub_flag = 0 Then

                                Button4_sub()
                                Button4_sub_flag = 1
                            End If
                        End If

                        PrintLine(fileNo16, cty_dat_ver_web_url & "," & cty_dat_ver_web)

                        ' Only the first matching zip link is used.
                        Exit While
                    End If
                End If

            End While
            sr15.Close()

            '-----------------------------------------
            FileClose(fileNo16)

            ' When no newer version was found, or the link was missing, the tables are still built
            ' from the local cty.dat.
            If Button4_sub_flag = 0 Then
                Button4_sub()
                Button4_sub_flag = 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when WebBrowser1 has loaded a page and chooses the parser by SNo: 3 scans the links for
    ''' the cty.dat zip, and 4 scans the DX news index. Each call repeats the scan from the start.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        Dim i As Integer = 0
        Dim e1 As HtmlElement = Nothing
        Dim s As String = ""
        Dim href As String
        Dim txt As String

        'ファイルオープン
        Select Case SNo

            Case 3
                fileName16 = strPath & "cty_dat_url.txt"
                FileOpen(fileNo16, fileName16, OpenMode.Output)

                With WebBrowser1
                    'すべての<a>タグを列挙する
                    For Each e1 In .Document.GetElementsByTagName("A")

                        '.GetAttribute()引数にプロパティ名を指定し、プロパティ値を取り出し
                        '.InnerText()要素の中の文字オンリー　（PC上の見るままのテキスト取り出し
                        href = e1.GetAttribute("href")
                        txt = e1.InnerText
                        s = href & "," & txt

                        ' The first link with the cty download path and ".zip" decides the result.
                        ' Its text, with "CTY-" removed, is the web version, which is compared as
                        ' a number with the stored one.
                        If InStr(href, "/cty/download/cty-") > 0 Then

                            If InStr(href, ".zip") > 0 Then
                                PrintLine(fileNo2, href & "," & txt)
                                cty_dat_ver_web = Replace(txt, "CTY-", "")
                                If (Val(cty_dat_ver_ini)) < (Val(cty_dat_ver_web)) Then
                                    cty_dat_ver_web_url = href
                                    DL_ctydat_sub()
                                    unzip_sub()

                                    cty_dat_ver_ini = cty_dat_ver_web
                                    IniFile.ini_write()

                                End If

                                Exit For
                            End If
                        End If
                        i = i + 1
                    Next

                End With
                FileClose(fileNo16)


                If Button4_sub_flag = 0 Then
                    Button4_sub()
                    Button4_sub_flag = 1
                End If

            Case 4

                ' i, URL_ary_fp and f_name_ary_fp start at 0 and advance together for every link,
                ' matched or not. f_name_ary(i) therefore reads back the text that was just
                ' stored.
                URL_ary_fp = 0
                f_name_ary_fp = 0


                i = 0
                With WebBrowser1
                    'すべての<a>タグを列挙する
                    For Each e1 In .Document.GetElementsByTagName("A")

                        href = e1.GetAttribute("href")
                        txt = e1.InnerText

                        If InStr(txt, "425DXNews #") > 0 Then

                            href = Trim(href)
                            txt = Trim(txt)

                            s = href & "," & txt
                            URL_ary(URL_ary_fp) = href

                            f_name_ary(f_name_ary_fp) = txt


                            tmp = f_name_ary(i)
                            Dim cc As String
                            cc = "#"
                            Dim c(0) As String
                            c(0) = cc
                            Dim d() As String = tmp.Split(c, StringSplitOptions.None)
                            ' Split at "#", d(1) is the issue number. For example, "425DXNews
                            ' #1234" gives "1234", and CLng(1234) And 1 is 0, so IsOdd is False.
                            DX425News_no = d(1)
                            DX425News_no_web = d(1)


                            ' The text after "#" must be a whole number for CLng. Only even issue
                            ' numbers pass. The first even issue above DX425News_no_ini is saved
                            ' to the ini file after DL_DX425News_sub has downloaded and read it,
                            ' and the scan stops.
                            IsOdd = (CLng(d(1)) And 1)
                            If IsOdd = False Then
                                If (Val(DX425News_no_ini) < Val(DX425News_no_web)) Then
                                    DX425News_no_ini = DX425News_no_web
                                    DX425News_no_web_url = href
                                    DL_DX425News_sub()
                                    IniFile.ini_write()

                                    Exit For
                                End If
                            End If


                        End If

                        URL_ary_fp = URL_ary_fp + 1
                        f_name_ary_fp = f_name_ary_fp + 1

                        i = i + 1
                    Next

                End With


        End Select
    End Sub

    ''' <summary>
    ''' Only starts navigation. The parsing happens when WebBrowser1_DocumentCompleted runs with SNo
    ''' 4.
    ''' </summary>
    Private Sub get_DX425News_url_sub()

        myUrl = "http://www.425dxn.org/425/indbulle.html"
        SNo = 4
        WebBrowser1.Navigate(myUrl)

    End Sub

    ''' <summary>
    ''' The position is saved only in the normal state, so a minimised or maximised form keeps the
    ''' position saved earlier.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Select Case Me.WindowState
            Case FormWindowState.Normal
                Form1_Top = Me.Top
                Form1_Left = Me.Left
                Form1_Height = Me.Height
                Form1_Width = Me.Width

                save_posi_Form1()
        End Select
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Saves the position only in the normal state, as the Exit menu does.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Select Case Me.WindowState
            Case FormWindowState.Normal

                Form1_Top = Me.Top
                Form1_Left = Me.Left
                Form1_Height = Me.Height
                Form1_Width = Me.Width

                save_posi_Form1()
        End Select
        ' The program ends here. Under Mono, Application.Exit would raise FormClosing again, a message
        ' box shown by code that runs on after an Application.Exit takes the quit message, and
        ' Environment.Exit waits on the finalizers while Application.Exit holds its lock.
        Process.GetCurrentProcess().Kill()
    End Sub

    ''' <summary>
    ''' Reads the key=value lines written by save_posi_Form1 and keeps the text after each key.
    ''' Lines without a known key are skipped.
    ''' </summary>
    Private Sub load_posi_Form1()

        fileName15 = strPath & "get_CtyMng_posi.ini"
        FileOpen(fileNo15, fileName15, OpenMode.Input)
        Do Until EOF(fileNo15)
            Input(fileNo15, tmp)
            If InStr(tmp, "Form1_Top=") > 0 Then
                Form1_Top = Replace(tmp, "Form1_Top=", "")
            End If
            If InStr(tmp, "Form1_Left=") > 0 Then
                Form1_Left = Replace(tmp, "Form1_Left=", "")
            End If
            If InStr(tmp, "Form1_Height=") > 0 Then
                Form1_Height = Replace(tmp, "Form1_Height=", "")
            End If
            If InStr(tmp, "Form1_Width=") > 0 Then
                Form1_Width = Replace(tmp, "Form1_Width=", "")
            End If

        Loop
        FileClose(fileNo15)

    End Sub

    ''' <summary>
    ''' Overwrites the file with the four values, in the key=value form that load_posi_Form1 reads.
    ''' </summary>
    Private Sub save_posi_Form1()
        Form1_Top = Me.Top.ToString
        Form1_Left = Me.Left.ToString
        Form1_Height = Me.Height.ToString
        Form1_Width = Me.Width.ToString

        fileName15 = strPath & "get_CtyMng_posi.ini"
        FileOpen(fileNo15, fileName15, OpenMode.Output)

        PrintLine(fileNo15, "Form1_Top=" & Form1_Top)
        PrintLine(fileNo15, "Form1_Left=" & Form1_Left)
        PrintLine(fileNo15, "Form1_Height=" & Form1_Height)
        PrintLine(fileNo15, "Form1_Width=" & Form1_Width)

        FileClose(fileNo15)
    End Sub

    ''' <summary>
    ''' Runs once a second. When the logging window is missing, it warns once and calls
    ''' Application.Exit; otherwise it sends command 115 with no data on every tick.
    ''' SetForegroundWindow is called only while this form is minimised, thw_window_active is "yes"
    ''' and no call has been received.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Try


            Hwnd1 = FindWindow("TThwin", vbNullString)

            If Hwnd1 < 1 Then
                If hamlog_flag = 0 Then
                    hamlog_flag = 1
                    ' hamlog_flag is set before the MsgBox, so a tick that arrives while the box
                    ' is open does not show a second box.
                    MsgBox("ハムログが起動していない、起動して下さい。")

                    Application.Exit()
                End If
            End If

            Select Case Me.WindowState
                Case FormWindowState.Minimized
                    '待機中
                    cmmd = 115    'ウインドウを手前に表示
                    CopyData.dwData = cmmd
                    cbuff = Nothing
                    ' cbData 0 sends the command with no payload.
                    CopyData.cbData = 0
                    Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)
                    If Hwnd2 > 0 Then
                        If thw_window_active = "yes" Then
                            If Trim(thw_call) = "" Then
                                SetForegroundWindow(Hwnd2)
                            End If
                        End If
                    End If

                Case FormWindowState.Normal
                    cmmd = 115    'ウインドウを手前に表示
                    CopyData.dwData = cmmd
                    cbuff = Nothing
                    CopyData.cbData = 0
                    Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)
            End Select

        Catch ex As Exception
            MessageBox.Show("Form1.vb_Timer1_Tick()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Picks one of 36 lists by the call's first character, A to Z or 0 to 9, and searches it for
    ''' the exact call. Any other first character, or an empty call, leaves index_lotw at -1 and
    ''' clears the labels.
    ''' </summary>
    Private Sub search_LoTW_User_split_sub()
        index_lotw = -1
        disp_flag = 0

        str1 = Strings.Left(thw_call, 1)

        Select Case str1
            Case "A"
                index_lotw = lotw_A_ary.IndexOf(thw_call)
            Case "B"
                index_lotw = lotw_B_ary.IndexOf(thw_call)
            Case "C"
                index_lotw = lotw_C_ary.IndexOf(thw_call)
            Case "D"
                index_lotw = lotw_D_ary.IndexOf(thw_call)
            Case "E"
                index_lotw = lotw_E_ary.IndexOf(thw_call)
            Case "F"
                index_lotw = lotw_F_ary.IndexOf(thw_call)
            Case "G"
                index_lotw = lotw_G_ary.IndexOf(thw_call)
            Case "H"
                index_lotw = lotw_H_ary.IndexOf(thw_call)
            Case "I"
                index_lotw = lotw_I_ary.IndexOf(thw_call)
            Case "J"
                index_lotw = lotw_J_ary.IndexOf(thw_call)
            Case "K"
                index_lotw = lotw_K_ary.IndexOf(thw_call)
            Case "L"
                index_lotw = lotw_L_ary.IndexOf(thw_call)
            Case "M"
                index_lotw = lotw_M_ary.IndexOf(thw_call)
            Case "N"
                index_lotw = lotw_N_ary.IndexOf(thw_call)
            Case "O"
                index_lotw = lotw_O_ary.IndexOf(thw_call)
            Case "P"
                index_lotw = lotw_P_ary.IndexOf(thw_call)
            Case "Q"
                index_lotw = lotw_Q_ary.IndexOf(thw_call)
            Case "R"
                index_lotw = lotw_R_ary.IndexOf(thw_call)
            Case "S"
                index_lotw = lotw_S_ary.IndexOf(thw_call)
            Case "T"
                index_lotw = lotw_T_ary.IndexOf(thw_call)
            Case "U"
                index_lotw = lotw_U_ary.IndexOf(thw_call)
            Case "V"
                index_lotw = lotw_V_ary.IndexOf(thw_call)
            Case "W"
                index_lotw = lotw_W_ary.IndexOf(thw_call)
            Case "X"
                index_lotw = lotw_X_ary.IndexOf(thw_call)
            Case "Y"
                index_lotw = lotw_Y_ary.IndexOf(thw_call)
            Case "Z"
                index_lotw = lotw_Z_ary.IndexOf(thw_call)
            Case "0"
                index_lotw = lotw_0_ary.IndexOf(thw_call)
            Case "1"
                index_lotw = lotw_1_ary.IndexOf(thw_call)
            Case "2"
                index_lotw = lotw_2_ary.IndexOf(thw_call)
            Case "3"
                index_lotw = lotw_3_ary.IndexOf(thw_call)
            Case "4"
                index_lotw = lotw_4_ary.IndexOf(thw_call)
            Case "5"
                index_lotw = lotw_5_ary.IndexOf(thw_call)
            Case "6"
                index_lotw = lotw_6_ary.IndexOf(thw_call)
            Case "7"
                index_lotw = lotw_7_ary.IndexOf(thw_call)
            Case "8"
                index_lotw = lotw_8_ary.IndexOf(thw_call)
            Case "9"
                index_lotw = lotw_9_ary.IndexOf(thw_call)

        End Select

        ' Unlike search_LoTW_User_sub, index 0 counts as found here.
        If index_lotw >= 0 Then

            If disp_msgbox = "yes" Then
                disp_LoTW_User_sub_msgbox()
            Else
                disp_LoTW_User_sub_form1()
            End If

        Else
            Label3.Text = ""
            Label4.Text = ""
            Label3.Refresh()
            Label4.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' With disp_msgbox "yes", a LoTW hit shows the self-closing popup instead of flashing the
    ''' form.
    ''' </summary>
    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        If CheckBox3.Checked = True Then
            CheckBox3.ForeColor = Color.DeepPink
            disp_msgbox = "yes"
        Else
            CheckBox3.ForeColor = Color.Black
            disp_msgbox = "no"
        End If
        IniFile.ini_write()

    End Sub

    ''' <summary>
    ''' Shows the values currently in memory: the stored cty.dat and DX news versions, the LoTW list
    ''' date, and the logging program's path and file time found at startup.
    ''' </summary>
    Private Sub InfoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InfoToolStripMenuItem.Click

        MessageBox.Show("get_CtyMng.exe  : ver " & AppVersion & vbCrLf & _
                        "" & vbCrLf & _
                        "cty.dat         : CTY-" & cty_dat_ver_ini & vbCrLf & _
                        "DX425News  : # " & DX425News_no_ini & vbCrLf & _
                        "LoTW Users  : " & update_lotw_user_date & vbCrLf & _
                        "" & vbCrLf & _
                        "Hamlogw.exe Path  : " & Hamlog_path & vbCrLf & _
                        "Hamlogw.exe  ビルド日  : " & Hamlog_GetLastWriteTime _
                        , "　　最新データ取得情報" _
                        , MessageBoxButtons.OK, MessageBoxIcon.Information)


    End Sub

    ''' <summary>
    ''' Scans the running processes for one whose main module path contains the logging program's
    ''' executable name, and records that path and its last write time. Reading MainModule fails for
    ''' processes that cannot be accessed, so each failure is skipped and the scan goes on.
    ''' </summary>
    Private Sub get_Hamlog_GetLastWriteTime_sub()     'Windows 10
        Dim pcss() As System.Diagnostics.Process
        Dim pc As System.Diagnostics.Process
        pcss = System.Diagnostics.Process.GetProcesses()
        For Each pc In pcss
            Try
                If InStr(pc.MainModule.FileName, "Hamlogw.exe") > 0 Then
                    Dim sIn As String
                    sIn = pc.MainModule.FileName
                    Hamlog_path = sIn
                    Hamlog_GetLastWriteTime = System.IO.File.GetLastWriteTime(sIn)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next pc

    End Sub

    ''' <summary>
    ''' Sends command 30 with "2" when the logging window exists.
    ''' </summary>
    Private Sub Test_sub_1()
        Hwnd1 = FindWindow("TThwin", vbNullString)
        If Hwnd1 < 1 Then

        Else
            cmmd = 30     '30: SetForegroundWindow  1:DX Entity 2:最小化 3:移動せず 4:移動する
            CopyData.dwData = cmmd
            cbuff = "2"
            CopyData.cbData = 2
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

        End If

    End Sub

    ''' <summary>
    ''' Looks up the logging window again on every call and sends command 30 with "3". Nothing is
    ''' sent when the window is absent.
    ''' </summary>
    Private Sub thw_Minimized_sub()
        Hwnd1 = FindWindow("TThwin", vbNullString)
        If Hwnd1 < 1 Then

        Else
            cmmd = 30     '30:SetForegroundWindow  1:DX Entity 2:最小化 3:移動せず 4:移動する
            CopyData.dwData = cmmd
            cbuff = "3"
            CopyData.cbData = 2
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

        End If

    End Sub

    ''' <summary>
    ''' Same lookup as thw_Minimized_sub, but sends "4".
    ''' </summary>
    Private Sub thw_Normal_sub()
        Hwnd1 = FindWindow("TThwin", vbNullString)
        If Hwnd1 < 1 Then

        Else
            cmmd = 30     '30:SetForegroundWindow  1:DX Entity 2:最小化 3:移動せず 4:移動する
            CopyData.dwData = cmmd
            cbuff = "4"
            CopyData.cbData = 2
            CopyData.lpData = cbuff
            Hwnd2 = SendMessage(Hwnd1, WM_COPYDATA, Me.Handle, CopyData)

        End If

    End Sub

    ''' <summary>
    ''' The value takes effect through Form1_Load_0, which runs during startup.
    ''' </summary>
    Private Sub CheckBox4_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox4.CheckedChanged
        If CheckBox4.Checked = True Then

            this_window_active = "yes"
            CheckBox4.ForeColor = Color.Blue

        Else

            this_window_active = "no"
            CheckBox4.ForeColor = Color.Black

        End If
        IniFile.ini_write()


    End Sub

    Private Sub get_QRZcom_sub()

        '-----------------------------------------------------------------------------------
        web_url = "https://www.qrz.com/lookup/" & thw_call
        ' Downloads the QRZ lookup page for thw_call. The line after the first "QSL:" line is
        ' shown in Label9; with no such line, the no-entry text is shown. A failed download leaves
        ' Label9 unchanged.
        save_fileName1 = strPath & "QRZcom\qrz_com.htm"
        IniFile.LastResult = URLDownloadToFile(0, web_url, save_fileName1, 0, 0)
        If IniFile.LastResult = 0 Then    'ダウンロード成功

            fileName16 = strPath & "QRZcom\qrz_com_1.txt"
            FileOpen(fileNo16, fileName16, OpenMode.Output)

            Dim sr As New System.IO.StreamReader(save_fileName1, System.Text.Encoding.Default)
            While sr.Peek <> -1
                tmp = sr.ReadLine()
                tmp = Replace(tmp, vbCr, vbCrLf)
                tmp = Replace(tmp, vbLf, vbCrLf)
                tmp = Replace(tmp, ">", ">" & vbCrLf)
                PrintLine(fileNo16, tmp)

            End While
            sr.Close()
            FileClose(fileNo16)


            '--------------------------------------------------------------------------------

            fileName1 = strPath & "QRZcom\qrz_com_1.txt"
            fileName16 = strPath & "QRZcom\qrz_com_2.txt"
            FileOpen(fileNo16, fileName16, OpenMode.Output)
            Dim fp As Integer
            fp = 0

            Dim sr1 As New System.IO.StreamReader(fileName1, System.Text.Encoding.Default)
            While sr1.Peek <> -1
                TempText1 = sr1.ReadLine()

                ' Because every tag was broken onto its own line, the value follows on the next
                ' line after the "QSL:" label, so it is read directly.
                If InStr(TempText1, "QSL:") > 0 Then

                    TempText1 = Replace(TempText1, "</b>", "")
                    TempText2 = sr1.ReadLine()
                    TempText2 = Replace(TempText2, "</p>", "")
                    fp = 1
                    Exit While
                End If
            End While
            sr1.Close()

            If fp = 1 Then
                PrintLine(fileNo16, TempText1 & TempText2)
                Label9.Text = TempText2
                Label9.Refresh()
            Else
                Label9.Text = "登録情報なし"
                Label9.Refresh()

            End If
            '-----------------------------------------
            FileClose(fileNo16)
        End If

    End Sub

    ''' <summary>
    ''' Fills in the JARL member search form already loaded into WebBrowser2 and clicks its search
    ''' button; the result arrives in WebBrowser2_DocumentCompleted. The page must contain elements
    ''' named txtCallSign and btnSearch, and the first of each is used.
    ''' </summary>
    Private Sub search_JARL_sub()
        Dim thw_call_tmp81 As String
        Dim elems As HtmlElementCollection
        Dim elems2 As HtmlElementCollection
        Dim input_obj As HtmlElementCollection
        Dim search_obj As HtmlElementCollection
        ' When the left side of a "/" is longer, that side is searched. Otherwise the search text
        ' is the right side followed by " /" and the right side again.
        If InStr(thw_call, "/") > 0 Then
            Dim cc As String
            cc = "/"
            Dim c(0) As String
            c(0) = cc
            Dim d() As String = thw_call.Split(c, StringSplitOptions.None)
            If Len(d(0)) > Len(d(1)) Then
                thw_call_tmp = d(0)
                web_url = "https://www.qrz.com/lookup/" & thw_call_tmp

                thw_call_tmp81 = thw_call_tmp
            Else
                thw_call_tmp = d(1)
                web_url = "https://www.qrz.com/lookup/" & thw_call_tmp & " /" & thw_call_tmp
                thw_call_tmp81 = thw_call_tmp & " /" & thw_call_tmp
            End If
        Else
            thw_call_tmp = thw_call
            web_url = "https://www.qrz.com/lookup/" & thw_call_tmp
            thw_call_tmp81 = thw_call_tmp
        End If

        '//フォームを取得
        elems = WebBrowser2.Document.All
        '//コールサインの入力テキストボックス要素を取得
        input_obj = elems.GetElementsByName("txtCallSign")
        '//テキスト設定
        input_obj(0).InnerText = thw_call_tmp81
        '//ボタン取得
        elems2 = WebBrowser2.Document.All
        search_obj = elems.GetElementsByName("btnSearch")
        '//クリック
        search_obj(0).InvokeMember("click")


    End Sub

    ''' <summary>
    ''' Also runs for the first load of the search page, not only for results. The page text is
    ''' saved to a file and read back line by line. The three lines after each "検索結果 " line are
    ''' checked for thw_call_tmp; on the first load thw_call_tmp is empty, so nothing matches and
    ''' Label10 is cleared.
    ''' </summary>
    Private Sub WebBrowser2_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser2.DocumentCompleted

        Dim fp1 As Integer = 0

        '-----------------------------------------------------------------------------------
        Buffer1 = WebBrowser2.Document.Body.InnerText

        fileName12 = strPath & "JARL\JARL_search_1.txt"
        FileOpen(fileNo12, fileName12, OpenMode.Output)
        PrintLine(fileNo12, Buffer1)
        FileClose(fileNo12)

        fileName13 = strPath & "JARL\JARL_search_2.txt"
        FileOpen(fileNo13, fileName13, OpenMode.Output)

        TempText2 = ""
        TempText3 = ""
        TempText4 = ""

        Dim sr12 As New System.IO.StreamReader(fileName12, System.Text.Encoding.Default)
        While sr12.Peek <> -1
            TempText1 = sr12.ReadLine()

            If InStr(TempText1, "検索結果 ") > 0 Then

                TempText2 = sr12.ReadLine()
                TempText3 = sr12.ReadLine()
                TempText4 = sr12.ReadLine()

                If Trim(thw_call_tmp) <> "" Then

                    If InStr(TempText2, thw_call_tmp) > 0 Then
                        fp1 = 1
                    End If

                    If InStr(TempText3, thw_call_tmp) > 0 Then
                        fp1 = 1
                    End If

                    If InStr(TempText4, thw_call_tmp) > 0 Then
                        fp1 = 1
                    End If

                End If

            End If

        End While
        sr12.Close()
        '-----------------------------------------------------

        If fp1 = 1 Then

            ' The second and third lines after the result header go to the file and to Label10 and
            ' Label13.
            PrintLine(fileNo13, TempText3)
            PrintLine(fileNo13, TempText4)
            Label10.Text = TempText3
            Label10.Refresh()
            Label13.Text = TempText4
            Label13.Refresh()
        Else

            Label10.Text = ""
            Label10.Refresh()
        End If

        '-----------------------------------------
        FileClose(fileNo13)

    End Sub

    ''' <summary>
    ''' Joins 21 fixed lines, each followed by CRLF, and shows them in one message box.
    ''' </summary>
    Private Sub JARLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles JARLToolStripMenuItem.Click
        Dim txt(30) As String
        txt(0) = "ＪＡＲＬ会員検索の説明"
        txt(1) = ""
        txt(2) = "検索結果表示には、次の５つの種類があります。"
        txt(3) = ""
        txt(4) = "(1)○ YES：会員であり、QSLカードの転送ができます。"
        txt(5) = ""
        txt(6) = "(2)○ NO ：会員ですが、QSLカードの転送ができません。"
        txt(7) = ""
        txt(8) = "(3) × ：会員ではないか、会員であっても会員局名録の掲載を希望されていません。"
        txt(9) = ""
        txt(10) = "(4)○ YES via コールサイン：QSLカードの転送ができます。"
        txt(11) = ""
        txt(12) = "(5)○ YES **/コールサイン/** via コールサイン：QSLカードの転送ができます。"
        txt(13) = ""
        txt(14) = ""
        txt(15) = "◎JARL会員が外国での免許または運用許可によって"
        txt(16) = "日本のコールサインに異なる外国のプリフィックスなどを"
        txt(17) = "つけて運用した場合の検索は、日本のコールサインの前に"
        txt(18) = "/ (スラッシュ)をつけて入力して下さい。"
        txt(19) = "例)  /JA1RL"
        txt(20) = ""

        buf = ""
        For i As Integer = 0 To 20
            buf = buf & txt(i) & vbCrLf
        Next
        MessageBox.Show(buf)

    End Sub

End Class
