''' <summary>The 425DXNews manager update and the JARL member search, through the browser stand-in.</summary>
Public Class BrowserTests
    <Fact>
    Public Sub NewEvenBulletinIsParsedIntoTheManagerList()
        Using run As New ProgramRun()
            ' A bulletin that cannot be downloaded is reported, ends the program and is tried again
            ' on the next start.
            Dim bulletin = Path.Combine(run.Site, "www.425dxn.org", "425", "bulletins", "1702.html")
            IO.File.Move(bulletin, bulletin & ".away")
            run.StartAndWait()
            Dim form = ProgramRun.Window("^ LoTW : ")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.UntitledBoxOver(form)), "no report")
            ProgramRun.Xdotool("key Return")
            Assert.True(run.Ended(), "still running after the report")
            Assert.NotEqual("1702", run.Setting("DX425News_no_ini"))
            IO.File.Move(bulletin & ".away", bulletin)
            run.StartAndWait()
            Assert.True(ProgramRun.WaitFor(Function() run.Setting("DX425News_no_ini") = "1702"), "bulletin not taken")
            Assert.True(ProgramRun.WaitFor(Function() run.File("mng_full.txt").Contains("JW5XX,@LA5XX,#1702,2026_12_05")), "mng_full.txt not rebuilt")
            Assert.Equal("5 December 2026", run.Setting("DX425News_update"))
            Assert.Contains("A35XX,@ZL1ABC_direct_@ZL1DEF_buro,#1702,2026_12_05", run.File("mng_full.txt"))
            Assert.Contains("ZD7XX,@G0ABC_direct,#1702,2026_12_05", run.File("mng_full.txt"))
            Assert.Contains("VP8ABC,@G3XYZ,#1700,2026_11_14", run.File("mng_full.txt"))
            Assert.Contains("9G1AA,@G4XYZ_or_W1XYZ,#1702", run.File("DX425News\txt\mng_full.txt_0"))
            Assert.Equal("5R8ABC,@F6XYZ_CW,#1702,2026_12_05" & vbCrLf & "5R8ABC,@IK2ABC_SSB,#1702,2026_12_05" & vbCrLf,
                         run.File("DX425News\txt\mng_full.txt_CW_SSB"))
            Assert.Equal("XT2xx,@F5XYZ,#1702,2026_12_05" & vbCrLf, run.File("DX425News\txt\mng_full.txt_xx"))
            Assert.Equal("C5XX#,@EA5XYZ,#1702,2026_12_05" & vbCrLf, run.File("DX425News\txt\mng_full.txt_#"))
            Assert.Equal(run.File("web/site/www.425dxn.org/425/bulletins/1702.html"), run.File("DX425News\html\1702.html"))
            run.Stop()
            run.StartAndWait()
            run.Send("JW5XX")
            Assert.True(ProgramRun.WaitFor(Function() run.LoggingProgram.Contains("Remarks2=[@LA5XX]")), "the new manager is not found")
            Assert.Equal(2, ProgramRun.Count(run.Requests, "1702\.html$"))
            Assert.Equal(0, ProgramRun.Count(run.Requests, "1703\.html$"))
        End Using
    End Sub

    <Fact>
    Public Sub JarlMemberSearchShowsTheResultLines()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", "[Config]" & vbCrLf & "get_ver=0.11" & vbCrLf & "this_window_active=yes" & vbCrLf)
            run.StartAndWait()
            Assert.True(ProgramRun.WaitFor(Function() run.Requests.Contains("MemberSearch.aspx?Language=Jp")))
            run.Send("JA1ABC")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^○ YES$") AndAlso ProgramRun.HasWindow("^QSLカードの転送ができます。$")), "no member lines")
            run.Send("JA9ZZZ")
            Assert.True(ProgramRun.WaitFor(Function() run.Requests.Contains("txtCallSign=JA9ZZZ")))
            Assert.True(ProgramRun.WaitFor(Function() Not ProgramRun.HasWindow("^○ YES$")), "Label10 kept the last member")
            ' Under Mono a modal box, here the JARL help, reloads the search page when it opens and
            ' closes; the next JA call is still searched.
            Dim form = run.ShowForm()
            ProgramRun.Click("^MenuStrip1$", 170, 10)
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.UntitledBoxOver(form), 10), "no JARL help box")
            ProgramRun.Xdotool("key Return")
            run.Send("JA3XYZ")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^○ NO$")), "no member lines after the box")
            Assert.False(run.Ended(1), "the program ended")
        End Using
    End Sub
End Class
