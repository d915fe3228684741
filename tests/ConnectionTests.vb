Public Class ConnectionTests
    Inherits SampleDataTest

    <Fact>
    Public Sub J7_IssuesNextFreeIDsSkippingTakenOnes()
        Dim db As New clsDB
        For Each sKey As String In {"reg_id", "consult_id", "pay_id"}
            Assert.True(db.bExNonQuery(clsDB.sWithParams("UPDATE primary_key SET pk_value = @p1 WHERE pk_name = @p0", sKey, 900001), True, "", "tcma"))
        Next
        For Each sSQL As String In {"DELETE FROM registration WHERE reg_id LIKE 'R9000%'", "DELETE FROM consultation WHERE consult_id LIKE 'C9000%'", "DELETE FROM payment WHERE pay_id LIKE 'P9000%'",
                                    "INSERT INTO registration (reg_id) VALUES ('R900001')", "INSERT INTO payment (pay_id) VALUES ('P900001'), ('P900002')"}
            Assert.True(db.bExNonQuery(sSQL, True, "", "tcma"))
        Next

        Dim rd As New clsReDispense("tc", 0)
        Assert.Equal("R900002", rd.generateRegID())
        Assert.Equal("C900001", rd.generateConsultID())
        Assert.Equal("P900003", rd.generatePaymentID())
        Assert.Equal("R900002", db.sGetPrimaryKey("reg_id", ""))
        Assert.Equal("C900001", db.sGetPrimaryKey("consult_id", ""))
    End Sub

    <Fact>
    Public Sub FailedWriteAnswersFalseAndIsLogged()
        Dim sMarker As String = "no_such_table_" & Guid.NewGuid.ToString("N")
        Assert.False(New clsDB().bExNonQuery("DELETE FROM " & sMarker, True, "", "tcma"))
        Assert.Contains(sMarker, File.ReadAllText(DLL_Error_Log.clsErrorLog.LogFile))
    End Sub

End Class
