' Builds the columns of a prescription redispense grid in traditional Chinese, simplified Chinese
' or English, and reads prescription, brand, unit, item and redispense data by running clsSQL
' query text through DLL_Connection.clsDB. The language code given to the constructor decides
' column headers, which language variant of each name, brand and unit column gets the True flag,
' the wording of validation messages and the name column read during validation. GetPreviewReDisp
' must run for the patient before ValidateReDispContent, because validation filters the redispense
' list that call loads into a field. Writes in saveReg and in ValidateReDispContent go through a
' clsDB the caller passes in. The generate methods open their own clsDB to find an unused key. The
' CMP property and refreshCMP share one clsDB whose query runs when the instance is created.
Imports System.Drawing
Imports System.Windows.Forms

Public Class clsReDispense

    Dim clsErrorLog As New DLL_Error_Log.clsErrorLog
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL

    Dim sPatID, sRegID, sConsultID As String
    Dim dbReDisp As New DLL_Connection.clsDB
    ''' <summary>
    ''' Applied by the loop at the end of addReDispColums as the selection text colour of the brand,
    ''' unit, quantity and remark columns.
    ''' </summary>
    Dim cSelectForeColor As Color = System.Drawing.Color.LightSalmon
    ''' <summary>
    ''' Defaults to "tc" but is replaced by the constructor. Only "tc", "sc" and "en" match the
    ''' Select Case branches below; "en" also makes ValidateReDispContent read the presDtl_name_en_
    ''' column chosen by msItemEngName.
    ''' </summary>
    Dim msLang As String = "tc"
    Dim miGuard As String = 0
    ''' <summary>
    ''' Set through ItemEngName and appended to "presDtl_name_en_" in ValidateReDispContent, so it
    ''' must name an existing suffix when msLang is "en".
    ''' </summary>
    Dim msItemEngName As String = ""

    ''' <summary>
    ''' Starts as a DataView with no table and is replaced by GetPreviewReDisp. Until then,
    ''' ValidateReDispContent fails on .Table.Clone and returns False.
    ''' </summary>
    Dim dvGetReDispList As DataView = New DataView
    Dim dvGetReDispDtl As DataView = New DataView
    ''' <summary>
    ''' The query runs as each instance is constructed. Field initializers run in declaration order,
    ''' so clsSQL, declared above, already exists here.
    ''' </summary>
    Private dbCMP As New DLL_Connection.clsDB(clsSQL.fetchCMP(False, ""))

    Public Sub New(ByVal msLang As String, ByVal piGuard As Integer)

        ' The parameter has the same name as the field, so Me. is what makes this assign the field
        ' rather than the parameter to itself.
        Me.msLang = msLang
        Me.miGuard = piGuard

    End Sub

    ''' <summary>
    ''' Appends columns to the grid through clsOther.addColumn, with one fixed column set per
    ''' language. In each set, only the name, brand and unit variant matching the language gets True
    ''' in the sixth argument; the other variants get False. psBrand, psUnit and psPresPerparation
    ''' are the lists handed to the columns that pass 3 and a list. Each call appends again, so a
    ''' grid reused without clearing gets duplicate columns.
    ''' </summary>
    Public Sub addReDispColums(ByVal pgrdReDispense As DataGridView, ByVal psBrand() As String, ByVal psUnit() As String, Optional ByVal psType As String = "0", Optional ByVal psPresPerparation() As String = Nothing, Optional ByVal psItemEngName As String = "", Optional ByVal isChinaVer As Boolean = False, Optional ByVal sCostDoubleFormat As String = "0.0\0")

        Try

            ' isChinaVer overrides msLang. This set uses simplified headers, flags the _sc
            ' variants, adds a raw-quantity column and three cost columns, and gives the unit
            ' columns no list.
            If isChinaVer = True Then

                clsOther.addColumn(pgrdReDispense, "", "pres_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "编号", "herb_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_tc", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_sc", 110, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_en_lt", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_en_py", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_tc", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_sc", 90, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_en", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)

                clsOther.addColumn(pgrdReDispense, "类", "presDtl_combo", 35, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                ' presDtl_raw_qty exists only in this branch, but it is still listed in the colour
                ' loop below so that it is coloured when present.
                clsOther.addColumn(pgrdReDispense, "饮片量", "presDtl_raw_qty", 75, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                clsOther.addColumn(pgrdReDispense, "颗粒量", "presDtl_qty", 75, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                clsOther.addColumn(pgrdReDispense, "单位", "presDtl_unit_tc", 50, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "单位", "presDtl_unit_sc", 50, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "单位", "presDtl_unit_en", 50, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                clsOther.addColumn(pgrdReDispense, "浓度", "presDtl_ratio", 50, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                ' psType is text compared with a number. "0" gives a remark column with no list,
                ' and any other value gives the preparation-method column fed by
                ' psPresPerparation. For example, "2" takes the Else branch here but adds none of
                ' the psType = 1 columns below.
                If psType = 0 Then
                    clsOther.addColumn(pgrdReDispense, "备注", "presDtl_remark", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Else
                    clsOther.addColumn(pgrdReDispense, "煎法", "presDtl_remark", 65, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psPresPerparation)
                End If
                ' All three cost columns use the caller's sCostDoubleFormat, unlike the stock
                ' columns, which are fixed at "####0.0".
                clsOther.addColumn(pgrdReDispense, "单价", "herb_disp_cost", 100, 0, True, True, 0, sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight, Nothing)
                clsOther.addColumn(pgrdReDispense, "总价", "herb_disp_total_cost", 100, 0, True, True, 0, sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight, Nothing)
                clsOther.addColumn(pgrdReDispense, "总金额", "total_cost", 100, 0, True, True, 0, sCostDoubleFormat, DataGridViewContentAlignment.MiddleRight, Nothing)


                clsOther.addColumn(pgrdReDispense, "容量", "presDtl_weight", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                clsOther.addColumn(pgrdReDispense, "配药价", "presDtl_disp_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                clsOther.addColumn(pgrdReDispense, "配药价", "presDtl_exp_day_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                clsOther.addColumn(pgrdReDispense, "存量", "currentStk_herb_stk", 65, 0, True, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                clsOther.addColumn(pgrdReDispense, "", "usable_stk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "次序", "presDtl_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "配药", "presDtl_dispense", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "最少存量", "minstk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "禁慎药ID", "allergy_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                clsOther.addColumn(pgrdReDispense, "安全量", "safestk", 75, 0, False, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                ' Only an exact value of 1 adds the expensive-item limit, cost and
                ' prescription-unit columns. Any other value leaves them out.
                If psType = 1 Then
                    clsOther.addColumn(pgrdReDispense, "名贵药材上限", "presDtl_exp_max_unit", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrdReDispense, "名贵药材金额", "presDtl_exp_unit_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrdReDispense, "名贵药材金额", "presDtl_exp_cost", 0, 0, False, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                    clsOther.addColumn(pgrdReDispense, "处方单位", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrdReDispense, "处方单位", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrdReDispense, "处方单位", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                End If

            Else

                ' A language code other than tc, sc or en matches no Case, so no columns are added
                ' and only the colour loop runs.
                Select Case msLang
                    Case "tc"
                        clsOther.addColumn(pgrdReDispense, "", "pres_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "編號", "herb_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        ' The traditional-Chinese set passes True only on the _tc variants of
                        ' name, brand and unit.
                        clsOther.addColumn(pgrdReDispense, "名稱", "presDtl_name_tc", 110, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名稱", "presDtl_name_sc", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名稱", "presDtl_name_en_lt", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名稱", "presDtl_name_en_py", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)


                        clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_tc", 90, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                        clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_sc", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                        clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_en", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)

                        clsOther.addColumn(pgrdReDispense, "類", "presDtl_combo", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "用量", "presDtl_qty", 55, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                        ' Unit columns here get 3 and the psUnit list; in the isChinaVer branch
                        ' they get 0 and no list.
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_tc", 50, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_sc", 50, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_en", 50, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)

                        clsOther.addColumn(pgrdReDispense, "倍", "presDtl_ratio", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        If psType = 0 Then
                            clsOther.addColumn(pgrdReDispense, "備註", "presDtl_remark", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        Else
                            clsOther.addColumn(pgrdReDispense, "煎法", "presDtl_remark", 65, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psPresPerparation)
                        End If
                        clsOther.addColumn(pgrdReDispense, "容量", "presDtl_weight", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "配藥價", "presDtl_disp_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "配藥價", "presDtl_exp_day_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "存量", "currentStk_herb_stk", 65, 0, True, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                        clsOther.addColumn(pgrdReDispense, "", "usable_stk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "次序", "presDtl_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "配藥", "presDtl_dispense", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "最少存量", "minstk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "禁慎藥ID", "allergy_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "安全量", "safestk", 75, 0, False, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                        If psType = 1 Then
                            clsOther.addColumn(pgrdReDispense, "名貴藥材上限", "presDtl_exp_max_unit", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "名貴藥材金額", "presDtl_exp_unit_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "名貴藥材金額", "presDtl_exp_cost", 110, 0, False, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                            clsOther.addColumn(pgrdReDispense, "處方單位", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "處方單位", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "處方單位", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                        End If

                    ' Same layout as "tc", with simplified headers and True on the _sc variants
                    ' instead.
                    Case "sc"
                        clsOther.addColumn(pgrdReDispense, "", "pres_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "编号", "herb_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_tc", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_sc", 110, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_en_lt", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "名称", "presDtl_name_en_py", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                        clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_tc", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                        clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_sc", 90, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                        clsOther.addColumn(pgrdReDispense, "品牌", "presDtl_brand_en", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)

                        clsOther.addColumn(pgrdReDispense, "类", "presDtl_combo", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "用量", "presDtl_qty", 55, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_tc", 50, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_sc", 50, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_en", 50, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)

                        clsOther.addColumn(pgrdReDispense, "倍", "presDtl_ratio", 35, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        If psType = 0 Then
                            clsOther.addColumn(pgrdReDispense, "备注", "presDtl_remark", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        Else
                            clsOther.addColumn(pgrdReDispense, "煎法", "presDtl_remark", 65, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psPresPerparation)
                        End If
                        clsOther.addColumn(pgrdReDispense, "容量", "presDtl_weight", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "配药价", "presDtl_disp_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "配药价", "presDtl_exp_day_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "存量", "currentStk_herb_stk", 65, 0, True, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                        clsOther.addColumn(pgrdReDispense, "", "usable_stk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "次序", "presDtl_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "配药", "presDtl_dispense", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "最少存量", "minstk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "禁慎药ID", "allergy_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "安全量", "safestk", 75, 0, False, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                        If psType = 1 Then
                            clsOther.addColumn(pgrdReDispense, "名贵药材上限", "presDtl_exp_max_unit", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "名贵药材金额", "presDtl_exp_unit_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "名贵药材金额", "presDtl_exp_cost", 110, 0, True, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                            clsOther.addColumn(pgrdReDispense, "处方单位", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "处方单位", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "处方单位", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                        End If

                    ' In English, brand and unit flag the _en variant. The name flag depends on
                    ' psItemEngName: "lt" flags the _en_lt column, "py" flags _en_py, and any
                    ' other text flags neither name column.
                    Case "en"

                        clsOther.addColumn(pgrdReDispense, "", "pres_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Item No.", "herb_id", 0, 0, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Name", "presDtl_name_tc", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Name", "presDtl_name_sc", 110, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        ' Equals is called on psItemEngName, so passing Nothing raises an
                        ' exception. That exception is logged by the Catch below, leaving the
                        ' columns added so far in place.
                        clsOther.addColumn(pgrdReDispense, "Name", "presDtl_name_en_lt", 110, 0, psItemEngName.Equals("lt"), True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Name", "presDtl_name_en_py", 110, 0, psItemEngName.Equals("py"), True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                        clsOther.addColumn(pgrdReDispense, "Brand", "presDtl_brand_tc", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                        clsOther.addColumn(pgrdReDispense, "Brand", "presDtl_brand_sc", 90, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)
                        clsOther.addColumn(pgrdReDispense, "Brand", "presDtl_brand_en", 90, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psBrand)

                        clsOther.addColumn(pgrdReDispense, "Type", "presDtl_combo", 40, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Qty.", "presDtl_qty", 55, 0, True, False, 0, "0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_tc", 50, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_sc", 50, 3, False, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)
                        clsOther.addColumn(pgrdReDispense, "", "presDtl_unit_en", 50, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psUnit)

                        clsOther.addColumn(pgrdReDispense, "Ratio", "presDtl_ratio", 40, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        If psType = 0 Then
                            clsOther.addColumn(pgrdReDispense, "Remark", "presDtl_remark", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        Else
                            clsOther.addColumn(pgrdReDispense, "Method", "presDtl_remark", 55, 3, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, psPresPerparation)
                        End If
                        clsOther.addColumn(pgrdReDispense, "Weight", "presDtl_weight", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "DispCost", "presDtl_disp_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "DispCost", "presDtl_exp_day_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleCenter, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Stock", "currentStk_herb_stk", 65, 0, True, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)
                        clsOther.addColumn(pgrdReDispense, "", "usable_stk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                        clsOther.addColumn(pgrdReDispense, "Order", "presDtl_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "Dispensable", "presDtl_dispense", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                        clsOther.addColumn(pgrdReDispense, "MinStk", "minstk", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "allergyID", "allergy_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        clsOther.addColumn(pgrdReDispense, "SafeLv", "safestk", 75, 0, False, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                        If psType = 1 Then

                            clsOther.addColumn(pgrdReDispense, "MaxExp", "presDtl_exp_max_unit", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "MaxExpCost", "presDtl_exp_unit_cost", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

                            clsOther.addColumn(pgrdReDispense, "Exp. Amt.", "presDtl_exp_cost", 110, 0, True, True, 0, "####0.0", DataGridViewContentAlignment.MiddleRight, Nothing)

                            clsOther.addColumn(pgrdReDispense, "Unit", "herb_pres_unit_tc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "Unit", "herb_pres_unit_sc", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                            clsOther.addColumn(pgrdReDispense, "Unit", "herb_pres_unit_en", 0, 0, False, True, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                        End If

                End Select

            End If

            'Color for presDtl_brand_xx and presDtl_unit_xx
            For i As Integer = 0 To pgrdReDispense.ColumnCount - 1
                ' Walks every column in the grid, including any that were there before this call,
                ' and matches on DataPropertyName, so the colour follows the bound field whatever
                ' the header text is.
                With pgrdReDispense
                    Select Case .Columns(i).DataPropertyName
                        ' These are the fields the user can edit or pick from a list. Only their
                        ' selection text colour changes.
                        Case "presDtl_brand_tc", "presDtl_brand_sc", "presDtl_brand_en", "presDtl_unit_tc", "presDtl_unit_sc", "presDtl_unit_en", "presDtl_raw_qty", "presDtl_qty", "presDtl_remark"
                            .Columns(i).DefaultCellStyle.SelectionForeColor = cSelectForeColor
                    End Select

                End With
            Next

        Catch ex As Exception
            ' Errors are logged and not rethrown, so the caller gets a partly built grid with no
            ' signal of the failure.
            clsErrorLog.errLog(ex, "")
        End Try

    End Sub

    '***************************************************
    ' To check is any pres info exist
    '***************************************************

    Public Function isExistPatPresInfo(ByVal psPatID As String) As Boolean

        Try

            ' A failed query is thrown on to the caller, so it does not read as having no
            ' prescription info.
            Dim dv As DataView = New DLL_Connection.clsDB(clsSQL.redispense_readPatConsultInfo(psPatID)).DataView

            ' Any row returned by the consultation query counts as existing prescription info.
            If dv.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    '***************************************************
    'GET PRES INFO
    '***************************************************

    Public Function readPresInfo(ByVal psPatID As String, ByVal psConsultID As String) As DataView

        Try

            ' A failed query returns Nothing rather than an empty view, so callers must test for
            ' Nothing before using the result.
            Return New DLL_Connection.clsDB(clsSQL.redispense_searchPresInfo(psPatID, psConsultID)).DataView

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    '***************************************************
    'GET PRES DETAIL
    '***************************************************

    Public Function readPresDetail(ByVal pdvPresList As DataView) As DataView

        Try

            ' The whole prescription list view is passed to clsSQL to build the detail query. As
            ' in readPresInfo, failure yields Nothing.
            Return New DLL_Connection.clsDB(clsSQL.redispense_searchPresDetail(pdvPresList)).DataView

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the prefix of each row's pres_id to the new consultation ID and keeps the part
    ''' after the first "-".
    ''' </summary>
    Public Sub replacePresAndConsultID(ByVal psConsultID As String, ByRef pdv As DataView)

        Try

            For i As Integer = 0 To pdv.Count - 1
                ' Example: pres_id "C001-P03" with psConsultID "C010" becomes "C010-P03". With
                ' "A-B-C" only "B" is kept. A pres_id with no "-" makes index 1 fail; the empty
                ' Catch then stops the loop silently, so that row and all later rows keep their
                ' old IDs.
                pdv(i)("pres_id") = psConsultID & "-" & pdv(i)("pres_id").ToString.Trim.Split("-")(1)
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Looks up an item by Chinese name and long brand name in the caller's view. It fills
    ''' psItemNo, piDispense and psItemUnit from the first match and also returns psItemNo, so ""
    ''' means no match or an error.
    ''' </summary>
    Public Function chkBrand(ByVal pdvItemList As DataView, ByVal psItemName As String, ByVal psBrand As String, ByRef psItemNo As String, ByRef piDispense As Boolean, ByRef psItemUnit As String) As String

        Try
            ' The values are pasted into the filter inside single quotes. A name or brand
            ' containing a quote gives an invalid expression, which goes to the Catch and returns
            ' "".
            pdvItemList.RowFilter = "herb_chi_name = '" & psItemName & "' and herb_brand_long = '" & psBrand & "'"

            If pdvItemList.Count > 0 Then
                psItemNo = pdvItemList(0).Item("herb_id")
                ' herb_type is converted to Boolean, so any non-zero value gives True.
                piDispense = pdvItemList(0).Item("herb_type")
                'Use new column for unit
                psItemUnit = pdvItemList(0).Item("herb_pres_unit")
                ' The filter is cleared in both branches and on an error, so the shared view goes
                ' back to the caller unfiltered.
                pdvItemList.RowFilter = ""
            Else
                ' On no match, psItemUnit is not assigned and keeps whatever value the caller
                ' passed in.
                psItemNo = ""
                piDispense = False
                pdvItemList.RowFilter = ""
            End If

            ' With several matching rows, only the first in the view's current sort order is used.
            Return psItemNo

        Catch ex As Exception
            pdvItemList.RowFilter = ""
            ' Clearing the filter here as well means a failed lookup never leaves the caller's
            ' view filtered.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' No Try here, so query errors reach the caller, unlike readPresInfo and readPresDetail above.
    ''' </summary>
    Public Function RefreshFunction() As DataView

        Return New DLL_Connection.clsDB(clsSQL.redispense_getFunctionInfo).DataView

    End Function

    ''' <summary>
    ''' Returns the brand names for a dropdown list. A "農本方" row is inserted first into the table
    ''' behind the query result before the names are read.
    ''' </summary>
    Public Function RefresColumnBrand() As String()

        Dim dvItemBrand As DataView
        Dim sBrand As String()
        Dim drRow As DataRow

        'Get Item Brand
        Dim dbItemBrand As New DLL_Connection.clsDB(clsSQL.redispense_getItemBrand)
        dvItemBrand = dbItemBrand.DataView
        Dim dtItemBrand As DataTable = dbItemBrand.DataSet.Tables(0)
        'Normal Herb
        drRow = dtItemBrand.NewRow()
        ' The row is inserted at position 0 of the DataSet table, not appended.
        drRow("herb_brand") = "農本方"
        dtItemBrand.Rows.InsertAt(drRow, 0)
        ' Setting the local to Nothing only drops the reference; the inserted row stays in the
        ' table.
        dtItemBrand = Nothing


        'Refresh Brand and Unit DropDownList
        ReDim sBrand(dvItemBrand.Count - 1)

        ' If the query returns no rows, the ReDim above gives a zero-length array and the loop
        ' does not run.
        For i As Integer = 0 To dvItemBrand.Count - 1
            sBrand(i) = dvItemBrand(i)("herb_brand")
        Next

        Return sBrand

    End Function


    ''' <summary>
    ''' Fills psUnit and returns the same array, so callers can use either one. Three fixed units
    ''' are inserted ahead of the queried units.
    ''' </summary>
    Public Function RefreshColumnUnit(ByRef psUnit() As String) As String()

        Dim dvItemUnit As DataView
        Dim drRow As DataRow

        'Get Item Unit
        Dim dbItemUnit As New DLL_Connection.clsDB(clsSQL.redispense_GetItemUnit)
        dvItemUnit = dbItemUnit.DataView
        Dim sUnit() As String
        Dim dtItemUnit As DataTable = dbItemUnit.DataSet.Tables(0)
        ' Each fixed row is inserted at position 0, so the last one inserted comes first. The
        ' order becomes "克(濃)", "克", "錢", then the query's own rows.
        drRow = dtItemUnit.NewRow()
        drRow("herb_pres_unit") = "錢"
        dtItemUnit.Rows.InsertAt(drRow, 0)

        drRow = dtItemUnit.NewRow()
        drRow("herb_pres_unit") = "克"
        dtItemUnit.Rows.InsertAt(drRow, 0)

        drRow = dtItemUnit.NewRow()
        drRow("herb_pres_unit") = "克(濃)"
        dtItemUnit.Rows.InsertAt(drRow, 0)

        dtItemUnit = Nothing

        ' Sizing the array from the view count means a view with no rows gives an empty array.
        ReDim sUnit(dvItemUnit.Count - 1)

        For i As Integer = 0 To dvItemUnit.Count - 1
            sUnit(i) = dvItemUnit(i)("herb_pres_unit")
        Next

        psUnit = sUnit
        Return psUnit

    End Function

    ''' <summary>
    ''' Runs the same brand query as RefresColumnBrand but returns the view itself, without the
    ''' extra row.
    ''' </summary>
    Public Function RefreshItemBrand() As DataView

        'Get Item Brand
        Dim dbItemBrand As New DLL_Connection.clsDB(clsSQL.redispense_getItemBrand)
        RefreshItemBrand = dbItemBrand.DataView

    End Function

    ''' <summary>
    ''' The order, sequence and staff number are passed straight to clsSQL to build the item-detail
    ''' query.
    ''' </summary>
    Public Function RefreshItemList(ByVal iOrder As Integer, ByVal iSequence As Integer, ByVal sStaffNo As String) As DataView

        'Refresh Item List
        RefreshItemList = New DLL_Connection.clsDB(clsSQL.redispense_refreshItemDetail(iOrder, iSequence, sStaffNo)).DataView

    End Function

    ''' <summary>
    ''' Same brand query as RefresColumnBrand, but without the inserted "農本方" entry.
    ''' </summary>
    Public Function GetColumBrand() As String()
        'Get Item Brand
        Dim dbItemBrand As New DLL_Connection.clsDB(clsSQL.redispense_getItemBrand)
        Dim dvItemBrand As DataView = dbItemBrand.DataView
        Dim sBrand(dvItemBrand.Count - 1) As String

        For i As Integer = 0 To dvItemBrand.Count - 1
            sBrand(i) = dvItemBrand(i)("herb_brand")
        Next

        Return sBrand
    End Function

    ''' <summary>
    ''' Unlike readPresInfo, this has no Try, so query errors reach the caller.
    ''' </summary>
    Public Function RefreshPresList(ByVal sConsultNo As String) As DataView

        'Get Item Pres List
        RefreshPresList = New DLL_Connection.clsDB(clsSQL.redispense_GetPresList(sConsultNo)).DataView

    End Function

    Public Function RefreshPresDetail(ByVal sConsultNo As String) As DataView

        'Get Item Pres Detail
        RefreshPresDetail = New DLL_Connection.clsDB(clsSQL.redispense_GetPresDtl(sConsultNo)).DataView
    End Function

    ''' <summary>
    ''' Loads the patient's redispense list and detail into the shared fields. This must run before
    ''' ValidateReDispContent, which filters dvGetReDispList.
    ''' </summary>
    Public Sub GetPreviewReDisp(ByVal psPatID As String)

        'Get Redispense Total Times and Redispense
        dvGetReDispList = New DLL_Connection.clsDB(clsSQL.redispense_getRedispList(psPatID)).DataView
        ' dvGetReDispDtl is filled here but is not read by any other method in this class.
        dvGetReDispDtl = New DLL_Connection.clsDB(clsSQL.redispense_getRedispDtl(psPatID)).DataView

    End Sub


    ''' <summary>
    ''' Sets the English name suffix that ValidateReDispContent appends when msLang is "en".
    ''' </summary>
    Public Property ItemEngName As String

        Get

            Return msItemEngName
        End Get

        Set(value As String)
            msItemEngName = value
        End Set
    End Property

    ''' <summary>
    ''' Checks that each requested dispense count still fits within the prescription's redispense
    ''' allowance. When pdbSave is given, it also writes the new used count for each row that
    ''' passes. With dtRedispensetable, each row supplies apply_pres_id and
    ''' new_pres_redispense_times. Without it, each prescription in pdvPresList is matched by
    ''' position and its pres_day is used as the count. The method shows a message and returns False
    ''' at the first over-limit row, and returns False on any error.
    ''' </summary>
    Public Function ValidateReDispContent(ByVal pdvPresDetail As DataView, ByVal pdvPresList As DataView, ByVal psPatID As String, ByVal psAppliedPresID As String, ByVal dtRedispensetable As DataTable, Optional ByVal pdbSave As DLL_Connection.clsDB = Nothing) As Boolean

        Try

            Dim dvSaveTime As DataView, dvPres As DataView

            ' Works on copies, so nothing here changes the caller's views.
            dvPres = New DataView(pdvPresList.Table.Copy)
            dvSaveTime = New DataView(pdvPresDetail.Table.Copy)

            'Handle English
            Dim dt As DataTable

            ' Builds the name column from the language, e.g. "presDtl_name_tc", or
            ' "presDtl_name_en_lt" for English with ItemEngName "lt". If the detail table has no
            ' column of that name, ToTable throws, and the method logs the error and returns
            ' False.
            dt = dvSaveTime.ToTable(True, "presDtl_name_" & IIf(msLang.Equals("en"), msLang & "_" & msItemEngName, msLang)).Copy

            ' A given table of requested counts takes priority. pdvPresList is then used only for
            ' the copy made above.
            If Not dtRedispensetable Is Nothing Then
                For Each row As DataRow In dtRedispensetable.Rows
                    Dim tbReDispList As DataTable = dvGetReDispList.Table.Clone
                    ' A row qualifies only if redispense is on (pres_redispense = 1), the count is
                    ' below the total or not yet set, and the expiry is empty or today or later.
                    ' Today is written as yyyy/MM/dd, and because the test is >=, a row that
                    ' expires today still qualifies.
                    Dim strReDispFilter As String = "pres_id = '" & row("apply_pres_id") & "' " _
                                & " AND pres_redispense = 1 AND " _
                                & " (pres_redispense_times < pres_redispense_total_times or pres_redispense_times is null )" _
                                & " and (pres_redispense_expiry_date is null or pres_redispense_expiry_date >= '" & Date.Now.ToString("yyyy/MM/dd") & "')"


                    ' A pres_id with no qualifying row (redispense off, already used up, or
                    ' expired) is skipped without a message. It still counts as valid when the
                    ' method returns True at the end.
                    Dim drAryMatched() As DataRow = dvGetReDispList.Table.Select(strReDispFilter)

                    If drAryMatched.Length > 0 Then

                        For currow As Integer = 0 To drAryMatched.Length - 1

                            ' Rows whose total is blank are not checked and not imported, so no
                            ' update is written for them.
                            If dvGetReDispList.Count > 0 AndAlso dvGetReDispList.Table.Select(strReDispFilter).ToString.Trim <> "" AndAlso dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_total_times").ToString.Trim <> "" Then
                                ' A blank used count is treated as 0. IIf evaluates both
                                ' arguments, but only the chosen one is converted to Integer.
                                Dim iUsedTimes As Integer = IIf(dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_times").ToString.Trim = "", 0, dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_times"))
                                ' Example: used 2, requested 3, total 4 gives 5 > 4, so the
                                ' request is rejected. Used 1, requested 3, total 4 gives 4, which
                                ' is not greater than 4, so the row passes and is imported.
                                If iUsedTimes + row.Item("new_pres_redispense_times") > IIf(dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_total_times").ToString.Trim = "", 0, dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_total_times")) Then
                                    'Dispense total times exceeded Re-Dispense limit
                                    Select Case msLang
                                        Case "tc"
                                            MsgBox("調配劑數大於可重配劑數", MsgBoxStyle.Exclamation, "提示")
                                        Case "sc"
                                            MsgBox("调配剂数大於可重配剂数", MsgBoxStyle.Exclamation, "提示")
                                        Case "en"
                                            MsgBox("Dispense total times exceeded Re-Dispense limit", MsgBoxStyle.Exclamation, "Information")
                                        Case Else
                                            MsgBox("調配劑數大於可重配劑數", MsgBoxStyle.Exclamation, "提示")
                                    End Select
                                    ' Returns at the first over-limit row. Updates already sent
                                    ' through pdbSave for earlier rows are not undone here.
                                    Return False
                                Else
                                    ' Only rows that pass the limit check are copied into
                                    ' tbReDispList, the per-request table the update below reads
                                    ' from.
                                    tbReDispList.ImportRow(dvGetReDispList.Table.Select(strReDispFilter)(currow))
                                End If
                            End If

                            If tbReDispList.Rows.Count > 0 Then

                                ' With no pdbSave, the method only checks the counts and writes
                                ' nothing.
                                If Not pdbSave Is Nothing Then
                                    Dim iUsedTimes As Integer = IIf(tbReDispList.Select(strReDispFilter)(currow).Item("pres_redispense_times").ToString.Trim = "", 0, tbReDispList.Select(strReDispFilter)(currow).Item("pres_redispense_times"))
                                    iUsedTimes = iUsedTimes + row.Item("new_pres_redispense_times")
                                    ' Writes used + requested as the new used count, e.g. 2 + 1
                                    ' gives 3. A failed write returns False immediately.
                                    If pdbSave.bExNonQuery(clsSQL.redispense_updateRedispList(tbReDispList.Select(strReDispFilter)(currow).Item("pres_id").ToString.Trim, iUsedTimes), True, "", "tcma") = False Then
                                        Return False
                                    End If

                                End If

                            End If

                        Next

                    End If

                Next
            Else


                ' Each prescription is matched by its position in pdvPresList, not by a column
                ' value, so that view's row order must follow the P01, P02, ... numbering.
                For i As Integer = 0 To dvPres.Count - 1

                    Dim tbReDispList As DataTable = dvGetReDispList.Table.Clone
                    ' The suffix is the 1-based position padded to two digits: with
                    ' psAppliedPresID "C123", the row at index 0 matches "C123-P01" and index 9
                    ' matches "C123-P10". PadLeft never shortens, so index 99 gives "P100".
                    Dim strReDispFilter As String = "pres_id like '" & psAppliedPresID & "-P" & (i + 1).ToString.PadLeft(2, "0") & "' " _
                                & " AND pres_redispense = 1 AND " _
                                & " (pres_redispense_times < pres_redispense_total_times or pres_redispense_times is null )" _
                                & " and (pres_redispense_expiry_date is null or pres_redispense_expiry_date >= '" & Date.Now.ToString("yyyy/MM/dd") & "')"


                    Dim drAryMatched() As DataRow = dvGetReDispList.Table.Select(strReDispFilter)

                    If drAryMatched.Length > 0 Then

                        For currow As Integer = 0 To drAryMatched.Length - 1

                            If dvGetReDispList.Count > 0 AndAlso dvGetReDispList.Table.Select(strReDispFilter).ToString.Trim <> "" AndAlso dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_total_times").ToString.Trim <> "" Then
                                Dim iUsedTimes As Integer = IIf(dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_times").ToString.Trim = "", 0, dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_times"))
                                ' Here the requested count is the prescription's pres_day.
                                ' Example: used 0, pres_day 7, total 5 gives 7 > 5, so the check
                                ' fails.
                                If iUsedTimes + dvPres(i).Item("pres_day") > IIf(dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_total_times").ToString.Trim = "", 0, dvGetReDispList.Table.Select(strReDispFilter)(currow).Item("pres_redispense_total_times")) Then
                                    'Dispense total times exceeded Re-Dispense limit
                                    Select Case msLang
                                        Case "tc"
                                            MsgBox("調配劑數大於可重配劑數", MsgBoxStyle.Exclamation, "提示")
                                        Case "sc"
                                            MsgBox("调配剂数大於可重配剂数", MsgBoxStyle.Exclamation, "提示")
                                        Case "en"
                                            MsgBox("Dispense total times exceeded Re-Dispense limit", MsgBoxStyle.Exclamation, "Information")
                                        Case Else
                                            MsgBox("調配劑數大於可重配劑數", MsgBoxStyle.Exclamation, "提示")
                                    End Select
                                    Return False
                                Else
                                    tbReDispList.ImportRow(dvGetReDispList.Table.Select(strReDispFilter)(currow))
                                End If
                            End If

                            If tbReDispList.Rows.Count > 0 Then

                                If Not pdbSave Is Nothing Then
                                    Dim iUsedTimes As Integer = IIf(tbReDispList.Select(strReDispFilter)(currow).Item("pres_redispense_times").ToString.Trim = "", 0, tbReDispList.Select(strReDispFilter)(currow).Item("pres_redispense_times"))
                                    ' The saved count adds pres_day to the previous used count,
                                    ' mirroring the table-driven branch above.
                                    iUsedTimes = iUsedTimes + dvPres(i).Item("pres_day")
                                    If pdbSave.bExNonQuery(clsSQL.redispense_updateRedispList(tbReDispList.Select(strReDispFilter)(currow).Item("pres_id").ToString.Trim, iUsedTimes), True, "", "tcma") = False Then
                                        Return False
                                    End If

                                End If

                            End If

                        Next

                    End If

                Next
            End If

            ' Reached when every request fit its allowance or matched no qualifying row.
            Return True
        Catch ex As Exception
            ' After logging, control reaches End Function without a Return, so the method returns
            ' False.
            clsErrorLog.errLog(ex, "")

        End Try

    End Function

    ''' <summary>
    ''' Reads the next reg_id and, while it already exists in registration, advances the counter and
    ''' reads again.
    ''' </summary>
    Public Function generateRegID() As String

        Dim dbID As New DLL_Connection.clsDB
        Dim sID As String = ""
        'Prevent endless loop
        Dim iCount As Integer = 0

        Try

            sID = dbID.sGetPrimaryKey("reg_id", "")

            ' And, not AndAlso, is used, so the existence query runs even on the pass where iCount
            ' has reached 50.
            Do While dbID.bHasPrimaryKey("registration", "reg_id", sID) And iCount < 50

                dbID.bIncreasePrimaryKey("reg_id", "")

                sID = dbID.sGetPrimaryKey("reg_id", "")

                iCount += 1

            Loop

            ' After 50 advances, the last ID is returned even if it still exists, so a returned
            ' value is not proof the key is unused.
            Return sID

        Catch ex As Exception
            ' Any error gives "", which callers must treat as no ID.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same advance-until-unused loop as generateRegID, applied to consult_id in consultation, with
    ''' the same 50-step cap.
    ''' </summary>
    Public Function generateConsultID() As String

        Dim dbID As New DLL_Connection.clsDB
        Dim sID As String = ""
        'Prevent endless loop
        Dim iCount As Integer = 0

        Try

            sID = dbID.sGetPrimaryKey("consult_id", "")

            Do While dbID.bHasPrimaryKey("consultation", "consult_id", sID) And iCount < 50

                dbID.bIncreasePrimaryKey("consult_id", "")

                sID = dbID.sGetPrimaryKey("consult_id", "")

                iCount += 1

            Loop

            Return sID

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same loop for pay_id in payment. An error returns "" and the cap returns the last ID read.
    ''' </summary>
    Public Function generatePaymentID() As String

        Dim dbID As New DLL_Connection.clsDB
        Dim sID As String = ""
        'Prevent endless loop
        Dim iCount As Integer = 0

        Try

            sID = dbID.sGetPrimaryKey("pay_id", "")

            Do While dbID.bHasPrimaryKey("payment", "pay_id", sID) And iCount < 50

                dbID.bIncreasePrimaryKey("pay_id", "")

                sID = dbID.sGetPrimaryKey("pay_id", "")

                iCount += 1

            Loop

            Return sID

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Inserts the registration row through the caller's clsDB, so it goes through the same object
    ''' as the caller's other writes.
    ''' </summary>
    Public Function saveReg(ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffID As String, ByVal psStaffName As String, ByVal psStaffNameSC As String, ByVal psStaffNameEN As String, ByVal psCreateBy As String, ByVal pdtCreateDt As Date, ByRef dbSave As DLL_Connection.clsDB) As Boolean

        Try

            ' The result of bExNonQuery is passed back unchanged: True only when it reports
            ' success.
            If dbSave.bExNonQuery(clsSQL.redispense_saveReg(psPatNo, psRegNo, psStaffID, psStaffName, psStaffNameSC, psStaffNameEN, psCreateBy, pdtCreateDt), True, "", "tcma") Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

        End Try

        ' An exception is swallowed by the empty Catch and ends here as False, the same result as
        ' a failed write.
        Return False

    End Function

    '*************************************************
    'Real Time CMP
    '*************************************************

    Public Property CMP As DataTable

        Get

            ' Returns the table loaded when the instance was constructed. Assigning to this
            ' property does nothing, because the setter is empty.
            Return dbCMP.DataTable

        End Get

        Set(ByVal value As DataTable)

        End Set

    End Property

    '*************************************************
    'Real Time CMP
    '*************************************************

    Public Sub refreshCMP(ByVal pcmbCMP As ComboBox)

        ' Binds the combo box to the CMP table, after putting an empty row first so that the list
        ' starts with a blank choice.
        Try

            'To clean CMP combo box
            Dim drRow As DataRow = dbCMP.DataTable.NewRow
            ' Blank code and blank name make the first entry empty. The name column follows
            ' msLang, e.g. "staff_name_tc".
            drRow("staff_cmp_code") = ""
            drRow("staff_name_" & msLang) = ""
            ' The blank row is added to the shared table each time this runs. Calling it twice
            ' puts two blank rows at the top, and the CMP property shows them too.
            dbCMP.DataTable.Rows.InsertAt(drRow, 0)

            'To insert CMP information
            pcmbCMP.DataSource = dbCMP.DataTable.DefaultView
            ' Selecting the blank entry gives a SelectedValue of "".
            pcmbCMP.ValueMember = "staff_cmp_code"
            ' The displayed name column has to exist for the current msLang, or the error is
            ' logged and the combo box is left partly set up.
            pcmbCMP.DisplayMember = "staff_name_" & msLang

        Catch ex As Exception
            clsErrorLog.errLog(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Adds up total_cost over every row of the table. An empty table gives 0. There is no Try, so
    ''' errors reach the caller.
    ''' </summary>
    Public Function CalTotalCost(ByVal dtPresDtl As DataTable) As Double
        Dim totalcost As Double = 0
        For Each drPresDtlRow As DataRow In dtPresDtl.Rows
            ' Each value is converted to Double as it is added. For example, rows of 12.5 and 7.5
            ' give 20.
            totalcost += drPresDtlRow.Item("total_cost")
        Next
        Return totalcost
    End Function

End Class
