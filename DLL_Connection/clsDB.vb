''' <summary>
''' Runs SQL on the clinic's database. The connection string is the environment variable
''' REDISPENSE_DB, or else the tcma database on this machine's MariaDB (see README).
''' Values reach a statement through sWithParams and are bound as @p0, @p1, ... parameters.
''' </summary>
Public Class clsDB

    Private Shared ReadOnly mParams As New ConditionalWeakTable(Of String, Object())
    Private ReadOnly mErrorLog As New DLL_Error_Log.clsErrorLog
    Private ReadOnly mDataSet As DataSet

    Private Shared ReadOnly Property ConnectionString As String
        Get
            Dim sSetting As String = Environment.GetEnvironmentVariable("REDISPENSE_DB")
            Return IIf(String.IsNullOrEmpty(sSetting), "Server=localhost;Database=tcma;User ID=tcma;Password=tcma;CharacterSet=utf8mb4", sSetting)
        End Get
    End Property

    ''' <summary>
    ''' Returns the statement as a string instance of its own that carries its parameter values,
    ''' @p0 first. The values are found again by that instance, so it must reach clsDB unchanged.
    ''' </summary>
    Public Shared Function sWithParams(ByVal psSQL As String, ByVal ParamArray poValues() As Object) As String
        Dim sSQL As New String(psSQL.ToCharArray)
        mParams.Add(sSQL, poValues)
        Return sSQL
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the query at once; a failure throws to the caller.
    ''' </summary>
    Public Sub New(ByVal psSQL As String)
        mDataSet = New DataSet
        Run(psSQL, "", Function(cmd)
                           Using da As New MySqlDataAdapter(cmd)
                               Return da.Fill(mDataSet)
                           End Using
                       End Function)
    End Sub

    Public ReadOnly Property DataSet As DataSet
        Get
            Return mDataSet
        End Get
    End Property

    Public ReadOnly Property DataTable As DataTable
        Get
            Return mDataSet.Tables(0)
        End Get
    End Property

    Public ReadOnly Property DataView As DataView
        Get
            Return DataTable.DefaultView
        End Get
    End Property

    ''' <summary>
    ''' Runs a statement on psDatabase ("" for the setting's database) and keeps it. A failure
    ''' answers False and, when pbLogError is set, is logged with psRemark.
    ''' </summary>
    Public Function bExNonQuery(ByVal psSQL As String, ByVal pbLogError As Boolean, ByVal psRemark As String, ByVal psDatabase As String) As Boolean
        Try
            Run(psSQL, psDatabase, Function(cmd) cmd.ExecuteNonQuery())
            Return True
        Catch ex As Exception
            If pbLogError Then mErrorLog.errLog(ex, psRemark)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The counter's current ID, its prefix and its number padded to its length; "" for no counter.
    ''' </summary>
    Public Function sGetPrimaryKey(ByVal psKey As String, ByVal psDatabase As String) As String
        Return CStr(Run(sWithParams("SELECT CONCAT(pk_prefix, LPAD(pk_value, pk_length, '0')) FROM primary_key WHERE pk_name = @p0", psKey), psDatabase, Function(cmd) cmd.ExecuteScalar()))
    End Function

    Public Function bIncreasePrimaryKey(ByVal psKey As String, ByVal psDatabase As String) As Boolean
        Return Run(sWithParams("UPDATE primary_key SET pk_value = pk_value + 1 WHERE pk_name = @p0", psKey), psDatabase, Function(cmd) cmd.ExecuteNonQuery()) > 0
    End Function

    Public Function bHasPrimaryKey(ByVal psTable As String, ByVal psColumn As String, ByVal psID As String) As Boolean
        Return Run(sWithParams("SELECT COUNT(*) FROM `" & psTable & "` WHERE `" & psColumn & "` = @p0", psID), "", Function(cmd) cmd.ExecuteScalar()) > 0
    End Function

    Private Shared Function Run(ByVal psSQL As String, ByVal psDatabase As String, ByVal pfnRun As Func(Of MySqlCommand, Object)) As Object
        Using conn As New MySqlConnection(ConnectionString)
            conn.Open()
            If psDatabase <> "" Then conn.ChangeDatabase(psDatabase)
            Using cmd As New MySqlCommand(psSQL, conn)
                Dim oValues() As Object = Nothing
                If mParams.TryGetValue(psSQL, oValues) Then
                    For i As Integer = 0 To oValues.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, oValues(i))
                    Next
                End If
                Return pfnRun(cmd)
            End Using
        End Using
    End Function

End Class
