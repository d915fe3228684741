''' <summary>
''' Checks the primary_key counters behind clsReDispense's ID generators, and that a failed clsDB
''' statement answers False and reaches the error log, on sample data restored before each test.
''' </summary>
Public Class ConnectionTests
    Inherits SampleDataTest

    <Fact>
    Public Sub IssuesNextFreeIDsSkippingTakenOnes()
        For Each sKey As String In {"reg_id", "consult_id", "pay_id"}
            ' All three counters start at 900001, but R900001, P900001 and P900002 are taken, so
            ' the expected IDs skip to R900002 and P900003 while C900001 is free.
            Execute("UPDATE primary_key SET pk_value = @p1 WHERE pk_name = @p0", sKey, 900001)
        Next
        Execute("DELETE FROM registration WHERE reg_id LIKE @p0", "R9000%")
        Execute("DELETE FROM consultation WHERE consult_id LIKE @p0", "C9000%")
        Execute("DELETE FROM payment WHERE pay_id LIKE @p0", "P9000%")
        Execute("INSERT INTO registration (reg_id) VALUES (@p0)", "R900001")
        Execute("INSERT INTO payment (pay_id) VALUES (@p0), (@p1)", "P900001", "P900002")

        Dim rd As New clsReDispense("tc", 0)
        Assert.Equal("R900002", rd.generateRegID())
        Assert.Equal("C900001", rd.generateConsultID())
        Assert.Equal("P900003", rd.generatePaymentID())
        ' Afterwards each counter reads the ID just issued.
        Assert.Equal("R900002", New clsDB().sGetPrimaryKey("reg_id", ""))
        Assert.Equal("C900001", New clsDB().sGetPrimaryKey("consult_id", ""))
    End Sub

    <Fact>
    Public Sub FailedWriteAnswersFalseAndIsLogged()
        Dim sMarker As String = "no_such_table_" & Guid.NewGuid.ToString("N")
        Assert.False(New clsDB().bExNonQuery("DELETE FROM " & sMarker, True, "", "tcma"))
        Assert.Contains(sMarker, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DLL_Error_Log.txt")))
    End Sub

End Class
