Imports Jalnorex.Pap05.Framework.Library

''' <summary>
''' Dacの基底クラス
''' </summary>
Public Class DacBase

    ''' <summary>
    ''' SQLパラメータの集まり(名前で引く)。実行のたびに名前と値をコマンドへ載せ直すので、何度でも使える。
    ''' </summary>
    Public Class ParameterCollection
        Inherits KeyedCollection(Of String, SqlParameter)

        ''' <summary>パラメータを追加する。値は後から設定してもよい。</summary>
        ''' <param name="name">パラメータ名</param>
        ''' <param name="value">値</param>
        Public Overloads Sub Add(ByVal name As String, Optional ByVal value As Object = Nothing)
            ' Adding a name that is already present throws ArgumentException, so each name is
            ' added once. Change its value afterwards through the key, for example
            ' param("@NumberID").Value.
            Add(New SqlParameter(name, value))
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As SqlParameter) As String
            Return item.ParameterName
        End Function

    End Class

    ''' <summary>SELECTを実行し、作成関数が返すデータセットの最初のテーブルに結果を入れて返す。</summary>
    ''' <param name="con">コネクション(閉じていれば取得の間だけ開く)</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="sql">SQL</param>
    ''' <param name="param">パラメータ</param>
    ''' <param name="createDataSet">データセットの作成関数</param>
    ''' <param name="dataVersion">データバージョン</param>
    ''' <returns>データセット</returns>
    Protected Function ExecSelect(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String, _
            ByVal param As ParameterCollection, ByVal createDataSet As Func(Of DataSet), ByVal dataVersion As Integer) As DataSet
        ' Only Tables(0) is filled, so createDataSet must return a set whose first table matches
        ' the SELECT, as the Data classes do with their single table. Columns are matched by name,
        ' and result columns the table lacks are added by the adapter.
        Dim ds As DataSet = createDataSet()
        Try
            ' Fill opens a closed connection and closes it again, which is how the connectionless
            ' overload works without Open; an open connection is left open. trans must be Nothing
            ' or a transaction begun on con.
            Using cmd As SqlCommand = CreateCommand(con, trans, sql, param), adapter As New SqlDataAdapter(cmd)
                adapter.Fill(ds.Tables(0))
            End Using
        Catch exSql As SqlException
            ' Only SqlException is wrapped, including one raised while Fill opens the connection.
            ' Other failures, such as a DataSet with no tables, pass through unchanged.
            Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)
        End Try
        Return ds
    End Function

    ''' <summary>Pap05DB のコネクションでSELECTを実行する。</summary>
    Protected Function ExecSelect(ByVal sql As String, ByVal param As ParameterCollection, _
            ByVal createDataSet As Func(Of DataSet), ByVal dataVersion As Integer) As DataSet
        Using con As SqlConnection = Connection.Create("Pap05DB")
            ' The connection is disposed on return. The DataSet still holds its rows afterwards,
            ' since Fill copied them in.
            Return ExecSelect(con, Nothing, sql, param, createDataSet, dataVersion)
        End Using
    End Function

    ''' <summary>INSERTを実行する。</summary>
    ''' <returns>影響を受けたレコードの行数</returns>
    Protected Function ExecInsert(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String, _
            ByVal param As ParameterCollection, ByVal dataVersion As Integer) As Integer
        Return ExecNonQuery(con, trans, sql, param)
    End Function

    ''' <summary>Pap05DB のコネクションでINSERTを実行する。</summary>
    ''' <returns>影響を受けたレコードの行数</returns>
    Protected Function ExecInsert(ByVal sql As String, ByVal param As ParameterCollection, ByVal dataVersion As Integer) As Integer
        Return ExecNonQuery(sql, param)
    End Function

    ''' <summary>UPDATEを実行する。</summary>
    ''' <returns>影響を受けたレコードの行数</returns>
    Protected Function ExecUpdate(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String, _
            ByVal param As ParameterCollection, ByVal dataVersion As Integer) As Integer
        Return ExecNonQuery(con, trans, sql, param)
    End Function

    ''' <summary>DELETEを実行する。</summary>
    ''' <returns>影響を受けたレコードの行数</returns>
    Protected Function ExecDelete(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String, _
            ByVal param As ParameterCollection, ByVal dataVersion As Integer) As Integer
        Return ExecNonQuery(con, trans, sql, param)
    End Function

    ''' <summary>Pap05DB のコネクションでDELETEを実行する。</summary>
    ''' <returns>影響を受けたレコードの行数</returns>
    Protected Function ExecDelete(ByVal sql As String, ByVal param As ParameterCollection, ByVal dataVersion As Integer) As Integer
        Return ExecNonQuery(sql, param)
    End Function

    ''' <summary>テーブルの列すべてを入れるINSERT文を作る。LastUpdateTime は getdate() にする。</summary>
    ''' <param name="ds">データセット</param>
    ''' <param name="table">テーブル名</param>
    ''' <returns>SQL</returns>
    Protected Function GetInsertSQL(ByVal ds As DataSet, ByVal table As String) As String
        Dim columns As New List(Of String)
        Dim values As New List(Of String)

        ' GetColumnInfos gives "@" plus the column name, and Substring(1) strips the "@" for the
        ' column list. For example, JimushoID and LastUpdateTime give "INSERT INTO T (JimushoID,
        ' LastUpdateTime) VALUES (@JimushoID, getdate())". Every other column then needs a
        ' parameter of that name, or SQL Server reports an undeclared variable.
        For Each name As String In GetColumnInfos(ds, False, table)
            columns.Add(name.Substring(1))
            ' The comparison ignores case, so a column spelt lastUpdateTime also gets getdate().
            values.Add(If(name.ToUpper = "@LASTUPDATETIME", "getdate()", name))
        Next

        Return "INSERT INTO " & table & " (" & String.Join(", ", columns) & ") VALUES (" & String.Join(", ", values) & ")"
    End Function

    ''' <summary>テーブルの列ごとのパラメータ名("@" & 列名)を返す。</summary>
    ''' <param name="ds">データセット</param>
    ''' <param name="flag">フラグ</param>
    ''' <param name="table">テーブル名</param>
    ''' <returns>パラメータ名の一覧</returns>
    Protected Function GetColumnInfos(ByVal ds As DataSet, ByVal flag As Boolean, ByVal table As String) As ArrayList
        Dim colInfos As New ArrayList

        ' One name per column, in DataTable order. A table name the DataSet lacks makes
        ' Tables(table) Nothing, and the loop throws NullReferenceException.
        For Each column As DataColumn In ds.Tables(table).Columns
            colInfos.Add("@" & column.ColumnName)
        Next

        Return colInfos
    End Function

    ''' <summary>テーブルの列すべてを、パラメータごとの一致で取得するSELECT文を作る。</summary>
    ''' <param name="ds">データセット</param>
    ''' <param name="param">パラメータ</param>
    ''' <param name="table">テーブル名</param>
    ''' <returns>SQL</returns>
    Protected Function GetSelectSQL(ByVal ds As DataSet, ByVal param As ParameterCollection, ByVal table As String) As String
        Dim columns As New List(Of String)
        Dim conditions As New List(Of String)

        For Each column As DataColumn In ds.Tables(table).Columns
            columns.Add(column.ColumnName)
        Next
        ' The WHERE conditions come from the parameters, not the columns, and are joined with AND.
        ' Each parameter name without its "@" must be a column. For example, @JimushoID and
        ' @NumberID give "WHERE JimushoID = @JimushoID AND NumberID = @NumberID". The WHERE
        ' keyword is always written, so at least one parameter is needed.
        For Each parameter As SqlParameter In param
            conditions.Add(parameter.ParameterName.Substring(1) & " = " & parameter.ParameterName)
        Next

        Return "SELECT " & String.Join(", ", columns) & " FROM " & table & " WHERE " & String.Join(" AND ", conditions)
    End Function

    Private Function ExecNonQuery(ByVal sql As String, ByVal param As ParameterCollection) As Integer
        Using con As SqlConnection = Connection.Create("Pap05DB")
            Try
                ' Only this path opens the connection itself, and it wraps an open failure the
                ' same way. The Using closes the connection after this one statement, so these
                ' calls cannot share a transaction.
                con.Open()
            Catch exSql As SqlException
                Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)
            End Try
            Return ExecNonQuery(con, Nothing, sql, param)
        End Using
    End Function

    Private Function ExecNonQuery(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String, _
            ByVal param As ParameterCollection) As Integer
        Try
            Using cmd As SqlCommand = CreateCommand(con, trans, sql, param)
                ' The connection must already be open. A closed one raises
                ' InvalidOperationException, which is not wrapped. With SET NOCOUNT ON the count
                ' is -1.
                Return cmd.ExecuteNonQuery()
            End Using
        Catch exSql As SqlException
            Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)
        End Try
    End Function

    Private Function CreateCommand(ByVal con As SqlConnection, ByVal trans As SqlTransaction, ByVal sql As String, _
            ByVal param As ParameterCollection) As SqlCommand
        Dim cmd As SqlCommand = con.CreateCommand()

        ' SqlClient refuses a command on a connection with a pending local transaction unless this
        ' is set to that transaction. Callers holding a transaction must therefore pass it.
        cmd.Transaction = trans
        cmd.CommandText = sql
        For Each parameter As SqlParameter In param
            ' Fresh parameters are built from each stored name and value, so the stored
            ' SqlParameter objects never join a command and the collection can be reused. A value
            ' left as Nothing is sent as not supplied, so NULL needs DBNull.Value.
            cmd.Parameters.AddWithValue(parameter.ParameterName, parameter.Value)
        Next

        Return cmd
    End Function

End Class
