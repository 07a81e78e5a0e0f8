''' <summary>Contacts from the logging stand-in, through the running program.</summary>
Public Class ContactTests
    Private Shared Function Records(run As ProgramRun) As String()
        Return run.LoggingProgram.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("15 ")).Skip(1).ToArray()
    End Function

    Private Shared Sub WaitForRecords(run As ProgramRun, count As Integer)
        Assert.True(ProgramRun.WaitFor(Function() Records(run).Length >= count), "no record came back")
    End Sub

    <Fact>
    Public Sub ContactComesBackAsOneRecordWithCodeQthAndManager()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", "[Config]" & vbCrLf & "get_ver=0.11" & vbCrLf & "set_mng_rmks=rmks1" & vbCrLf & "this_window_active=yes" & vbCrLf)
            run.StartAndWait()
            run.Send("4U1A")
            WaitForRecords(run, 1)
            Assert.Equal("15 DATA.TXT: code=[206] QSL=[M] QTH=[Austria] Remarks1=[@OE1XYZ] Remarks2=[]", Records(run)(0))
            Assert.True(ProgramRun.HasWindow("^330° $"), "beam")
            Assert.True(ProgramRun.HasWindow("^EU$"), "continent")
            Assert.True(ProgramRun.HasWindow("^Austria$"), "entity")
            run.ShowForm()
            ProgramRun.Click("^Remarks２$")
            Assert.True(ProgramRun.WaitFor(Function() run.Setting("set_mng_rmks") = "rmks2", 10), "Remarks2 not chosen")
            ' The same call and code again, a record without a date and code 500A give nothing back.
            run.Send("4U1A")
            run.Send("JA1ABC/P", qsoDate:="")
            run.Send("1S0A")
            run.Send("VP8ABC")
            run.Send("JA1ABC/P")
            run.Send("DL/JA1XYZ")
            ' A call that no prefix matches gets neither code nor QTH.
            run.Send("ZS1ABC")
            WaitForRecords(run, 5)
            Assert.Equal({"15 DATA.TXT: code=[141] QSL=[M] QTH=[Falkland Islands] Remarks1=[] Remarks2=[@G3XYZ]",
                          "15 DATA.TXT: code=[339] QSL=[] QTH=[Japan] Remarks1=[] Remarks2=[]",
                          "15 DATA.TXT: code=[230] QSL=[] QTH=[Germany] Remarks1=[] Remarks2=[]",
                          "15 DATA.TXT: code=[] QSL=[] QTH=[] Remarks1=[] Remarks2=[]"}, Records(run).Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub QrzComQslLineShowsForEachContact()
        Using run As New ProgramRun()
            run.StartAndWait()
            run.Send("VP8ABC")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("via G3XYZ direct$")))
            run.Send("K1ABC")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^登録情報なし$")))
            Assert.Contains("GET /www.qrz.com/lookup/K1ABC", run.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub LotwUserShowsOnTheForm()
        Using run As New ProgramRun()
            run.StartAndWait()
            run.Send("K1ABC")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^K1ABC$") AndAlso ProgramRun.HasWindow("^LoTW User$")))
            run.Send("4U1A")
            Assert.True(ProgramRun.WaitFor(Function() Not ProgramRun.HasWindow("^LoTW User$")))
        End Using
    End Sub

    <Fact>
    Public Sub LotwUserPopupComesBetweenCommands30()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", "[Config]" & vbCrLf & "get_ver=0.11" & vbCrLf & "disp_msgbox=yes" & vbCrLf)
            run.StartAndWait()
            run.Send("VP8ABC")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.Count(run.LoggingProgram, "^30 4$") = 1))
            Dim log = run.LoggingProgram
            Assert.True(log.IndexOf("30 3") < log.IndexOf("30 4"))
            Assert.Equal(1, ProgramRun.Count(log, "^30 3$"))
            ' The popup leaves the form enabled: no page is reloaded, and the member search that
            ' JA1ABC started before its popup is kept.
            Assert.Equal(1, ProgramRun.Count(run.Requests, "indbulle\.html$"))
            run.Send("JA1ABC")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.Count(run.LoggingProgram, "^30 4$") = 2))
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^LoTW User$") AndAlso ProgramRun.HasWindow("^○ YES$")), "JA1ABC lost a line")
            run.Send("JA3XYZ")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^○ NO$")), "the next JA call is not searched")
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheLoggingProgramOneWarningEndsTheProgram()
        Using run As New ProgramRun(withLoggingProgram:=False)
            run.Start()
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.HasWindow("^get_CtyMng$"), 60), "no warning")
            Threading.Thread.Sleep(3000)
            Assert.Equal(1, ProgramRun.Xdotool("search --name ^get_CtyMng$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
            ProgramRun.Xdotool("key Return")
            Assert.True(run.Ended(), "still running after the warning")
        End Using
    End Sub

    <Fact>
    Public Sub LoggingWindowIsBroughtForwardEachSecondWhenAsked()
        Using run As New ProgramRun()
            run.WriteFile("get_CytMng.ini", "[Config]" & vbCrLf & "get_ver=0.11" & vbCrLf & "thw_window_active=yes" & vbCrLf & "this_window_active=yes" & vbCrLf)
            run.StartAndWait()
            Dim atStart = ProgramRun.Count(run.LoggingProgram, "^SetForegroundWindow ")
            Assert.True(ProgramRun.WaitFor(Function() ProgramRun.Count(run.LoggingProgram, "^SetForegroundWindow ") >= atStart + 3, 10))
            Assert.True(ProgramRun.Count(run.LoggingProgram, "^115") >= 3)
        End Using
    End Sub
End Class
