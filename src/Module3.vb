' Downloads and unpacks the country data file, and downloads a DX425News bulletin page and turns
' its call/manager table into comma-separated manager records. DL_ctydat_sub saves the zip that
' unzip_sub then opens. Both build the same path from strPath and cty_dat_ver_web, so they must
' run in that order. DL_DX425News_sub saves the page and hands it to Button3_sub, which runs a
' chain of passes over files under DX425News\txt\tmp, each pass reading what the previous one
' wrote. The records are sorted into per-kind files, then merged with the existing mng_full.txt
' through Form1.ListBox1 so that one record per callsign is written back.
Imports System.IO
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Module Module3
    Private full_URL_ary(50) As String
    Private full_f_name_ary(50) As String
    Private update_URL_ary(100) As String
    Private update_f_name_ary(100) As String
    ''' <summary>
    ''' j is assigned nowhere in this module, so it stays 0 and words1(j) below always reads a
    ''' record's callsign field.
    ''' </summary>
    Private j As Integer
    Private full_add As Integer
    Private update_add As Integer
    Private tmp As String
    Private zipPath As String
    Private extractDir As String
    Private extractFile As String
    ''' <summary>
    ''' ary_mng_data and ary_mng_data_callsign are filled in step, so the same index gives a whole
    ''' record and its callsign. These three lists are only ever added to here, so they keep entries
    ''' from earlier calls in the same run.
    ''' </summary>
    Private ary_mng_data As List(Of String) = New List(Of String)
    Private ary_mng_data_callsign As List(Of String) = New List(Of String)
    Private ary_mng_Unique As List(Of String) = New List(Of String)
    Sub DL_ctydat_sub()
        Try
            ' The folder is named after the version, so each release unpacks into its own
            ' directory, and unzip_sub expects the zip saved here under the same version name.
            Directory.CreateDirectory(strPath & "cty-" & cty_dat_ver_web & "\")
            save_fileName3 = strPath & "cty-" & cty_dat_ver_web & ".zip"
            ' The download's result code is kept in IniFile.LastResult.
            IniFile.LastResult = URLDownloadToFile(0, cty_dat_ver_web_url, save_fileName3, 0, 0)
        Catch ex As Exception
            ' Application.Exit raises Form1_FormClosing, which ends the program, so no code after
            ' a Catch in these methods runs.
            MessageBox.Show("Module3.vb_DL_ctydat_sub()" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Extracts only the root entry cty.dat from the versioned zip into the versioned folder, then
    ''' copies it to strPath\cty.dat; the second Try relies on extractDir set by the first.
    ''' </summary>
    Sub unzip_sub()

        Try
            zipPath = strPath & "cty-" & cty_dat_ver_web & ".zip"
            extractDir = strPath & "cty-" & cty_dat_ver_web
            extractFile = "cty.dat"
            Dim zipFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(zipPath)
            Dim zipEntry As ZipEntry = zipFile.GetEntry(extractFile)
            ' A zip without a cty.dat entry extracts nothing, and the copy step then finds no file
            ' and leaves strPath\cty.dat as it was.
            If zipEntry IsNot Nothing Then
                Dim filename As String = System.IO.Path.GetFileName(zipEntry.Name)
                ' For a root entry such as cty.dat, GetDirectoryName gives an empty string, so
                ' destDirectory is just extractDir.
                Dim destDirectory As String = System.IO.Path.Combine(extractDir, System.IO.Path.GetDirectoryName(zipEntry.Name))
                System.IO.Directory.CreateDirectory(destDirectory)
                Dim destPath As String = System.IO.Path.Combine(destDirectory, filename)
                Dim inStream As System.IO.Stream = zipFile.GetInputStream(zipEntry)
                Dim outStream As New System.IO.FileStream(destPath, IO.FileMode.Create, IO.FileAccess.Write)
                Dim data(2047) As Byte

                ' Copies in 2048-byte chunks until Read returns 0, writing only numBytes of each
                ' chunk; a 5000-byte entry reads 2048, 2048, 904 and then 0.
                While True
                    Dim numBytes As Integer = inStream.Read(data, 0, data.Length)

                    If numBytes = 0 Then
                        Exit While
                    Else
                        outStream.Write(data, 0, numBytes)
                    End If
                End While

                outStream.Close()
                inStream.Close()
            End If
            zipFile.Close()
        Catch ex As Exception
            MessageBox.Show("Module3.vb_unzip_sub()_1" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            Dim fileName1 As String
            Dim fileName2 As String
            fileName1 = extractDir & "\cty.dat"
            fileName2 = strPath & "cty.dat"

            If File.Exists(fileName1) Then
                ' True lets the copy overwrite the cty.dat left by an earlier version.
                File.Copy(fileName1, fileName2, True)
            End If
        Catch ex As Exception
            MessageBox.Show("Module3.vb_unzip_sub()_2" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub
    ''' <summary>
    ''' Saves the bulletin page under its number from the web, then parses it at once; Button3_sub
    ''' opens the page through save_fileName3, so that variable must still hold this path when it
    ''' starts.
    ''' </summary>
    Sub DL_DX425News_sub()

        save_fileName3 = strPath & "DX425News\html\" & DX425News_no_web & ".html"
        FilePointer = URLDownloadToFile(0, DX425News_no_web_url, save_fileName3, 0, 0)

        Button3_sub()

    End Sub
    ''' <summary>
    ''' Passes run in a fixed order, each in its own Try: page copy (.txt_0), table extraction
    ''' (.txt_1), note list (.txt_00 and .txt_01), tag normalising (.txt_2), record splitting and
    ''' sorting (.txt_3, .txt_20 and the four mng_full.txt_* files), merging buro/direct records
    ''' (.txt_21), then rebuilding mng_full.txt. Module-wide flags such as FilePointer3 and
    ''' ForwardFilePointer2 carry results from one pass to a later one.
    ''' </summary>
    Private Sub Button3_sub()

        Try
            ' The four category files opened here are truncated now and stay open until the sixth
            ' pass closes them, because the fifth and sixth passes both write to them.
            fileName5 = strPath & "DX425News\txt\mng_full.txt_0"
            FileOpen(fileNo5, fileName5, OpenMode.Output)

            fileName6 = strPath & "DX425News\txt\mng_full.txt_CW_SSB"
            FileOpen(fileNo6, fileName6, OpenMode.Output)

            fileName8 = strPath & "DX425News\txt\mng_full.txt_xx"
            FileOpen(fileNo8, fileName8, OpenMode.Output)

            fileName9 = strPath & "DX425News\txt\mng_full.txt_#"
            FileOpen(fileNo9, fileName9, OpenMode.Output)

            fileName1 = save_fileName3
            fileName2 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_0"
            FileOpen(fileNo2, fileName2, OpenMode.Output)

            Dim objReader As StreamReader
            objReader = New StreamReader(fileName1, System.Text.Encoding.Default)

            ' FilePointer held the download result from DL_DX425News_sub; it is cleared here and
            ' not read again in this module.
            FilePointer = 0

            ' Copies the page line by line into .txt_0 so the later passes can reread the text.
            Do Until objReader.Peek() = -1
                tmp = objReader.ReadLine
                tmp = Replace(tmp, vbCr, vbCrLf)
                tmp = Replace(tmp, vbLf, vbCrLf)
                PrintLine(fileNo2, tmp)
            Loop

            objReader.Close()

            FileClose(fileNo2)
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_1" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            fileName31 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_0"
            fileName32 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_1"
            FileOpen(fileNo32, fileName32, OpenMode.Output)
            Dim objReader3 As StreamReader
            objReader3 = New StreamReader(fileName31, System.Text.Encoding.Default)

            FilePointer1 = 0
            FilePointer2 = 0
            FilePointer3 = 0
            Do Until objReader3.Peek() = -1
                tmp = objReader3.ReadLine
                ' Double quotes are dropped first so the date tag can be matched as color=#FF8040>
                ' without quotes.
                tmp = Replace(tmp, """", "")
                ' The line with this font colour holds the bulletin date; stripping the font tags
                ' and trimming leaves just the date text, which the fifth pass later splits into
                ' day, month name and year.
                If InStr(tmp, "color=#FF8040>") > 0 Then
                    tmp = Trim(tmp)
                    DX425News_date = Replace(tmp, "<font size=4 color=#FF8040>", "")
                    DX425News_date = Replace(DX425News_date, "</font", "")
                    DX425News_date = Trim(DX425News_date)
                    DX425News_update = DX425News_date
                End If

                ' FilePointer1 turns on at the table header, a line with both CALL and MANAGER,
                ' and FilePointer2 at the first blank line after it. Only lines between the two
                ' are kept, so a second header later in the page does not start a new table.
                If InStr(tmp, "CALL") > 0 And InStr(tmp, "MANAGER") > 0 Then
                    FilePointer1 = 1
                End If

                If FilePointer1 = 1 And Trim(tmp) = "" Then
                    FilePointer2 = 1
                End If

                ' Rule lines of equals signs and the header itself are left out of .txt_1.
                If FilePointer1 = 1 And FilePointer2 = 0 And InStr(tmp, "==========") = 0 Then
                    If InStr(tmp, "CALL") = 0 And InStr(tmp, "MANAGER") = 0 Then
                        PrintLine(fileNo32, tmp)
                        ' Any note marker inside the table sets FilePointer3, which decides
                        ' whether the third pass builds the note list and the fourth pass applies
                        ' it.
                        If InStr(tmp, "[1]") > 0 Then
                            FilePointer3 = 1
                        End If
                        If InStr(tmp, "[a]") > 0 Then
                            FilePointer3 = 1
                        End If
                        If InStr(tmp, "[b]") > 0 Then
                            FilePointer3 = 1
                        End If
                        If InStr(tmp, "[d]") > 0 Then
                            FilePointer3 = 1
                        End If
                        If InStr(tmp, "[*]") > 0 Then
                            FilePointer3 = 1
                        End If
                    End If
                End If

            Loop
            objReader3.Close()
            FileClose(fileNo32)

            ' ini_write runs only after this pass has set DX425News_date and DX425News_update.
            ini_write()
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_2" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            ' The notes sit below the table, so this pass rereads the whole page (.txt_0) rather
            ' than .txt_1.
            If FilePointer3 = 1 Then
                fileName33 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_0"
                fileName34 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_00"
                FileOpen(fileNo34, fileName34, OpenMode.Output)
                Dim objReader2 As StreamReader
                objReader2 = New StreamReader(fileName33, System.Text.Encoding.Default)

                FilePointer1 = 0
                FilePointer2 = 0

                Do Until objReader2.Peek() = -1
                    tmp = objReader2.ReadLine
                    ' Only lines starting with a bracket are notes; putting a line break before
                    ' every opening bracket splits a line holding several notes into one note per
                    ' line of .txt_00, and blank lines this leaves are skipped by the next read.
                    If Left(tmp, 1) = "[" Then
                        tmp = Replace(tmp, "[", vbCrLf & "[")
                        tmp = Trim(tmp)
                        If tmp <> "" Then
                            PrintLine(fileNo34, tmp)
                        End If
                    End If
                Loop
                objReader2.Close()
                FileClose(fileNo34)

                ' num_tmp_ary is cleared and filled from index 1, so num_tmp_ary_fp ends one past
                ' the last note and the fourth pass loops from 1 to num_tmp_ary_fp - 1.
                For i As Integer = 0 To 25
                    num_tmp_ary(i) = ""
                Next

                num_tmp_ary_fp = 1

                fileName35 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_00"
                fileName36 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_01"
                FileOpen(fileNo36, fileName36, OpenMode.Output)
                Dim objReader4 As StreamReader
                objReader4 = New StreamReader(fileName35, System.Text.Encoding.Default)

                FilePointer1 = 0
                FilePointer2 = 0

                Do Until objReader4.Peek() = -1
                    tmp = objReader4.ReadLine
                    tmp = Trim(tmp)
                    If tmp <> "" Then
                        ' Up to three spaces after a closing bracket become a comma, and every
                        ' other space becomes an underscore, so each note turns into one token
                        ' without spaces.
                        tmp = Replace(tmp, "]   ", "],")
                        tmp = Replace(tmp, "]  ", "],")
                        tmp = Replace(tmp, "] ", "],")
                        tmp = Replace(tmp, " ", "_")
                        PrintLine(fileNo36, tmp)
                        num_tmp_ary(num_tmp_ary_fp) = tmp
                        num_tmp_ary_fp = num_tmp_ary_fp + 1
                    End If
                Loop
                objReader4.Close()
                FileClose(fileNo36)
            End If
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_3" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            fileName37 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_1"
            fileName38 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_2"
            FileOpen(fileNo38, fileName38, OpenMode.Output)
            ' The first line of .txt_2 is a header with the bulletin number and date; the fifth
            ' pass reads and discards it.
            PrintLine(fileNo38, "DX425News #" & DX425News_no & "," & DX425News_date)
            Dim objReader4 As StreamReader
            objReader4 = New StreamReader(fileName37, System.Text.Encoding.Default)

            FilePointer1 = 0
            FilePointer2 = 0

            Do Until objReader4.Peek() = -1
                TempText1 = objReader4.ReadLine

                If FilePointer3 = 1 Then
                    ' Each stored note is split at underscores and its first two pieces serve as
                    ' search and replacement text on the table line. A note with no underscore
                    ' gives a one-item array, so words(1) throws and the Catch ends the program.
                    For i As Integer = 1 To num_tmp_ary_fp - 1
                        Dim delimStr As String = "_"
                        Dim words As String() = num_tmp_ary(i).Split(New String() {delimStr}, StringSplitOptions.None)
                        Buffer1 = words(0)
                        Buffer2 = words(1)
                        TempText1 = Replace(TempText1, " " & Buffer1, "_" & Buffer2)
                    Next
                End If

                ' A spaced-out or is joined with underscores so alternatives stay in one manager
                ' field when the fifth pass splits at spaces.
                TempText1 = Replace(TempText1, " or ", "_or_")

                ' Each tag group collapses one to six spaces before the marker, longest run first,
                ' since replacing the one-space form first would turn six spaces into five spaces
                ' plus _[b]. The tag then becomes a plain word, so MGR1 followed by four spaces
                ' and [b] becomes MGR1_buro. A run longer than six spaces keeps its extra spaces.
                TempText1 = Replace(TempText1, "      [b]", "_[b]")
                TempText1 = Replace(TempText1, "     [b]", "_[b]")
                TempText1 = Replace(TempText1, "    [b]", "_[b]")
                TempText1 = Replace(TempText1, "   [b]", "_[b]")
                TempText1 = Replace(TempText1, "  [b]", "_[b]")
                TempText1 = Replace(TempText1, " [b]", "_[b]")
                TempText1 = Replace(TempText1, "_[b]", "_buro")

                TempText1 = Replace(TempText1, "      [d]", "_[d]")
                TempText1 = Replace(TempText1, "     [d]", "_[d]")
                TempText1 = Replace(TempText1, "    [d]", "_[d]")
                TempText1 = Replace(TempText1, "   [d]", "_[d]")
                TempText1 = Replace(TempText1, "  [d]", "_[d]")
                TempText1 = Replace(TempText1, " [d]", "_[d]")
                TempText1 = Replace(TempText1, "_[d]", "_direct")

                TempText1 = Replace(TempText1, "      [CW]", "_[CW]")
                TempText1 = Replace(TempText1, "     [CW]", "_[CW]")
                TempText1 = Replace(TempText1, "    [CW]", "_[CW]")
                TempText1 = Replace(TempText1, "   [CW]", "_[CW]")
                TempText1 = Replace(TempText1, "  [CW]", "_[CW]")
                TempText1 = Replace(TempText1, " [CW]", "_[CW]")
                TempText1 = Replace(TempText1, "_[CW]", "_CW")

                TempText1 = Replace(TempText1, "      [SSB]", "_[SSB]")
                TempText1 = Replace(TempText1, "     [SSB]", "_[SSB]")
                TempText1 = Replace(TempText1, "    [SSB]", "_[SSB]")
                TempText1 = Replace(TempText1, "   [SSB]", "_[SSB]")
                TempText1 = Replace(TempText1, "  [SSB]", "_[SSB]")
                TempText1 = Replace(TempText1, " [SSB]", "_[SSB]")
                TempText1 = Replace(TempText1, "_[SSB]", "_SSB")

                TempText1 = Replace(TempText1, "      [RTTY]", "_[RTTY]")
                TempText1 = Replace(TempText1, "     [RTTY]", "_[RTTY]")
                TempText1 = Replace(TempText1, "    [RTTY]", "_[RTTY]")
                TempText1 = Replace(TempText1, "   [RTTY]", "_[RTTY]")
                TempText1 = Replace(TempText1, "  [RTTY]", "_[RTTY]")
                TempText1 = Replace(TempText1, " [RTTY]", "_[RTTY]")
                TempText1 = Replace(TempText1, "_[RTTY]", "_RTTY")

                TempText1 = Replace(TempText1, "      [FM]", "_[FM]")
                TempText1 = Replace(TempText1, "     [FM]", "_[FM]")
                TempText1 = Replace(TempText1, "    [FM]", "_[FM]")
                TempText1 = Replace(TempText1, "   [FM]", "_[FM]")
                TempText1 = Replace(TempText1, "  [FM]", "_[FM]")
                TempText1 = Replace(TempText1, " [FM]", "_[FM]")
                TempText1 = Replace(TempText1, "_[FM]", "_FM")

                ' [PSK is matched without a closing bracket so any suffix after PSK is kept; the
                ' closing bracket that remains is removed just below.
                TempText1 = Replace(TempText1, "      [PSK", "_[PSK")
                TempText1 = Replace(TempText1, "     [PSK", "_[PSK")
                TempText1 = Replace(TempText1, "    [PSK", "_[PSK")
                TempText1 = Replace(TempText1, "   [PSK", "_[PSK")
                TempText1 = Replace(TempText1, "  [PSK", "_[PSK")
                TempText1 = Replace(TempText1, " [PSK", "_[PSK")
                TempText1 = Replace(TempText1, "_[PSK", "_PSK")

                ' Removes every remaining closing bracket, including those left from PSK tags and
                ' note markers.
                TempText1 = Replace(TempText1, "]", "")

                PrintLine(fileNo38, TempText1)
            Loop
            objReader4.Close()
            FileClose(fileNo38)
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_4" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            fileName39 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_2"
            fileName40 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_3"
            FileOpen(fileNo40, fileName40, OpenMode.Output)

            fileName7 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_20"
            FileOpen(fileNo7, fileName7, OpenMode.Output)

            ForwardFilePointer2 = 0

            Dim objReader5 As StreamReader
            objReader5 = New StreamReader(fileName39, System.Text.Encoding.Default)

            ' Discards the header line written at the start of .txt_2.
            TempText1 = objReader5.ReadLine
            Do Until objReader5.Peek() = -1
                TempText1 = objReader5.ReadLine

                ' Eleven passes squeeze runs of spaces, with tabs and ideographic spaces turned
                ' into spaces first; each replace of two spaces by one roughly halves a run, so
                ' eight spaces become four, two, then one.
                For i As Integer = 0 To 10
                    TempText1 = Replace(TempText1, vbTab, " ")
                    TempText1 = Replace(TempText1, "　", " ")
                    TempText1 = Replace(TempText1, "  ", " ")
                Next

                ' A tag spelled out as _bureau is folded into _buro so the buro test below catches
                ' both spellings.
                TempText1 = Replace(TempText1, "_bureau", "_buro")

                Dim delimStr As String = " "
                Dim words As String() = TempText1.Split(New String() {delimStr}, StringSplitOptions.None)
                ' DX425News_date must have at least three space-separated parts, day, month name
                ' and year, or words2(2) throws; a month name not in the list leaves months1
                ' unchanged. The result is year_month_day, with the day padded to two digits, so a
                ' day of 7 becomes 07.
                Dim words2 As String() = DX425News_date.Split(New String() {delimStr}, StringSplitOptions.None)
                Select Case words2(1)
                    Case "January"
                        months1 = "01"
                    Case "February"
                        months1 = "02"
                    Case "March"
                        months1 = "03"
                    Case "April"
                        months1 = "04"
                    Case "May"
                        months1 = "05"
                    Case "June"
                        months1 = "06"
                    Case "July"
                        months1 = "07"
                    Case "August"
                        months1 = "08"
                    Case "September"
                        months1 = "09"
                    Case "October"
                        months1 = "10"
                    Case "November"
                        months1 = "11"
                    Case "December"
                        months1 = "12"
                End Select
                DX425News_date_yyyy_mm_dd = words2(2) & "_" & months1 & "_" & Right("0" & words2(0), 2)

                ' Tokens are taken as callsign/manager pairs, so one line can carry several pairs;
                ' stopping at the upper bound minus one drops an unpaired last token, for example
                ' tokens 0 to 4 give pairs at 0 and 2, and token 4 is skipped.
                For i As Integer = words.GetLowerBound(0) To words.GetUpperBound(0) - 1 Step 2
                    ForwardFilePointer = 0
                    ForwardFilePointer1 = 0
                    ' Every pair goes to .txt_3 as callsign,@manager,#number,date; the counts
                    ' below then choose one more file for it.
                    PrintLine(fileNo40, words(i) & ",@" & words(i + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                    ' ForwardFilePointer counts mode tags and ForwardFilePointer1 counts
                    ' buro/direct tags; _FM is not counted, so a pair tagged only with FM is
                    ' placed as if untagged.
                    If InStr(words(i + 1), "_CW") > 0 Then
                        ForwardFilePointer = ForwardFilePointer + 1
                    End If
                    If InStr(words(i + 1), "_SSB") > 0 Then
                        ForwardFilePointer = ForwardFilePointer + 1
                    End If
                    If InStr(words(i + 1), "_RTTY") > 0 Then
                        ForwardFilePointer = ForwardFilePointer + 1
                    End If
                    If InStr(words(i + 1), "_PSK") > 0 Then
                        ForwardFilePointer = ForwardFilePointer + 1
                    End If

                    If InStr(words(i + 1), "_buro") > 0 Then
                        ForwardFilePointer1 = ForwardFilePointer1 + 1
                    End If
                    If InStr(words(i + 1), "_direct") > 0 Then
                        ForwardFilePointer1 = ForwardFilePointer1 + 1
                    End If

                    ' A pair with any counted mode tag goes to mng_full.txt_CW_SSB. Otherwise, one
                    ' with a buro or direct tag goes to .txt_20 for merging and is counted in
                    ' ForwardFilePointer2. Otherwise, a callsign containing xx goes to
                    ' mng_full.txt_xx, one containing # goes to mng_full.txt_#, and the rest go to
                    ' mng_full.txt_0. For example, CALL1 MGR1_buro gives
                    ' CALL1,@MGR1_buro,#number,date in .txt_20.
                    If ForwardFilePointer = 0 Then
                        If ForwardFilePointer1 > 0 Then
                            ForwardFilePointer2 = ForwardFilePointer2 + 1
                            PrintLine(fileNo7, words(i) & ",@" & words(i + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                        Else
                            If InStr(words(i), "xx") > 0 Then
                                PrintLine(fileNo8, words(i) & ",@" & words(i + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                            ElseIf InStr(words(i), "#") > 0 Then
                                PrintLine(fileNo9, words(i) & ",@" & words(i + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                            Else
                                PrintLine(fileNo5, words(i) & ",@" & words(i + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                            End If
                        End If
                    Else
                        PrintLine(fileNo6, words(i) & ",@" & words(i + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                    End If

                Next
            Loop
            objReader5.Close()

            FileClose(fileNo40)
            FileClose(fileNo7)
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_5" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            ' Runs only if the fifth pass sent at least one buro/direct record to .txt_20.
            ' Neighbouring records with the same callsign are joined, and each record leaves
            ' through .txt_21 and mng_full.txt_0, so buro/direct records reach mng_full.txt_0 only
            ' through this pass.
            If ForwardFilePointer2 > 0 Then
                fileName42 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_20"
                fileName7 = strPath & "DX425News\txt\tmp\" & DX425News_no & ".txt_21"
                FileOpen(fileNo7, fileName7, OpenMode.Output)
                Dim objReader4 As StreamReader
                objReader4 = New StreamReader(fileName42, System.Text.Encoding.Default)
                ' tmp_mae holds the previous record and tmp the current one; ForwardFilePointer
                ' counts records read so the first comparison can be told apart from later ones.
                tmp_mae = objReader4.ReadLine
                ForwardFilePointer = 0
                ' ForwardFilePointer1 is 1 while tmp_mae is already written as part of a merged line.
                ForwardFilePointer1 = 0
                Do Until objReader4.Peek() = -1
                    tmp = objReader4.ReadLine
                    ForwardFilePointer = ForwardFilePointer + 1
                    Dim delimStr As String = ","
                    Dim words1 As String() = tmp_mae.Split(New String() {delimStr}, StringSplitOptions.None)
                    Dim words2 As String() = tmp.Split(New String() {delimStr}, StringSplitOptions.None)
                    ' The first comparison writes tmp_mae alone if the callsigns differ; later
                    ' comparisons do the same only when tmp_mae was not already written as part of
                    ' a merged line.
                    If ForwardFilePointer = 1 And words1(0) <> words2(0) Then
                        PrintLine(fileNo7, tmp_mae)
                        PrintLine(fileNo5, tmp_mae)
                        ' Because j is 0, words1(j) is the callsign and words1(j + 1) the manager
                        ' field; a callsign containing # is also listed in mng_full.txt_#.
                        If InStr(words1(j), "#") > 0 Then
                            PrintLine(fileNo9, words1(j) & "," & words1(j + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                        End If
                    ElseIf ForwardFilePointer = 1 And words1(0) = words2(0) Then
                        ' Merging keeps the first record's number and date and joins the two
                        ' manager fields with an underscore, so CALL1,@MGR1_buro,... and
                        ' CALL1,@MGR1_direct,... give CALL1,@MGR1_buro_@MGR1_direct,#number,date.
                        buf = words1(0) & "," & words1(1) & "_" & words2(1) & "," & words1(2) & "," & words1(3)
                        PrintLine(fileNo7, buf)
                        PrintLine(fileNo5, buf)
                        If InStr(words1(j), "#") > 0 Then
                            PrintLine(fileNo9, words1(j) & "," & words1(j + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                        End If
                        ForwardFilePointer1 = 1
                    ElseIf ForwardFilePointer > 1 And words1(0) <> words2(0) Then
                        If ForwardFilePointer1 = 0 Then
                            PrintLine(fileNo7, tmp_mae)
                            PrintLine(fileNo5, tmp_mae)
                            If InStr(words1(j), "#") > 0 Then
                                PrintLine(fileNo9, words1(j) & "," & words1(j + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                            End If
                        End If
                        ' Clearing the flag marks the current record, tmp, as not yet written.
                        ForwardFilePointer1 = 0
                    ElseIf ForwardFilePointer > 1 And words1(0) = words2(0) Then
                        buf = words1(0) & "," & words1(1) & "_" & words2(1) & "," & words1(2) & "," & words1(3)
                        PrintLine(fileNo7, buf)
                        PrintLine(fileNo5, buf)
                        If InStr(words1(j), "#") > 0 Then
                            PrintLine(fileNo9, words1(j) & "," & words1(j + 1) & ",#" & DX425News_no & "," & DX425News_date_yyyy_mm_dd)
                        End If
                        ForwardFilePointer1 = 1
                    End If
                    tmp_mae = tmp
                Loop
                ' The last line, or the only one, is written here unless it was merged.
                If ForwardFilePointer1 = 0 Then
                    PrintLine(fileNo7, tmp_mae)
                    PrintLine(fileNo5, tmp_mae)
                    ' Unlike the loop, this writes the whole last record to mng_full.txt_#.
                    If InStr(Split(tmp_mae, ",")(j), "#") > 0 Then
                        PrintLine(fileNo9, tmp_mae)
                    End If
                End If
                objReader4.Close()
                FileClose(fileNo7)
            End If

            ' The four category files from the first pass are closed here whether or not the merge
            ' ran, so the seventh pass can read mng_full.txt_0.
            FileClose(fileNo5)
            FileClose(fileNo6)
            FileClose(fileNo8)
            FileClose(fileNo9)
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_6" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            ' ListBox1 serves as a sorting buffer: each record is added both whole and as its bare
            ' callsign, first from this bulletin's mng_full.txt_0, then from the existing
            ' strPath\mng_full.txt.
            Form1.ListBox1.Items.Clear()
            Form1.ListBox1.Items.Clear()

            fileName43 = strPath & "DX425News\txt\mng_full.txt_0"
            Dim objReader4 As StreamReader
            objReader4 = New StreamReader(fileName43, System.Text.Encoding.Default)
            Do Until objReader4.Peek() = -1
                tmp = objReader4.ReadLine
                Form1.ListBox1.Items.Add(tmp)

                Dim delimStr As String = ","
                Dim words As String() = tmp.Split(New String() {delimStr}, StringSplitOptions.None)
                Form1.ListBox1.Items.Add(words(0))
            Loop
            objReader4.Close()
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_7" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            Dim objReader3 As StreamReader
            ' mng_full.txt is the combined list that the last pass rewrites, so records from older
            ' bulletins compete with the new ones here.
            fileName44 = strPath & "mng_full.txt"
            objReader3 = New StreamReader(fileName44, System.Text.Encoding.Default)

            Do Until objReader3.Peek() = -1
                tmp = objReader3.ReadLine

                Form1.ListBox1.Items.Add(tmp)
                Dim delimStr As String = ","
                Dim words As String() = tmp.Split(New String() {delimStr}, StringSplitOptions.None)
                Form1.ListBox1.Items.Add(words(0))
            Loop
            objReader3.Close()
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_8" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            Using writer As New StreamWriter(strPath & "DX425News\txt\mng_full.txt_1", False, Encoding.Default)
                ' ListBox1 is sorted, so a callsign alone sorts ahead of its full lines, and the
                ' backward walk records those full lines before it in ary_mng_data.
                For i As Integer = Form1.ListBox1.Items.Count - 1 To 0 Step -1
                    ' Blank items are skipped, and items whose callsign contains # are left out,
                    ' so such records never reach mng_full.txt; bare callsign items are recorded
                    ' too, with themselves as callsign.
                    If Trim(Form1.ListBox1.Items(i).ToString) <> "" Then
                        Dim delimStr As String = ","
                        Dim words As String() = Form1.ListBox1.Items(i).ToString.Split(New String() {delimStr}, StringSplitOptions.None)
                        If InStr(words(0), "#") = 0 Then
                            writer.WriteLine(Form1.ListBox1.Items(i).ToString)
                            ' For items sorted as CALL1, CALL1,@A,#10,... and CALL1,@B,#12,...,
                            ' the backward walk records the #12 record first, so a later IndexOf
                            ' for CALL1 returns that record.
                            ary_mng_data.Add(Form1.ListBox1.Items(i).ToString)
                            ary_mng_data_callsign.Add(words(0))
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_9" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            ' strTemp gets Count + 1 slots, so its last slot stays Nothing. Distinct keeps
            ' first-seen order, so that Nothing ends up last, and the write loop's bound leaves it
            ' out: with three distinct items, uniqueArray holds them plus Nothing at index 3, and
            ' indices 0 to 2 are written.
            Dim strTemp(Form1.ListBox1.Items.Count) As String
            Dim uniqueArray() As String
            For i As Integer = 0 To Form1.ListBox1.Items.Count - 1
                strTemp(i) = Form1.ListBox1.Items.Item(i).ToString
            Next

            uniqueArray = strTemp.Distinct().ToArray()

            Using writer As New StreamWriter(strPath & "DX425News\txt\mng_full_ary.txt", False, Encoding.Default)
                For i As Integer = 0 To uniqueArray.GetUpperBound(0) - 1
                    writer.WriteLine(uniqueArray(i))
                    ' ary_mng_Unique ends up with both whole records and bare callsigns, in
                    ' ListBox order.
                    ary_mng_Unique.Add(uniqueArray(i))
                Next
            End Using

        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_10" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

        Try
            fileName45 = strPath & "\mng_full.txt"
            ' Output mode truncates mng_full.txt, which the eighth pass has already read into
            ' ListBox1.
            FileOpen(fileNo45, fileName45, OpenMode.Output)

            For i As Integer = 0 To ary_mng_Unique.Count - 1
                ' Only bare callsigns match, since whole records contain commas that no stored
                ' callsign has. IndexOf returns the first match, which the backward walk made the
                ' record that sorts last for that callsign, so mng_full.txt is rewritten with one
                ' record per callsign in sorted order.
                index1 = ary_mng_data_callsign.IndexOf(ary_mng_Unique(i))
                If index1 >= 0 Then
                    PrintLine(fileNo45, ary_mng_data(index1))
                End If
            Next

            FileClose(fileNo45)

        Catch ex As Exception
            MessageBox.Show("Module3.vb_Button3_sub()_11" & vbCrLf & ex.Message)
            Application.Exit()
        End Try

    End Sub

End Module
