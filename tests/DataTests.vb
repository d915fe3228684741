''' <summary>
''' Runs clsReDispense's reads, look-up lists and re-dispense writes on the restored sample data and
''' reads results back through Query. Applied builds the requested counts that ValidateReDispContent
''' takes, RedispenseTimes reads the stored count back, and CloseMessageBox captures a refusal's
''' message box.
''' </summary>
Public Class DataTests
    Inherits SampleDataTest

    ''' <summary>
    ''' Returns Object so a NULL count comes back as DBNull; Rows(0) throws for an unknown
    ''' prescription.
    ''' </summary>
    Private Shared Function RedispenseTimes(ByVal psPresID As String) As Object
        Return Query("SELECT pres_redispense_times FROM pres WHERE pres_id = @p0", psPresID).Rows(0)(0)
    End Function

    ''' <summary>
    ''' Each argument is one row, {pres_id, new count}, e.g. {"C001-P01", 3}.
    ''' </summary>
    Private Shared Function Applied(ByVal ParamArray poRows()() As Object) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("apply_pres_id")
        dt.Columns.Add("new_pres_redispense_times", GetType(Integer))
        For Each oRow() As Object In poRows
            dt.Rows.Add(oRow)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub FindsPatientPrescriptionsAndDetails()
        Dim rd As New clsReDispense("tc", 0)
        Assert.True(rd.isExistPatPresInfo("PAT001"))
        Assert.False(rd.isExistPatPresInfo("PAT002"))
        ' A quote-laden ID must match nothing, since it is bound as a value rather than read as
        ' SQL.
        Assert.False(rd.isExistPatPresInfo("x' OR 'x' = 'x"))

        Dim dvPres As DataView = rd.readPresInfo("PAT001", "C001")
        Assert.Equal(4, dvPres.Count)
        Assert.Equal(0, rd.readPresInfo("PAT002", "C001").Count)
        Assert.Equal(5, rd.readPresDetail(dvPres).Count)
        ' Narrowing the view to one prescription narrows the details read from it to that
        ' prescription's single row.
        dvPres.RowFilter = "pres_id = 'C001-P02'"
        Assert.Equal("人參", rd.readPresDetail(dvPres)(0)("presDtl_name_tc"))
        Assert.Equal(1, rd.readPresDetail(dvPres).Count)

        Assert.Equal(4, rd.RefreshPresList("C001").Count)
        Assert.Equal(5, rd.RefreshPresDetail("C001").Count)
    End Sub

    <Fact>
    Public Sub LoadsItemsAndFindsItemByNameAndBrand()
        Dim rd As New clsReDispense("tc", 0)
        Dim dvItems As DataView = rd.RefreshItemList(0, 0, "S001")
        Assert.Equal("H001", dvItems(0)("herb_id"))
        Assert.Equal(100D, CDec(dvItems(0)("currentStk_herb_stk")))
        Dim dvOther As DataView = rd.RefreshItemList(1, 1, "S002")
        Assert.Equal("黃芪", dvOther(0)("herb_chi_name"))
        Assert.Equal(5D, CDec(dvOther(0)("currentStk_herb_stk")))

        ' sItemNo, bDispense and sUnit go in ByRef; sUnit starts as "unit" so a change shows.
        Dim sItemNo As String = "", bDispense As Boolean, sUnit As String = "unit"
        Assert.Equal("H003", rd.chkBrand(dvItems, "人參", "一方配方顆粒", sItemNo, bDispense, sUnit))
        Assert.Equal({"H003", "False", "包"}, {sItemNo, bDispense.ToString, sUnit})
        Assert.Equal("H001", rd.chkBrand(dvItems, "黃芪", "農本方濃縮中藥", sItemNo, bDispense, sUnit))
        Assert.True(bDispense)
        ' A name and brand that match no item give "", and the view still holds its three rows
        ' afterwards.
        Assert.Equal("", rd.chkBrand(dvItems, "人參", "農本方濃縮中藥", sItemNo, bDispense, sUnit))
        Assert.Equal(3, dvItems.Count)
    End Sub

    <Fact>
    Public Sub LoadsLookUpLists()
        Dim rd As New clsReDispense("tc", 0)
        ' The column brand list keeps one entry per item, duplicates included, while GetColumBrand
        ' returns each brand once.
        Assert.Equal({"農本方", "一方", "農本方"}, rd.RefresColumnBrand())
        Assert.Equal({"一方", "農本方"}, rd.GetColumBrand())
        Assert.Equal(2, rd.RefreshItemBrand().Count)
        Dim sUnit() As String = Nothing
        Assert.Equal({"克(濃)", "克", "錢", "克", "包"}, rd.RefreshColumnUnit(sUnit))
        Assert.Equal(5, sUnit.Length)
        Assert.Equal("Re-dispense", rd.RefreshFunction()(0)("func_name_en"))
    End Sub

    <Fact>
    Public Sub RecordsAppliedCountsWithinLimitAndSkipsClosedPrescriptions()
        Dim rd As New clsReDispense("tc", 0)
        rd.GetPreviewReDisp("PAT001")
        Dim dtApplied As DataTable = Applied({"C001-P01", 3}, {"C001-P02", 4}, {"C001-P03", 9}, {"C001-P04", 9})

        Assert.True(rd.ValidateReDispContent(rd.RefreshPresDetail("C001"), rd.RefreshPresList("C001"), "PAT001", "", dtApplied))
        ' Without a clsDB argument the call answers True but P01 keeps its stored 2.
        Assert.Equal(2, RedispenseTimes("C001-P01"))

        ' With a clsDB the counts are written: P01 goes from 2 to 5, P02 to 4, P03 to 0, while P04
        ' stays NULL.
        Assert.True(rd.ValidateReDispContent(rd.RefreshPresDetail("C001"), rd.RefreshPresList("C001"), "PAT001", "", dtApplied, New clsDB))
        Assert.Equal({5, 4, 0}, {RedispenseTimes("C001-P01"), RedispenseTimes("C001-P02"), RedispenseTimes("C001-P03")})
        Assert.Equal(DBNull.Value, RedispenseTimes("C001-P04"))
    End Sub

    <Fact>
    Public Sub RefusesPastLimitInCallersLanguage()
        Dim rd As New clsReDispense("en", 0) With {.ItemEngName = "lt"}
        rd.GetPreviewReDisp("PAT001")
        Dim bResult As Boolean = True
        ' The refusal shows an English message box for "en"; CloseMessageBox returns it as
        ' caption|text and the count stays 2.
        Dim sSeen As String = CloseMessageBox(Sub() bResult = rd.ValidateReDispContent(rd.RefreshPresDetail("C001"), rd.RefreshPresList("C001"), "PAT001", "", Applied({"C001-P01", 4}), New clsDB))
        Assert.False(bResult)
        Assert.Equal("Information|Dispense total times exceeded Re-Dispense limit", sSeen)
        Assert.Equal(2, RedispenseTimes("C001-P01"))
    End Sub

    <Fact>
    Public Sub ByPositionAddsPresDayAndRefusesPastLimit()
        Dim rd As New clsReDispense("sc", 0)
        rd.GetPreviewReDisp("PAT001")
        ' With a consultation ID instead of an applied table, P01 becomes 5 and P02 2.
        Assert.True(rd.ValidateReDispContent(rd.RefreshPresDetail("C001"), rd.RefreshPresList("C001"), "PAT001", "C001", Nothing, New clsDB))
        Assert.Equal({5, 2}, {RedispenseTimes("C001-P01"), RedispenseTimes("C001-P02")})

        rd.GetPreviewReDisp("PAT001")
        Dim bResult As Boolean = True
        Dim dvList As DataView = rd.RefreshPresList("C001")
        ' Raising the second row's pres_day to 3 in memory only gets the call refused, in
        ' simplified Chinese, and P02 keeps 2.
        dvList.Table.Rows(1)("pres_day") = 3
        Dim sSeen As String = CloseMessageBox(Sub() bResult = rd.ValidateReDispContent(rd.RefreshPresDetail("C001"), dvList, "PAT001", "C001", Nothing, New clsDB))
        Assert.False(bResult)
        Assert.Equal("提示|调配剂数大於可重配剂数", sSeen)
        Assert.Equal(2, RedispenseTimes("C001-P02"))
    End Sub

    <Fact>
    Public Sub SavesRegistrationOnCallersConnection()
        ' Deleting R900001 first lets the insert run whatever rows already use that ID.
        Execute("DELETE FROM registration WHERE reg_id = @p0", "R900001")
        Dim dbSave As New clsDB
        Dim rd As New clsReDispense("tc", 0)
        Assert.True(rd.saveReg("PAT001", "R900001", "S001", "陳大文", "陈大文", "Chan Tai Man", "admin", #12/15/2026 10:30:00 AM#, dbSave))

        Dim row As DataRow = Query("SELECT * FROM registration WHERE reg_id = @p0", "R900001").Rows(0)
        Assert.Equal({"PAT001", "S001", "陳大文", "陈大文", "Chan Tai Man", "admin"}, {row("pat_id"), row("staff_id"), row("staff_name_tc"), row("staff_name_sc"), row("staff_name_en"), row("create_by")})
        Assert.Equal(#12/15/2026 10:30:00 AM#, row("create_dt"))
    End Sub

    <Fact>
    Public Sub FillsPhysicianComboWithBlankFirst()
        Dim rd As New clsReDispense("sc", 0)
        ' A ComboBox on no form needs a BindingContext before its DataSource fills Items.
        Dim cmb As New ComboBox With {.BindingContext = New BindingContext}
        rd.refreshCMP(cmb)
        ' A blank entry comes first, and the CMP table's three rows include it.
        Assert.Equal({"", "陈大文", "李志明"}, cmb.Items.Cast(Of DataRowView).Select(Function(r) cmb.GetItemText(r)))
        Assert.Equal("CMP001", CType(cmb.Items(1), DataRowView)("staff_cmp_code"))
        Assert.Equal(3, rd.CMP.Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchCMPAddsInactivePhysiciansAndKeepsToClinic()
        Dim dt As DataTable = New clsDB(New DLL_SQL.clsSQL().fetchCMP(True, "CL01")).DataTable
        Assert.Equal({"S001", "S003"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("staff_id"))))
    End Sub

End Class
