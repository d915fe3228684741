''' <summary>
''' Lays out the re-dispense grid through addReDispColums with fixed brand, unit and method lists,
''' and checks which columns appear, how they are captioned and sorted, and that bound details show
''' in them. LayOut builds each grid and VisibleNames summarises its visible name columns.
''' </summary>
Public Class GridTests
    Inherits SampleDataTest

    ''' <summary>
    ''' Fixed lists, so the drop-down columns' items can be compared with what was passed in.
    ''' </summary>
    Private ReadOnly msBrand() As String = {"農本方", "一方"}
    Private ReadOnly msUnit() As String = {"克", "包"}
    Private ReadOnly msMethod() As String = {"先煎", "後下"}

    Private Function LayOut(ByVal psLang As String, ByVal psType As String, Optional ByVal psItemEngName As String = "", Optional ByVal pbChina As Boolean = False) As DataGridView
        ' No new-row line, so RowCount equals the bound rows; the BindingContext lets binding work
        ' without a form.
        Dim grd As New DataGridView With {.AutoGenerateColumns = False, .AllowUserToAddRows = False, .BindingContext = New BindingContext}
        Call New clsReDispense(psLang, 0).addReDispColums(grd, msBrand, msUnit, psType, msMethod, psItemEngName, pbChina)
        Return grd
    End Function

    Private Shared Function VisibleNames(ByVal grd As DataGridView) As String
        ' Gives name=caption for each visible presDtl_name_* column, comma-joined, or "" when none
        ' is visible.
        Return String.Join(",", grd.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible And c.Name Like "presDtl_name_*").Select(Function(c) c.Name & "=" & c.HeaderText))
    End Function

    <Fact>
    Public Sub LaysOutTcGridWithListsAndShowsBoundDetails()
        Dim grd As DataGridView = LayOut("tc", "0")

        Assert.Equal("presDtl_name_tc=名稱", VisibleNames(grd))
        Assert.Equal(msBrand, CType(grd.Columns("presDtl_brand_tc"), DataGridViewComboBoxColumn).Items.Cast(Of String))
        Assert.Equal(msUnit, CType(grd.Columns("presDtl_unit_tc"), DataGridViewComboBoxColumn).Items.Cast(Of String))
        For Each sField As String In {"presDtl_brand_tc", "presDtl_brand_en", "presDtl_unit_sc", "presDtl_qty"}
            ' These columns get a LightSalmon selection colour; the name column keeps the default.
            Assert.Equal(Drawing.Color.LightSalmon, grd.Columns(sField).DefaultCellStyle.SelectionForeColor)
        Next
        Assert.Equal(Drawing.Color.Empty, grd.Columns("presDtl_name_tc").DefaultCellStyle.SelectionForeColor)

        grd.DataSource = New clsReDispense("tc", 0).RefreshPresDetail("C001")
        Assert.Equal(5, grd.RowCount)
        Assert.Equal("黃芪", grd.Rows(0).Cells("presDtl_name_tc").Value)
        Assert.Equal("農本方", grd.Rows(0).Cells("presDtl_brand_tc").Value)
        ' The quantity column shows one decimal place.
        Assert.Equal("0.0", grd.Columns("presDtl_qty").DefaultCellStyle.Format)
    End Sub

    ''' <summary>
    ''' Only the language's name column shows, except that pbChina shows the simplified one and adds
    ''' presDtl_raw_qty; English without an item-name style shows none.
    ''' </summary>
    <Theory>
    <InlineData("sc", "", False, "presDtl_name_sc=名称")>
    <InlineData("en", "lt", False, "presDtl_name_en_lt=Name")>
    <InlineData("en", "py", False, "presDtl_name_en_py=Name")>
    <InlineData("en", "", False, "")>
    <InlineData("tc", "", True, "presDtl_name_sc=名称")>
    Public Sub NameColumnAndCaptionFollowLayout(ByVal psLang As String, ByVal psItemEngName As String, ByVal pbChina As Boolean, ByVal psVisible As String)
        Dim grd As DataGridView = LayOut(psLang, "0", psItemEngName, pbChina)

        Assert.Equal(psVisible, VisibleNames(grd))
        Assert.Equal(pbChina, grd.Columns.Contains("presDtl_raw_qty"))
    End Sub

    <Fact>
    Public Sub PsTypeChoosesRemarkAndExpensiveColumns()
        ' psType "0" leaves the remark a hidden text column and adds no expensive-cost column.
        Dim grdHidden As DataGridView = LayOut("en", "0", "lt")
        Assert.False(grdHidden.Columns("presDtl_remark").Visible)
        Assert.IsType(Of DataGridViewTextBoxColumn)(grdHidden.Columns("presDtl_remark"))
        Assert.False(grdHidden.Columns.Contains("presDtl_exp_cost"))

        ' "2" turns the remark into a Method drop-down holding the method list.
        Dim grdMethod As DataGridView = LayOut("en", "2", "lt")
        Assert.Equal("Method", grdMethod.Columns("presDtl_remark").HeaderText)
        Assert.Equal(msMethod, CType(grdMethod.Columns("presDtl_remark"), DataGridViewComboBoxColumn).Items.Cast(Of String))
        Assert.False(grdMethod.Columns.Contains("presDtl_exp_cost"))

        ' "1" shows the remark and an unsortable expensive-cost column, while the unit column
        ' sorts on a header click.
        Dim grdExpensive As DataGridView = LayOut("en", "1", "lt")
        Assert.True(grdExpensive.Columns("presDtl_remark").Visible)
        Assert.True(grdExpensive.Columns("presDtl_exp_cost").Visible)
        Assert.Equal(DataGridViewColumnSortMode.Automatic, grdExpensive.Columns("herb_pres_unit_en").SortMode)
        Assert.Equal(DataGridViewColumnSortMode.NotSortable, grdExpensive.Columns("presDtl_exp_cost").SortMode)
    End Sub

    <Fact>
    Public Sub MovesPrescriptionsToNewConsultation()
        Dim rd As New clsReDispense("tc", 0)
        Dim dv As DataView = rd.RefreshPresList("C001")
        ' Each pres_id keeps its suffix and takes the new consultation as its prefix.
        rd.replacePresAndConsultID("C002", dv)
        Assert.Equal({"C002-P01", "C002-P02", "C002-P03", "C002-P04"}, dv.Cast(Of DataRowView).Select(Function(r) CStr(r("pres_id"))))
    End Sub

    <Fact>
    Public Sub TotalsDetailCosts()
        Dim rd As New clsReDispense("tc", 0)
        ' 53.5 is the summed cost of C001's five detail rows.
        Assert.Equal(53.5, rd.CalTotalCost(rd.RefreshPresDetail("C001").Table))
    End Sub

End Class
