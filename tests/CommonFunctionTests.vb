<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test parallelization is turned off for the assembly, so tests run one at a time and a box is
''' closed by the timer of the test that opened it.
''' </summary>
Friend Module MessageBoxes
    ' Starts a timer that closes the message box the next call opens, and gives back the titles it closed.
    Friend Function CloseNextBox() As List(Of String)
        Dim titles As New List(Of String)
        ' A Windows Forms timer ticks only while a message loop runs, such as the modal loop of an
        ' open box; a tick that finds no open form returns and leaves the timer running, and the
        ' first tick that finds one stops it after closing only that form.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   If Application.OpenForms.Count = 0 Then Return
                                   timer.Stop()
                                   titles.Add(Application.OpenForms(0).Text)
                                   Application.OpenForms(0).Close()
                               End Sub
        timer.Start()
        ' The list is returned empty and filled later by the Tick handler, so it must be read
        ' after the call that shows the box has returned.
        Return titles
    End Function
End Module

Public Class CommonFunctionTests

    Private ReadOnly cf As New cls_PelnotraCommonFunction

    <Fact>
    Public Sub LongToDate_InsertsSeparators_OnlyForEightCharacters()
        Assert.Equal("2024/01/05", cf.LongToDate("20240105"))
        ' A seven-character input gets no separators and gives an empty string.
        Assert.Equal("", cf.LongToDate("2024015"))
    End Sub

    <Fact>
    Public Sub CheckStringRestricted_RejectsEachCharacter_HalfAndFullWidth()
        ' Each of the five half-width characters and a full-width counterpart is put between two
        ' names, and every such string must be refused.
        For Each c As String In {"""", ",", "'", ";", "=", ChrW(&HFF02), "，", "＇", "；", "＝"}
            Assert.False(cf.CheckStringRestricted("山田" & c & "太郎"), c)
        Next
        ' Spaces, letters, digits and a hyphen pass.
        Assert.True(cf.CheckStringRestricted("山田 太郎 abc-123"))
    End Sub

    <Fact>
    Public Sub Get_年齢_CountsOnlyBirthdaysAndMonthDaysReached()
        Dim today As Date = Date.Today
        Assert.Equal("30", cf.Get_年齢(today.AddYears(-30), cls_PelnotraCommonFunction.EN_年齢.年齢_歳のみ))
        ' Born one day later than exactly 30 years ago, the 30th birthday is not yet reached, so
        ' 29.
        Assert.Equal("29", cf.Get_年齢(today.AddYears(-30).AddDays(1), cls_PelnotraCommonFunction.EN_年齢.年齢_歳のみ))
        ' Fourteen months ago is one year and two months, and the month-only form gives just the
        ' 2; one day later only 13 full months have passed, giving 1.
        Assert.Equal("2", cf.Get_年齢(today.AddMonths(-14), cls_PelnotraCommonFunction.EN_年齢.年齢_月のみ))
        Assert.Equal("1", cf.Get_年齢(today.AddMonths(-14).AddDays(1), cls_PelnotraCommonFunction.EN_年齢.年齢_月のみ))
    End Sub

    <Fact>
    Public Sub Calc_端数処理_RoundsAwayFromZero_TruncatesTowardZero()
        Assert.Equal(3.0, cf.Calc_端数処理(2.5, cls_PelnotraCommonFunction.端数処理.四捨五入))
        ' Halves go away from zero, so -2.5 gives -3, not the -2 that banker's rounding would
        ' give.
        Assert.Equal(-3.0, cf.Calc_端数処理(-2.5, cls_PelnotraCommonFunction.端数処理.四捨五入))
        Assert.Equal(2.0, cf.Calc_端数処理(2.7, cls_PelnotraCommonFunction.端数処理.切捨))
        ' Truncation goes toward zero, so -2.7 gives -2.
        Assert.Equal(-2.0, cf.Calc_端数処理(-2.7, cls_PelnotraCommonFunction.端数処理.切捨))
        Assert.Equal(3.0, cf.Calc_端数処理(2.05, cls_PelnotraCommonFunction.端数処理.切上))
        ' Rounding up also goes away from zero, so -2.05 gives -3.
        Assert.Equal(-3.0, cf.Calc_端数処理(-2.05, cls_PelnotraCommonFunction.端数処理.切上))
    End Sub

    <Fact>
    Public Sub WarekiFormat_WritesTheEra()
        ' 2024 falls in the sixth year of Reiwa and 2018 in the thirtieth of Heisei; gg writes the
        ' era name and yy a two-digit year.
        Assert.Equal("令和06年01月05日", cf.WarekiFormat(New Date(2024, 1, 5), "ggyy年MM月dd日"))
        Assert.Equal("平成30年05月01日", cf.WarekiFormat(New Date(2018, 5, 1), "ggyy年MM月dd日"))
    End Sub

    <Fact>
    Public Sub ValEx_IsNumericEx_IsDateEx_ParseOrRefuse()
        Dim number As Double
        Dim day As Date
        Assert.Equal(1234.0, cf.ValEx("1234"))
        Assert.Equal(0.0, cf.ValEx("abc"))
        ' A thousands separator is accepted.
        Assert.True(cf.IsNumericEx("1,234.5", number))
        Assert.Equal(1234.5, number)
        Assert.False(cf.IsNumericEx("abc", number))
        Assert.True(cf.IsDateEx("2024/01/05", day))
        Assert.Equal(New Date(2024, 1, 5), day)
        ' February 30 is refused rather than rolled into March.
        Assert.False(cf.IsDateEx("2024/02/30", day))
    End Sub

    <Fact>
    Public Sub IsFileExists_JoinsFolderAndName()
        Dim file As String = Path.GetTempFileName()
        Try
            Dim folder As String = Path.GetDirectoryName(file) & Path.DirectorySeparatorChar
            Assert.True(cf.IsFileExists(folder, Path.GetFileName(file)))
            Assert.False(cf.IsFileExists(folder, "no_such_file.txt"))
        Finally
            ' The temporary file is deleted even when an assertion fails.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AppPath_IsTheLibraryFolder()
        Assert.Equal(Path.GetDirectoryName(GetType(cls_PelnotraCommonFunction).Assembly.Location), cf.AppPath)
    End Sub

    <Fact>
    Public Sub ShowErrMsg_OpensUnderTheTitle_AndReturnsWhenClosed()
        ' The timer must be started before ShowErrMsg, which does not return until the box is
        ' closed.
        Dim titles As List(Of String) = CloseNextBox()
        cf.ShowErrMsg(New Exception("詳細"), "保存できません", "顧客登録")
        Assert.Equal({"顧客登録"}, titles)
    End Sub

    <Fact>
    Public Sub SetRegionToLabel_RoundsTheCorners()
        Using lbl As New Label With {.Width = 100, .Height = 30}
            cf.SetRegionToLabel(lbl)
            ' The centre lies inside the rounded region and the corner point lies outside it.
            Assert.True(lbl.Region.IsVisible(50, 15))
            Assert.False(lbl.Region.IsVisible(0, 0))
        End Using
    End Sub

End Class
