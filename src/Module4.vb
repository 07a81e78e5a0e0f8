''' <summary>
''' Loads two lookup tables from text files under strPath and answers lookups against them through
''' shared module-level variables. mng_full.txt holds comma-separated pairs of a station call and a
''' manager call. One reader copies these pairs into the flat lists ary_thw_callsign and
''' ary_mng_callsign. The other reader sorts them into 36 pairs of bucket lists keyed by first
''' character, so search_mng_full_text_split_sub scans only one bucket. cty_dir.csv fills four
''' row-aligned lists that get_beem_of_get_code_sub searches. Each search reads its key from a
''' shared variable (thw_call or get_code) and writes shared results, so the matching reader must
''' run first.
''' </summary>
Module Module4
    ''' <summary>
    ''' Bucket lists, one for each leading character A to Z and 0 to 9, holding the trimmed first
    ''' field of each accepted mng_full.txt row. They are filled only by
    ''' read_mng_full_text_split_sub.
    ''' </summary>
    Public thw_callsign_A_ary As New List(Of String)
    Public thw_callsign_B_ary As New List(Of String)
    Public thw_callsign_C_ary As New List(Of String)
    Public thw_callsign_D_ary As New List(Of String)
    Public thw_callsign_E_ary As New List(Of String)
    Public thw_callsign_F_ary As New List(Of String)
    Public thw_callsign_G_ary As New List(Of String)
    Public thw_callsign_H_ary As New List(Of String)
    Public thw_callsign_I_ary As New List(Of String)
    Public thw_callsign_J_ary As New List(Of String)
    Public thw_callsign_K_ary As New List(Of String)
    Public thw_callsign_L_ary As New List(Of String)
    Public thw_callsign_M_ary As New List(Of String)
    Public thw_callsign_N_ary As New List(Of String)
    Public thw_callsign_O_ary As New List(Of String)
    Public thw_callsign_P_ary As New List(Of String)
    Public thw_callsign_Q_ary As New List(Of String)
    Public thw_callsign_R_ary As New List(Of String)
    Public thw_callsign_S_ary As New List(Of String)
    Public thw_callsign_T_ary As New List(Of String)
    Public thw_callsign_U_ary As New List(Of String)
    Public thw_callsign_V_ary As New List(Of String)
    Public thw_callsign_W_ary As New List(Of String)
    Public thw_callsign_X_ary As New List(Of String)
    Public thw_callsign_Y_ary As New List(Of String)
    Public thw_callsign_Z_ary As New List(Of String)
    Public thw_callsign_0_ary As New List(Of String)
    Public thw_callsign_1_ary As New List(Of String)
    Public thw_callsign_2_ary As New List(Of String)
    Public thw_callsign_3_ary As New List(Of String)
    Public thw_callsign_4_ary As New List(Of String)
    Public thw_callsign_5_ary As New List(Of String)
    Public thw_callsign_6_ary As New List(Of String)
    Public thw_callsign_7_ary As New List(Of String)
    Public thw_callsign_8_ary As New List(Of String)
    Public thw_callsign_9_ary As New List(Of String)

    ''' <summary>
    ''' These are paired with the thw buckets of the same character. Entry i of mng_callsign_X_ary
    ''' is the second field of the same row as entry i of thw_callsign_X_ary, and the search depends
    ''' on that alignment.
    ''' </summary>
    Public mng_callsign_A_ary As New List(Of String)
    Public mng_callsign_B_ary As New List(Of String)
    Public mng_callsign_C_ary As New List(Of String)
    Public mng_callsign_D_ary As New List(Of String)
    Public mng_callsign_E_ary As New List(Of String)
    Public mng_callsign_F_ary As New List(Of String)
    Public mng_callsign_G_ary As New List(Of String)
    Public mng_callsign_H_ary As New List(Of String)
    Public mng_callsign_I_ary As New List(Of String)
    Public mng_callsign_J_ary As New List(Of String)
    Public mng_callsign_K_ary As New List(Of String)
    Public mng_callsign_L_ary As New List(Of String)
    Public mng_callsign_M_ary As New List(Of String)
    Public mng_callsign_N_ary As New List(Of String)
    Public mng_callsign_O_ary As New List(Of String)
    Public mng_callsign_P_ary As New List(Of String)
    Public mng_callsign_Q_ary As New List(Of String)
    Public mng_callsign_R_ary As New List(Of String)
    Public mng_callsign_S_ary As New List(Of String)
    Public mng_callsign_T_ary As New List(Of String)
    Public mng_callsign_U_ary As New List(Of String)
    Public mng_callsign_V_ary As New List(Of String)
    Public mng_callsign_W_ary As New List(Of String)
    Public mng_callsign_X_ary As New List(Of String)
    Public mng_callsign_Y_ary As New List(Of String)
    Public mng_callsign_Z_ary As New List(Of String)
    Public mng_callsign_0_ary As New List(Of String)
    Public mng_callsign_1_ary As New List(Of String)
    Public mng_callsign_2_ary As New List(Of String)
    Public mng_callsign_3_ary As New List(Of String)
    Public mng_callsign_4_ary As New List(Of String)
    Public mng_callsign_5_ary As New List(Of String)
    Public mng_callsign_6_ary As New List(Of String)
    Public mng_callsign_7_ary As New List(Of String)
    Public mng_callsign_8_ary As New List(Of String)
    Public mng_callsign_9_ary As New List(Of String)

    ''' <summary>
    ''' Filled from cty_dir.csv by read_cty_dir_csv_sub, one entry per data row in each list, so one
    ''' index addresses the same row in all four.
    ''' </summary>
    Public thw_code_ary As New List(Of String)
    Public beem_ary As New List(Of String)
    Public continent_ary As New List(Of String)
    Public entity_ary As New List(Of String)

    ''' <summary>
    ''' These are the outputs of get_beem_of_get_code_sub. They change only on a successful lookup.
    ''' </summary>
    Public get_beem, get_continent, get_entity As String
    ''' <summary>
    ''' Holds the row index found by the last get_beem_of_get_code_sub call, or -1 when get_code was
    ''' not found.
    ''' </summary>
    Public index_beem As Integer


    ''' <summary>
    ''' Reads every line of mng_full.txt and appends its trimmed first two comma-separated fields to
    ''' ary_thw_callsign and ary_mng_callsign. Both lists get an entry for the same line, so they
    ''' stay aligned by index. The lists are not cleared first, so a second call duplicates every
    ''' pair. Any exception, including a missing file, is caught, shown with the method name and
    ''' followed by Application.Exit.
    ''' </summary>
    Public Sub read_thw_callsign_full_txt_sub()
        Try
            fileName41 = strPath + "mng_full.txt"


            Dim Reader As New System.IO.StreamReader(fileName41, System.Text.Encoding.Default)

            FilePointer = 0
            ' Peek returns -1 at the end of the stream, so an empty file adds nothing to either
            ' list.
            Do Until Reader.Peek = -1


                tmp = Reader.ReadLine

                ' A line is split only when isOneByteChar accepts it. A rejected line adds nothing
                ' to either list, so it cannot break the index pairing.
                If isOneByteChar(tmp) = True Then

                    Dim sps1() As String = {","}
                    sps1 = tmp.Split(sps1, System.StringSplitOptions.None)
                    Buffer1 = Trim(sps1(0))
                    ' A line without a comma has no sps1(1), so the IndexOutOfRangeException goes
                    ' to the Catch below and the application exits. Fields after the second are
                    ' ignored.
                    Buffer2 = Trim(sps1(1))


                    ary_thw_callsign.Add(Buffer1)
                    ary_mng_callsign.Add(Buffer2)

                Else

                    ' The caption is the file name, so the warning shows which file held the
                    ' rejected line.
                    Dim Result41 As DialogResult = MessageBox.Show("全角が含まれるので終了します。",
                                      fileName41,
                                       MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning,
                                         MessageBoxDefaultButton.Button1)

                    If Result41 = DialogResult.OK Then
                        'アプリケーションを終了する
                        System.Windows.Forms.Application.Exit()
                    End If
                End If
            Loop
            Reader.Close()
        Catch ex As Exception
            MessageBox.Show("Module4.vb_read_thw_callsign_full_txt_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub


    ''' <summary>
    ''' Reads mng_full.txt in the same way as read_thw_callsign_full_txt_sub, but files each pair
    ''' under the first character of the station call instead of using flat lists. The call goes to
    ''' thw_callsign_X_ary and the manager to mng_callsign_X_ary for the same X. The buckets are not
    ''' cleared, so a second call duplicates entries, and IndexOf later finds the earlier copy.
    ''' Errors are caught, shown and followed by Application.Exit.
    ''' </summary>
    Public Sub read_mng_full_text_split_sub()

        Try
            fileName41 = strPath + "mng_full.txt"


            ' Like read_thw_callsign_full_txt_sub, this reads the file in the system ANSI code page.
            Dim Reader As New System.IO.StreamReader(fileName41, System.Text.Encoding.Default)

            FilePointer = 0
            Do Until Reader.Peek = -1


                tmp = Reader.ReadLine

                ' Rejected lines skip both Select blocks, so no bucket gets a one-sided entry.
                If isOneByteChar(tmp) = True Then

                    Dim sps1() As String = {","}
                    sps1 = tmp.Split(sps1, System.StringSplitOptions.None)
                    ' The trimmed call is the bucket key. Trimming here means stored calls never
                    ' carry surrounding spaces.
                    TempText1 = Trim(sps1(0))
                    ' Hamlog.str2 is a field on Hamlog, so after the loop it still holds the
                    ' second field of the last accepted row.
                    Hamlog.str2 = Trim(sps1(1))

                    ' Example: a row whose trimmed call starts with 7 is added to
                    ' thw_callsign_7_ary. A first character outside the 36 cases, or an empty
                    ' first field, matches no Case, and the row is dropped from every bucket.
                    Select Case Left(TempText1, 1)
                        Case "A"
                            thw_callsign_A_ary.Add(TempText1)
                        Case "B"
                            thw_callsign_B_ary.Add(TempText1)
                        Case "C"
                            thw_callsign_C_ary.Add(TempText1)
                        Case "D"
                            thw_callsign_D_ary.Add(TempText1)
                        Case "E"
                            thw_callsign_E_ary.Add(TempText1)
                        Case "F"
                            thw_callsign_F_ary.Add(TempText1)
                        Case "G"
                            thw_callsign_G_ary.Add(TempText1)
                        Case "H"
                            thw_callsign_H_ary.Add(TempText1)
                        Case "I"
                            thw_callsign_I_ary.Add(TempText1)
                        Case "J"
                            thw_callsign_J_ary.Add(TempText1)
                        Case "K"
                            thw_callsign_K_ary.Add(TempText1)
                        Case "L"
                            thw_callsign_L_ary.Add(TempText1)
                        Case "M"
                            thw_callsign_M_ary.Add(TempText1)
                        Case "N"
                            thw_callsign_N_ary.Add(TempText1)
                        Case "O"
                            thw_callsign_O_ary.Add(TempText1)
                        Case "P"
                            thw_callsign_P_ary.Add(TempText1)
                        Case "Q"
                            thw_callsign_Q_ary.Add(TempText1)
                        Case "R"
                            thw_callsign_R_ary.Add(TempText1)
                        Case "S"
                            thw_callsign_S_ary.Add(TempText1)
                        Case "T"
                            thw_callsign_T_ary.Add(TempText1)
                        Case "U"
                            thw_callsign_U_ary.Add(TempText1)
                        Case "V"
                            thw_callsign_V_ary.Add(TempText1)
                        Case "W"
                            thw_callsign_W_ary.Add(TempText1)
                        Case "X"
                            thw_callsign_X_ary.Add(TempText1)
                        Case "Y"
                            thw_callsign_Y_ary.Add(TempText1)
                        Case "Z"
                            thw_callsign_Z_ary.Add(TempText1)
                        Case "0"
                            thw_callsign_0_ary.Add(TempText1)
                        Case "1"
                            thw_callsign_1_ary.Add(TempText1)
                        Case "2"
                            thw_callsign_2_ary.Add(TempText1)
                        Case "3"
                            thw_callsign_3_ary.Add(TempText1)
                        Case "4"
                            thw_callsign_4_ary.Add(TempText1)
                        Case "5"
                            thw_callsign_5_ary.Add(TempText1)
                        Case "6"
                            thw_callsign_6_ary.Add(TempText1)
                        Case "7"
                            thw_callsign_7_ary.Add(TempText1)
                        Case "8"
                            thw_callsign_8_ary.Add(TempText1)
                        Case "9"
                            thw_callsign_9_ary.Add(TempText1)
                    End Select

                    ' This Select uses the same key as the one above, so the manager lands in the
                    ' bucket that matches its call and at the same position. Changing one block
                    ' without the other breaks the pairing that the search relies on.
                    Select Case Left(TempText1, 1)
                        Case "A"
                            mng_callsign_A_ary.Add(Hamlog.str2)
                        Case "B"
                            mng_callsign_B_ary.Add(Hamlog.str2)
                        Case "C"
                            mng_callsign_C_ary.Add(Hamlog.str2)
                        Case "D"
                            mng_callsign_D_ary.Add(Hamlog.str2)
                        Case "E"
                            mng_callsign_E_ary.Add(Hamlog.str2)
                        Case "F"
                            mng_callsign_F_ary.Add(Hamlog.str2)
                        Case "G"
                            mng_callsign_G_ary.Add(Hamlog.str2)
                        Case "H"
                            mng_callsign_H_ary.Add(Hamlog.str2)
                        Case "I"
                            mng_callsign_I_ary.Add(Hamlog.str2)
                        Case "J"
                            mng_callsign_J_ary.Add(Hamlog.str2)
                        Case "K"
                            mng_callsign_K_ary.Add(Hamlog.str2)
                        Case "L"
                            mng_callsign_L_ary.Add(Hamlog.str2)
                        Case "M"
                            mng_callsign_M_ary.Add(Hamlog.str2)
                        Case "N"
                            mng_callsign_N_ary.Add(Hamlog.str2)
                        Case "O"
                            mng_callsign_O_ary.Add(Hamlog.str2)
                        Case "P"
                            mng_callsign_P_ary.Add(Hamlog.str2)
                        Case "Q"
                            mng_callsign_Q_ary.Add(Hamlog.str2)
                        Case "R"
                            mng_callsign_R_ary.Add(Hamlog.str2)
                        Case "S"
                            mng_callsign_S_ary.Add(Hamlog.str2)
                        Case "T"
                            mng_callsign_T_ary.Add(Hamlog.str2)
                        Case "U"
                            mng_callsign_U_ary.Add(Hamlog.str2)
                        Case "V"
                            mng_callsign_V_ary.Add(Hamlog.str2)
                        Case "W"
                            mng_callsign_W_ary.Add(Hamlog.str2)
                        Case "X"
                            mng_callsign_X_ary.Add(Hamlog.str2)
                        Case "Y"
                            mng_callsign_Y_ary.Add(Hamlog.str2)
                        Case "Z"
                            mng_callsign_Z_ary.Add(Hamlog.str2)
                        Case "0"
                            mng_callsign_0_ary.Add(Hamlog.str2)
                        Case "1"
                            mng_callsign_1_ary.Add(Hamlog.str2)
                        Case "2"
                            mng_callsign_2_ary.Add(Hamlog.str2)
                        Case "3"
                            mng_callsign_3_ary.Add(Hamlog.str2)
                        Case "4"
                            mng_callsign_4_ary.Add(Hamlog.str2)
                        Case "5"
                            mng_callsign_5_ary.Add(Hamlog.str2)
                        Case "6"
                            mng_callsign_6_ary.Add(Hamlog.str2)
                        Case "7"
                            mng_callsign_7_ary.Add(Hamlog.str2)
                        Case "8"
                            mng_callsign_8_ary.Add(Hamlog.str2)
                        Case "9"
                            mng_callsign_9_ary.Add(Hamlog.str2)
                    End Select

                Else

                    Dim Result41 As DialogResult = MessageBox.Show("全角が含まれるので終了します。",
                                      fileName41,
                                       MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning,
                                         MessageBoxDefaultButton.Button1)

                    If Result41 = DialogResult.OK Then
                        'アプリケーションを終了する
                        System.Windows.Forms.Application.Exit()
                    End If
                End If
            Loop
            Reader.Close()
        Catch ex As Exception
            MessageBox.Show("Module4.vb_read_thw_callsign_full_txt_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' This looks up thw_call in the bucket for its first character. It sets got_mng and
    ''' find_mng_flag = 1 on a hit. It also resets disp_flag to 0 on every call.
    ''' </summary>
    Public Sub search_mng_full_text_split_sub()

        ' index_thw is overwritten by IndexOf in whichever Case matches the first character of
        ' thw_call.
        index_thw = 0
        disp_flag = 0

        ' Only the first character picks the bucket, but thw_call is compared whole and untrimmed.
        ' Stored calls were trimmed when loaded, so leading or trailing spaces in thw_call cause a
        ' miss.
        Hamlog.str1 = Left(thw_call, 1)

        ' IndexOf uses default string equality, so the match is exact and case-sensitive. When a
        ' call appears twice in a bucket, the first row loaded wins. Example: if the call is the
        ' fourth entry of thw_callsign_J_ary, index_thw becomes 3.
        Select Case Hamlog.str1
            Case "A"
                index_thw = thw_callsign_A_ary.IndexOf(thw_call)
            Case "B"
                index_thw = thw_callsign_B_ary.IndexOf(thw_call)
            Case "C"
                index_thw = thw_callsign_C_ary.IndexOf(thw_call)
            Case "D"
                index_thw = thw_callsign_D_ary.IndexOf(thw_call)
            Case "E"
                index_thw = thw_callsign_E_ary.IndexOf(thw_call)
            Case "F"
                index_thw = thw_callsign_F_ary.IndexOf(thw_call)
            Case "G"
                index_thw = thw_callsign_G_ary.IndexOf(thw_call)
            Case "H"
                index_thw = thw_callsign_H_ary.IndexOf(thw_call)
            Case "I"
                index_thw = thw_callsign_I_ary.IndexOf(thw_call)
            Case "J"
                index_thw = thw_callsign_J_ary.IndexOf(thw_call)
            Case "K"
                index_thw = thw_callsign_K_ary.IndexOf(thw_call)
            Case "L"
                index_thw = thw_callsign_L_ary.IndexOf(thw_call)
            Case "M"
                index_thw = thw_callsign_M_ary.IndexOf(thw_call)
            Case "N"
                index_thw = thw_callsign_N_ary.IndexOf(thw_call)
            Case "O"
                index_thw = thw_callsign_O_ary.IndexOf(thw_call)
            Case "P"
                index_thw = thw_callsign_P_ary.IndexOf(thw_call)
            Case "Q"
                index_thw = thw_callsign_Q_ary.IndexOf(thw_call)
            Case "R"
                index_thw = thw_callsign_R_ary.IndexOf(thw_call)
            Case "S"
                index_thw = thw_callsign_S_ary.IndexOf(thw_call)
            Case "T"
                index_thw = thw_callsign_T_ary.IndexOf(thw_call)
            Case "U"
                index_thw = thw_callsign_U_ary.IndexOf(thw_call)
            Case "V"
                index_thw = thw_callsign_V_ary.IndexOf(thw_call)
            Case "W"
                index_thw = thw_callsign_W_ary.IndexOf(thw_call)
            Case "X"
                index_thw = thw_callsign_X_ary.IndexOf(thw_call)
            Case "Y"
                index_thw = thw_callsign_Y_ary.IndexOf(thw_call)
            Case "Z"
                index_thw = thw_callsign_Z_ary.IndexOf(thw_call)
            Case "0"
                index_thw = thw_callsign_0_ary.IndexOf(thw_call)
            Case "1"
                index_thw = thw_callsign_1_ary.IndexOf(thw_call)
            Case "2"
                index_thw = thw_callsign_2_ary.IndexOf(thw_call)
            Case "3"
                index_thw = thw_callsign_3_ary.IndexOf(thw_call)
            Case "4"
                index_thw = thw_callsign_4_ary.IndexOf(thw_call)
            Case "5"
                index_thw = thw_callsign_5_ary.IndexOf(thw_call)
            Case "6"
                index_thw = thw_callsign_6_ary.IndexOf(thw_call)
            Case "7"
                index_thw = thw_callsign_7_ary.IndexOf(thw_call)
            Case "8"
                index_thw = thw_callsign_8_ary.IndexOf(thw_call)
            Case "9"
                index_thw = thw_callsign_9_ary.IndexOf(thw_call)
        End Select


        ' The flag goes to 1 only after a manager is read. When the station is missing,
        ' got_mng keeps whatever the previous search left there, so callers must test
        ' find_mng_flag rather than got_mng.
        find_mng_flag = 0

        ' An index found in a thw bucket is valid in the mng bucket of the same character because
        ' read_mng_full_text_split_sub filled both in step. In the example above, got_mng becomes
        ' mng_callsign_J_ary(3).
        If index_thw >= 0 Then

            Select Case Hamlog.str1
                Case "A"
                    got_mng = mng_callsign_A_ary(index_thw)
                Case "B"
                    got_mng = mng_callsign_B_ary(index_thw)
                Case "C"
                    got_mng = mng_callsign_C_ary(index_thw)
                Case "D"
                    got_mng = mng_callsign_D_ary(index_thw)
                Case "E"
                    got_mng = mng_callsign_E_ary(index_thw)
                Case "F"
                    got_mng = mng_callsign_F_ary(index_thw)
                Case "G"
                    got_mng = mng_callsign_G_ary(index_thw)
                Case "H"
                    got_mng = mng_callsign_H_ary(index_thw)
                Case "I"
                    got_mng = mng_callsign_I_ary(index_thw)
                Case "J"
                    got_mng = mng_callsign_J_ary(index_thw)
                Case "K"
                    got_mng = mng_callsign_K_ary(index_thw)
                Case "L"
                    got_mng = mng_callsign_L_ary(index_thw)
                Case "M"
                    got_mng = mng_callsign_M_ary(index_thw)
                Case "N"
                    got_mng = mng_callsign_N_ary(index_thw)
                Case "O"
                    got_mng = mng_callsign_O_ary(index_thw)
                Case "P"
                    got_mng = mng_callsign_P_ary(index_thw)
                Case "Q"
                    got_mng = mng_callsign_Q_ary(index_thw)
                Case "R"
                    got_mng = mng_callsign_R_ary(index_thw)
                Case "S"
                    got_mng = mng_callsign_S_ary(index_thw)
                Case "T"
                    got_mng = mng_callsign_T_ary(index_thw)
                Case "U"
                    got_mng = mng_callsign_U_ary(index_thw)
                Case "V"
                    got_mng = mng_callsign_V_ary(index_thw)
                Case "W"
                    got_mng = mng_callsign_W_ary(index_thw)
                Case "X"
                    got_mng = mng_callsign_X_ary(index_thw)
                Case "Y"
                    got_mng = mng_callsign_Y_ary(index_thw)
                Case "Z"
                    got_mng = mng_callsign_Z_ary(index_thw)
                Case "0"
                    got_mng = mng_callsign_0_ary(index_thw)
                Case "1"
                    got_mng = mng_callsign_1_ary(index_thw)
                Case "2"
                    got_mng = mng_callsign_2_ary(index_thw)
                Case "3"
                    got_mng = mng_callsign_3_ary(index_thw)
                Case "4"
                    got_mng = mng_callsign_4_ary(index_thw)
                Case "5"
                    got_mng = mng_callsign_5_ary(index_thw)
                Case "6"
                    got_mng = mng_callsign_6_ary(index_thw)
                Case "7"
                    got_mng = mng_callsign_7_ary(index_thw)
                Case "8"
                    got_mng = mng_callsign_8_ary(index_thw)
                Case "9"
                    got_mng = mng_callsign_9_ary(index_thw)
            End Select

            find_mng_flag = 1
        End If

    End Sub


    ''' <summary>
    ''' There is no Try here, so a missing file or a short row raises the exception to the caller,
    ''' and Using closes the file first.
    ''' The lists are never cleared, so a second call appends a second copy of every row.
    ''' </summary>
    Public Sub read_cty_dir_csv_sub()

        fileName41 = strPath + "cty_dir.csv"

        Using Reader As New System.IO.StreamReader(fileName41, System.Text.Encoding.Default)
            Dim tmp As String
            ' The first line is read and discarded as a header. A file holding only that line, or
            ' nothing at all, yields no rows.
            tmp = Reader.ReadLine

            ' Peek is checked before each ReadLine, so reading stops after the last line without
            ' handing Nothing to Split.
            Do Until Reader.Peek = -1
                tmp = Reader.ReadLine()
                Dim sps1() As String = {","}
                ' Columns are taken by position, so every data row needs at least six fields.
                ' String.Split does no CSV quoting, so a quoted field that contains a comma shifts
                ' every later column.
                sps1 = tmp.Split(sps1, System.StringSplitOptions.None)
                Buffer1 = Trim(sps1(1))
                Buffer2 = Trim(sps1(2))
                ' Column 5 goes to continent and column 4 to entity, so these two are taken out of
                ' column order.
                Buffer3 = Trim(sps1(5))
                Buffer4 = Trim(sps1(4))

                ' All four lists get one entry per row in the same order, which keeps them aligned
                ' for get_beem_of_get_code_sub.
                beem_ary.Add(Buffer1)
                thw_code_ary.Add(Buffer2)
                continent_ary.Add(Buffer3)
                entity_ary.Add(Buffer4)

            Loop

        End Using

    End Sub

    ''' <summary>
    ''' Looks up get_code in thw_code_ary. On a hit, it copies beem, continent and entity from the
    ''' same row index into get_beem, get_continent and get_entity. read_cty_dir_csv_sub must run
    ''' first, because with empty lists every lookup misses.
    ''' </summary>
    Public Sub get_beem_of_get_code_sub()

        index_beem = 0
        ' The match is exact and case-sensitive against the trimmed code column. When codes
        ' repeat, the first row in the file wins.
        index_beem = thw_code_ary.IndexOf(get_code)

        ' On a miss, index_beem is -1 and the three outputs keep their previous values. Callers
        ' must test index_beem to tell a fresh result from a stale one.
        If index_beem >= 0 Then
            get_beem = beem_ary(index_beem)
            get_continent = continent_ary(index_beem)
            get_entity = entity_ary(index_beem)
        End If

    End Sub

End Module
