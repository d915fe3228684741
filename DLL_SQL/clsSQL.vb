''' <summary>
''' The statements that clsReDispense runs on the tables of db/schema.sql. Each value goes in as a
''' parameter through clsDB.sWithParams.
''' </summary>
Public Class clsSQL

    ''' <summary>
    ''' Physicians, the staff with a CMP code. pbAll also lists those no longer active; psClinicID
    ''' "" lists every clinic's, any other value that clinic's only.
    ''' </summary>
    Public Function fetchCMP(ByVal pbAll As Boolean, ByVal psClinicID As String) As String
        ' pbAll binds to @p0, so True makes the OR hold for every row and inactive staff stay; @p1
        ' is read twice, so "" passes every clinic. A blank or NULL CMP code fails the <> '' test
        ' and is left out.
        Return clsDB.sWithParams("SELECT staff_id, staff_cmp_code, staff_name_tc, staff_name_sc, staff_name_en FROM staff WHERE staff_cmp_code <> '' AND (@p0 OR staff_active = 1) AND (@p1 = '' OR staff_clinic_id = @p1) ORDER BY staff_id", pbAll, psClinicID)
    End Function

    Public Function redispense_readPatConsultInfo(ByVal psPatID As String) As String
        ' The inner join gives one row per prescription and drops consultations without one;
        ' newest consultation first.
        Return clsDB.sWithParams("SELECT c.consult_id, c.consult_date, p.pres_id FROM consultation c JOIN pres p ON p.consult_id = c.consult_id WHERE c.pat_id = @p0 ORDER BY c.consult_date DESC, p.pres_id", psPatID)
    End Function

    Public Function redispense_searchPresInfo(ByVal psPatID As String, ByVal psConsultID As String) As String
        ' Also testing c.pat_id means a consultation paired with another patient's ID returns
        ' nothing.
        Return clsDB.sWithParams("SELECT p.* FROM pres p JOIN consultation c ON c.consult_id = p.consult_id WHERE c.pat_id = @p0 AND p.consult_id = @p1 ORDER BY p.pres_id", psPatID, psConsultID)
    End Function

    ''' <summary>
    ''' The details of every prescription whose pres_id is in the list.
    ''' </summary>
    Public Function redispense_searchPresDetail(ByVal pdvPresList As DataView) As String
        Dim oIDs(pdvPresList.Count - 1) As Object
        ' Leading with NULL keeps IN () valid for an empty view, whose array then has length 0; IN
        ' (NULL) matches no row. Two rows give "NULL, @p0, @p1".
        Dim sIDs As String = "NULL"
        For i As Integer = 0 To pdvPresList.Count - 1
            ' The view's indexer sees only rows that pass its RowFilter, so a filtered view
            ' narrows the result.
            oIDs(i) = pdvPresList(i)("pres_id")
            sIDs &= ", @p" & i
        Next
        Return clsDB.sWithParams("SELECT * FROM pres_detail WHERE pres_id IN (" & sIDs & ") ORDER BY pres_id, presDtl_order", oIDs)
    End Function

    Public Function redispense_getFunctionInfo() As String
        ' No values are bound, so a plain string is returned and clsDB finds no parameters for it.
        Return "SELECT * FROM function_info ORDER BY func_id"
    End Function

    Public Function redispense_getItemBrand() As String
        Return "SELECT DISTINCT herb_brand FROM herb ORDER BY herb_brand"
    End Function

    Public Function redispense_GetItemUnit() As String
        Return "SELECT DISTINCT herb_pres_unit FROM herb ORDER BY herb_pres_unit"
    End Function

    ''' <summary>
    ''' Items with the stock of the clinic where staff sStaffNo works. iOrder 1 sorts by Chinese
    ''' name, any other value by herb_id; iSequence 1 sorts descending, any other value ascending.
    ''' </summary>
    Public Function redispense_refreshItemDetail(ByVal iOrder As Integer, ByVal iSequence As Integer, ByVal sStaffNo As String) As String
        ' Only fixed fragments are spliced in: iOrder 1 and iSequence 1 give ORDER BY
        ' h.herb_chi_name DESC, 0 and 0 give h.herb_id ASC. The LEFT JOIN keeps herbs with no
        ' stock row at that clinic, their stock columns NULL; an unknown staff ID makes the
        ' subquery NULL, so no stock row joins.
        Return clsDB.sWithParams("SELECT h.*, s.currentStk_herb_stk, s.usable_stk, s.minstk, s.safestk FROM herb h LEFT JOIN herb_stock s ON s.herb_id = h.herb_id AND s.clinic_id = (SELECT staff_clinic_id FROM staff WHERE staff_id = @p0) ORDER BY " & IIf(iOrder = 1, "h.herb_chi_name", "h.herb_id") & IIf(iSequence = 1, " DESC", " ASC"), sStaffNo)
    End Function

    Public Function redispense_GetPresList(ByVal sConsultNo As String) As String
        Return clsDB.sWithParams("SELECT * FROM pres WHERE consult_id = @p0 ORDER BY pres_id", sConsultNo)
    End Function

    Public Function redispense_GetPresDtl(ByVal sConsultNo As String) As String
        ' Details of the consultation's prescriptions, by prescription and then presDtl_order.
        Return clsDB.sWithParams("SELECT d.* FROM pres_detail d JOIN pres p ON p.pres_id = d.pres_id WHERE p.consult_id = @p0 ORDER BY d.pres_id, d.presDtl_order", sConsultNo)
    End Function

    Public Function redispense_getRedispList(ByVal psPatID As String) As String
        ' Every prescription of the patient across all consultations.
        Return clsDB.sWithParams("SELECT p.* FROM pres p JOIN consultation c ON c.consult_id = p.consult_id WHERE c.pat_id = @p0 ORDER BY p.pres_id", psPatID)
    End Function

    Public Function redispense_getRedispDtl(ByVal psPatID As String) As String
        Return clsDB.sWithParams("SELECT d.* FROM pres_detail d JOIN pres p ON p.pres_id = d.pres_id JOIN consultation c ON c.consult_id = p.consult_id WHERE c.pat_id = @p0 ORDER BY d.pres_id, d.presDtl_order", psPatID)
    End Function

    Public Function redispense_updateRedispList(ByVal psPresID As String, ByVal piTimes As Integer) As String
        ' Binding is by name: the ID is @p0 and the count @p1, whatever their order in the text.
        Return clsDB.sWithParams("UPDATE pres SET pres_redispense_times = @p1 WHERE pres_id = @p0", psPresID, piTimes)
    End Function

    Public Function redispense_saveReg(ByVal psPatNo As String, ByVal psRegNo As String, ByVal psStaffID As String, ByVal psStaffName As String, ByVal psStaffNameSC As String, ByVal psStaffNameEN As String, ByVal psCreateBy As String, ByVal pdtCreateDt As Date) As String
        ' The eight values bind @p0 to @p7 in the listed column order.
        Return clsDB.sWithParams("INSERT INTO registration (pat_id, reg_id, staff_id, staff_name_tc, staff_name_sc, staff_name_en, create_by, create_dt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", psPatNo, psRegNo, psStaffID, psStaffName, psStaffNameSC, psStaffNameEN, psCreateBy, pdtCreateDt)
    End Function

End Class
