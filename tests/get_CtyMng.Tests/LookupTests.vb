Imports System.Reflection
Imports get_CtyMng

''' <summary>
''' The prefix tables from the shipped cty.dat and ctydat2thwcode.mas, built once by the form's own
''' Button4_sub, with cty_dir.csv and mng_full.txt read as the program reads them at start.
''' </summary>
Public Class Tables
    Public ReadOnly Form As Form1

    Public Sub New()
        strPath = Path.Combine(Path.GetTempPath(), "get_CtyMng-tables-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strPath)
        For Each name In {"cty.dat", "ctydat2thwcode.mas", "cty_dir.csv", "mng_full.txt"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), strPath & name)
        Next
        Form = New Form1()
        Run("Button4_sub")
        read_cty_dir_csv_sub()
        read_mng_full_text_split_sub()
    End Sub

    Public Sub Run(method As String)
        GetType(Form1).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, Nothing)
    End Sub
End Class

Public Class LookupTests
    Implements IClassFixture(Of Tables)

    Private ReadOnly tables As Tables

    Public Sub New(tables As Tables)
        Me.tables = tables
    End Sub

    <Fact>
    Public Sub PrefixTablesHoldPrefixesByLengthAndFullCallsApart()
        Assert.Equal("JA", ary_entity_Len2(ary_prefix_Len2.IndexOf("JA")))
        Assert.Equal("KH8/s", ary_entity_Len5(ary_prefix_Len5.IndexOf("KH8SI")))
        ' (n) and [n] suffixes are cut whichever comes first.
        For Each prefix In {"EB8", "EC8", "ED8"}
            Assert.Equal("EA8", ary_entity_Len3(ary_prefix_Len3.IndexOf(prefix)))
        Next
        Assert.Equal("*4U1V", ary_entity_Unique_callsign(ary_prefix_Unique_callsign.IndexOf("4U1VIC")))
        Assert.DoesNotContain("=4U1VIC", ary_prefix_Len6)
        Assert.Equal("192", ary_thw_code_mas(ary_entity_mas.IndexOf("JD1/o")))
        Assert.False(File.Exists(strPath & "cty_01.txt"))
        Assert.False(File.Exists(strPath & "Unique_callsign.txt"))
    End Sub

    <Theory>
    <InlineData("JA1ABC", "339", "Japan")>
    <InlineData("4U1VIC", "206", "Austria")>
    <InlineData("JD1BIC", "192", "Ogasawara")>
    <InlineData("JD1ABC", "192", "Ogasawara")>
    <InlineData("KH8SI", "515", "Swains Island")>
    <InlineData("KH8AB", "9", "American Samoa")>
    <InlineData("JA1ABC/P", "339", "Japan")>
    <InlineData("VP8ABC/MM", "141", "Falkland Islands")>
    <InlineData("JA1ABC/3", "339", "Japan")>
    <InlineData("DL/JA1ABC", "230", "Germany")>
    <InlineData("JA1ABC/VP8", "141", "Falkland Islands")>
    <InlineData("EB8XY", "29", "Canary Islands")>
    Public Sub ContactLookupFindsCodeAndQth(callsign As String, code As String, qth As String)
        thw_call = callsign
        tables.Run("Button5_sub")
        Assert.Equal(code, get_code)
        Assert.Equal(qth, get_qth)
    End Sub

    <Fact>
    Public Sub BeamContinentAndEntityComeFromTheCodesRow()
        get_code = "141"
        get_beem_of_get_code_sub()
        Assert.Equal({"140", "SA", "Falkland Islands"}, {get_beem, get_continent, get_entity})
    End Sub

    <Fact>
    Public Sub ManagerIsFoundForItsStationOnly()
        thw_call = "VP8ABC"
        search_mng_full_text_split_sub()
        Assert.Equal(1, find_mng_flag)
        Assert.Equal("@G3XYZ", got_mng)
        thw_call = "VP8ZZZ"
        search_mng_full_text_split_sub()
        Assert.Equal(0, find_mng_flag)
    End Sub

    <Theory>
    <InlineData("JA1ABC", 1)>
    <InlineData("JS3XYZ", 1)>
    <InlineData("7K1ABC", 1)>
    <InlineData("8N3A", 1)>
    <InlineData("JT1ABC", 0)>
    <InlineData("7KA1", 0)>
    <InlineData("W1AW", 0)>
    Public Sub JapaneseCallsAreTold(callsign As String, expected As Integer)
        calls_chk = callsign
        check_JA_DX_sub()
        Assert.Equal(expected, ja_flag)
    End Sub
End Class
