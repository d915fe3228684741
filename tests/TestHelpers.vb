<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts the sample rows of db/sample.sql back before each test; the tests run one at a time.
''' </summary>
Public MustInherit Class SampleDataTest

    Protected Sub New()
        Assert.True(New clsDB().bExNonQuery(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.sql")), True, "", "tcma"))
    End Sub

    Protected Shared Sub Execute(ByVal psSQL As String, ByVal ParamArray poValues() As Object)
        Assert.True(New clsDB().bExNonQuery(clsDB.sWithParams(psSQL, poValues), True, "", "tcma"))
    End Sub

    Protected Shared Function Query(ByVal psSQL As String, ByVal ParamArray poValues() As Object) As DataTable
        Return New clsDB(clsDB.sWithParams(psSQL, poValues)).DataTable
    End Function

    ''' <summary>
    ''' Runs pAction while a timer closes the first message box that it shows, and returns that
    ''' box's caption and text (Mono keeps the text in msgbox_text), or Nothing when none showed.
    ''' </summary>
    Protected Shared Function CloseMessageBox(ByVal pAction As Action) As String
        Dim sSeen As String = Nothing
        Using tmr As New Timer With {.Interval = 100}
            AddHandler tmr.Tick, Sub()
                                     For Each f As Form In Application.OpenForms
                                         sSeen = f.Text & "|" & f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
                                         f.Close()
                                         Exit For
                                     Next
                                 End Sub
            tmr.Start()
            pAction()
        End Using
        Return sSeen
    End Function

End Class
