Imports MySqlConnector

''' <summary>
''' Holds the result of one query in a table with one stable view over it, and runs statements, alone
''' or in a transaction. The server, user and password come from the environment variable
''' TCMA_CONNECTION, a MySqlConnector connection string.
''' </summary>
Public Class clsDB
    Private EL As New DLL_Error_Log.clsErrorLog

    Private mdt As New DataTable
    Private mdv As New DataView(mdt)
    Private mcmd As MySqlCommand

    Private mConn As MySqlConnection
    Private mTrans As MySqlTransaction

    Public Sub New()
    End Sub

    Public Sub New(ByVal pCmd As MySqlCommand)
        mcmd = pCmd
        updateDataSet()
    End Sub

    Public Sub New(ByVal psSQL As String)
        Me.New(New MySqlCommand(psSQL))
    End Sub

    Public ReadOnly Property DataTable() As DataTable
        Get
            Return mdt
        End Get
    End Property

    Public ReadOnly Property DataView() As DataView
        Get
            Return mdv
        End Get
    End Property

    Private Shared Function sConnection(Optional ByVal psDatabase As String = "tcma") As String
        Dim csb As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("TCMA_CONNECTION"), "Server=localhost;User ID=tcma;Password=tcma"))
        csb.Database = psDatabase
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' Runs the query again into the same table, so views and grids bound to it stay. An empty clsDB
    ''' has no query and stays empty.
    ''' </summary>
    Public Sub updateDataSet()
        If mcmd Is Nothing Then Return
        Using conn As New MySqlConnection(sConnection())
            mcmd.Connection = conn
            mdt.Clear()
            Call New MySqlDataAdapter(mcmd).Fill(mdt)
            mcmd.Connection = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' Opens a transaction that the next statements of this clsDB run in, until it is committed or a
    ''' statement fails. pbLogError writes a failure to the error log.
    ''' </summary>
    Public Sub beginTransaction(ByVal pbLogError As Boolean)
        Try
            closeTransaction(True)
            mConn = New MySqlConnection(sConnection())
            mConn.Open()
            mTrans = mConn.BeginTransaction()
        Catch ex As Exception
            If pbLogError Then EL.errLog(ex, "beginTransaction")
            closeTransaction(False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs pCmd on psDatabase, inside the open transaction if there is one. On failure the
    ''' transaction is rolled back, the error logged when pbLogError is set, and False returned.
    ''' piTimeout is the command's time limit in seconds.
    ''' </summary>
    Public Function bExNonQuery(ByVal pCmd As MySqlCommand, ByVal pbLogError As Boolean, Optional ByVal piTimeout As Integer = 30, _
                                Optional ByVal psDatabase As String = "tcma") As Boolean
        Dim bAlone As Boolean = mTrans Is Nothing
        Dim conn As MySqlConnection = mConn
        Try
            If bAlone Then
                conn = New MySqlConnection(sConnection(psDatabase))
                conn.Open()
            ElseIf conn.Database <> psDatabase Then
                conn.ChangeDatabase(psDatabase)
            End If
            pCmd.Connection = conn
            pCmd.Transaction = mTrans
            pCmd.CommandTimeout = piTimeout
            pCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            If pbLogError Then EL.errLog(ex, pCmd.CommandText)
            closeTransaction(True)
            Return False
        Finally
            If bAlone AndAlso conn IsNot Nothing Then conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Commits the open transaction. False when there is none or the commit fails.
    ''' </summary>
    Public Function bCommitTransaction(ByVal pbLogError As Boolean) As Boolean
        Try
            mTrans.Commit()
            Return True
        Catch ex As Exception
            If pbLogError Then EL.errLog(ex, "bCommitTransaction")
            Return False
        Finally
            closeTransaction(True)
        End Try
    End Function

    Private Sub closeTransaction(ByVal pbRollback As Boolean)
        Try
            If pbRollback AndAlso mTrans IsNot Nothing AndAlso mTrans.Connection IsNot Nothing Then mTrans.Rollback()
        Catch
        End Try
        If mConn IsNot Nothing Then mConn.Dispose()
        mConn = Nothing
        mTrans = Nothing
    End Sub

End Class
