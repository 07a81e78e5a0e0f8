''' <summary>Start, settings, downloads and the menus, through the running program.</summary>
Public Class StartTests
    ''' <summary>
    ''' Ends in a line break and is compared whole against the saved position file, so the program
    ''' must write exactly these four keys in this order (Top, Left, Height, Width), each followed
    ''' by CRLF.
    ''' </summary>
    Private Const Position As String = "Form1_Top=150" & vbCrLf & "Form1_Left=250" & vbCrLf & "Form1_Height=330" & vbCrLf & "Form1_Width=390" & vbCrLf
    ''' <summary>
    ''' A minimal settings file, written before starting in the form and menu tests, that carries
    ''' only these two keys.
    ''' </summary>
    Private Const Shown As String = "[Config]" & vbCrLf & "get_ver=0.11" & vbCrLf & "this_window_active=yes" & vbCrLf

    <Fact>
    Public Sub StartShowsTheNoticeAndWritesTheDefaultSettings()
        Using run As New ProgramRun()
            run.Start()
            ' The notice window titled 自動的に閉じます must first appear and then go away by itself
            ' within the longer wait of 10.
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^自動的に閉じます$")), "no notice")
            Assert.True(ProgramRun.WaitFor(Function() Not ProgramRun.HasWindow("^自動的に閉じます$"), 10), "the notice stayed")
            ' A logged line starting with "15 " marks a finished start, and the wait of 60 leaves
            ' room for the first downloads.
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.Count(run.LoggingProgram, "^15 ") > 0, 60))
            Assert.Equal("0.11", run.Setting("get_ver"))
            Assert.Equal("rmks2", run.Setting("set_mng_rmks"))
            Assert.Equal("no", run.Setting("thw_window_active"))
            Assert.Equal("no", run.Setting("this_window_active"))
            Assert.Equal("yes", run.Setting("auto_download"))
            ' Read back on the next start, every key is written again, an unset one empty. With
            ' updating turned off, nothing is fetched for cty.dat or the bulletins, and contacts are
            ' still looked up.
            run.Stop()
            ' Relies on the first start having written the exact line auto_download=yes, which is
            ' then turned into no.
            run.WriteFile("get_CytMng.ini", run.File("get_CytMng.ini").Replace("auto_download=yes", "auto_download=no"))
            run.StartAndWait()
            For Each key In {"get_ver", "set_mng_rmks", "cty_dat_ver_ini", "DX425News_no_ini", "auto_download", "thw_window_active",
                             "cty_dat_update", "DX425News_update", "LoTW_Users_update", "disp_msgbox", "this_window_active"}
                ' Each key must be present after the second start, though it may hold an empty
                ' value.
                Assert.NotNull(run.Setting(key))
            Next
            ' Requests keep adding up across starts in one run, so a count of 1 means only the
            ' first start fetched this page.
            Assert.Equal(1, ProgramRun.Count(run.Requests, "country-files\.com/$"))
            run.Send("4U1A")
            ' Sending a call sign triggers a lookup, which the logging program sees as code=[206].
            Assert.True(ProgramRun.WaitFor(Function() run.LoggingProgram.Contains("code=[206]")), "no lookup")
            Assert.Equal("no", run.Setting("auto_download"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingDataFileIsReportedAndEndsTheProgram()
        Using run As New ProgramRun()
            ' Removing this file before the start is what makes the program report it and stop.
            IO.File.Delete(Path.Combine(run.Folder, "cty_dir.csv"))
            run.Start()
            Dim form As String = Nothing
            Assert.True(ProgramRun.WaitFor(Function()
                                               ' Keeps the matched window's id so that the report
                                               ' box can be checked as lying over this form.
                                               form = ProgramRun.Window("^ 20")
                                               Return form IsNot Nothing
                                           End Function))
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.UntitledBoxOver(form)), "no report on top of the form")
            ' The start must not finish: no "15 " line may reach the logging program.
            Assert.Equal(0, ProgramRun.Count(run.LoggingProgram, "^15 "))
            ' Pressing Return dismisses the report, after which the process must exit.
            ProgramRun.Xdotool("key Return")
            Assert.True(run.Ended(), "still running after the report")
        End Using
    End Sub

    <Fact>
    Public Sub LotwListIsDownloadedOnlyWhenItsDateChanges()
        Using run As New ProgramRun()
            run.StartAndWait()
            Dim listed = run.Setting("LoTW_Users_update")
            ' The stored list date uses the yyyy-MM-dd HH:mm:ss form, which is also shown in a
            ' window title.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", listed)
            Assert.Equal(1, ProgramRun.Count(run.Requests, "lotw1\.txt$"))
            ' The saved list must match the served file exactly.
            Assert.Equal(run.File("web/site/lotw-list.example/lotw/lotw1.txt"), run.File("lotw1.txt"))
            Assert.True(ProgramRun.HasWindow("^ LoTW : " & listed & "$"))
            run.Stop()
            run.StartAndWait()
            ' The stored date is unchanged, so the second start makes no new request and the count
            ' stays at 1.
            Assert.Equal(1, ProgramRun.Count(run.Requests, "lotw1\.txt$"))
            run.Stop()
            ' Giving the served file a new modification time is the change that the next start
            ' must notice. The stored setting then reads back that same time.
            IO.File.SetLastWriteTimeUtc(Path.Combine(run.Site, "lotw-list.example", "lotw", "lotw1.txt"), New DateTime(2027, 1, 2, 3, 4, 5))
            run.StartAndWait()
            Assert.Equal(2, ProgramRun.Count(run.Requests, "lotw1\.txt$"))
            Assert.Equal("2027-01-02 03:04:05", run.Setting("LoTW_Users_update"))
        End Using
    End Sub

    <Fact>
    Public Sub NewerCtyDatIsUnzippedInPlaceAndItsVersionStored()
        Using run As New ProgramRun()
            ' Before the first start, the local cty.dat differs from the served one, so a match
            ' afterwards proves it was replaced.
            Assert.NotEqual(run.File("web/site/www.country-files.com/cty/cty.dat"), run.File("cty.dat"))
            run.StartAndWait()
            Assert.Equal(run.File("web/site/www.country-files.com/cty/cty.dat"), run.File("cty.dat"))
            Assert.Equal("3401", run.Setting("cty_dat_ver_ini"))
            Assert.Equal("15 December 2026", run.Setting("cty_dat_update"))
            run.Stop()
            run.StartAndWait()
            ' With version 3401 stored, the second start does not fetch the zip again.
            Assert.Equal(1, ProgramRun.Count(run.Requests, "cty-3401\.zip$"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckBoxesAndRadioButtonsAreSavedAtOnce()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", Shown)
            run.StartAndWait()
            run.ShowForm()
            ProgramRun.Click("^表示は　MsgBox$")
            ' Each click must reach the settings file while the program runs, with no close or
            ' menu step.
            Assert.True(ProgramRun.WaitFor(Function() run.Setting("disp_msgbox") = "yes", 10))
            ProgramRun.Click("^Remarks１$")
            Assert.True(ProgramRun.WaitFor(Function() run.Setting("set_mng_rmks") = "rmks1", 10))
            ProgramRun.Click("^Ｈａｍｌｏｇの入力ウインドウを常時アクテイブにする。$")
            Assert.True(ProgramRun.WaitFor(Function() run.Setting("thw_window_active") = "yes", 10))
        End Using
    End Sub

    <Fact>
    Public Sub ExitMenuSavesTheRestoredPositionAndEnds()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", Shown)
            run.WriteFile("get_CtyMng_posi.ini", Position)
            run.StartAndWait()
            run.ShowForm()
            ' Deleting the file means its later contents can only come from the exit menu.
            IO.File.Delete(Path.Combine(run.Folder, "get_CtyMng_posi.ini"))
            ' The offset 33,10 inside the menu strip picks the 終了 item, while 83,10 and 170,10
            ' further down pick the other two items.
            ProgramRun.Click("^MenuStrip1$", 33, 10)
            Assert.True(run.Ended(), "終了 did not end the program")
            Assert.Equal(Position, run.File("get_CtyMng_posi.ini"))
        End Using
    End Sub

    <Fact>
    Public Sub InfoAndJarlHelpMenusShowTheirBoxes()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", Shown)
            run.StartAndWait()
            Dim form = run.ShowForm()
            ProgramRun.Click("^MenuStrip1$", 83, 10)
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("最新データ取得情報"), 10), "no Info box")
            ProgramRun.Xdotool("key Return")
            Assert.True(ProgramRun.WaitFor(Function() Not ProgramRun.HasWindow("最新データ取得情報"), 10))
            ProgramRun.Click("^MenuStrip1$", 170, 10)
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.UntitledBoxOver(form), 10), "no JARL help box")
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowSavesItsPositionAndEnds()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", Shown)
            run.StartAndWait()
            Dim form = run.ShowForm()
            ProgramRun.Xdotool($"windowmove --sync {form} 300 200")
            ProgramRun.Xdotool($"windowactivate --sync {form} key alt+F4")
            Assert.True(run.Ended(), "closing did not end the program")
            ' The window was moved to x 300, y 200, which is saved as Left=300 and Top=200.
            Assert.Contains("Form1_Top=200" & vbCrLf & "Form1_Left=300" & vbCrLf, run.File("get_CtyMng_posi.ini"))
        End Using
    End Sub
End Class
