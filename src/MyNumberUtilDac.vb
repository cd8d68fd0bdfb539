' Maintains an office's number data across five tables and reads or writes selected parts of it,
' relying on DacBase for command execution and SQL generation. Moving or deleting a KomonsakiID's
' data sends one multi-statement batch covering all five tables on the caller's connection and
' transaction. Lookups filter M_CmmNumberBasicInfo or M_CmmNumberInfo by office and KomonsakiID
' and encode or decode the stored number through MyNumber. LogRegist inserts one
' M_CmmNumberLogInfo row per data row. Read methods that take an optional connection open an NMDB
' connection when none is given.
Imports System.Data.SqlClient
Imports System.Text
Imports Jalnorex.Pap05.Framework.Library.Attribute
Imports Jalnorex.Pap05.Framework.Library
Imports Jalnorex.Pap05.Framework.Data

''' <summary>
''' マイナンバーユーティリティDac
''' </summary>
''' <remarks>マイナンバー管理系のユーティリティDac</remarks>
<ClassVersionAttribute("11.1.2")> _
Public Class MyNumberUtilDac
    Inherits DacBase

    ''' <summary>
    ''' マイナンバー管理所属のうち、コピー元の所属のマイナンバーと所属IDを引数の所属IDに更新する
    ''' - M_CmmNumberBasicInfo(マイナンバー基本ファイル)
    ''' - M_CmmNumberInfo(マイナンバーファイル)
    ''' - M_CmmNumberSaibanList(マイナンバー採番リストファイル)
    ''' - M_CmmNumberYoshikiInfo(マイナンバー様式リストファイル)
    ''' - M_CmmNumberExcelPassword(マイナンバーエクセルパスワードファイル)
    ''' </summary>
    ''' <param name="userContext">コネクション情報</param>
    ''' <param name="komonsakiID">更新する所属ID</param>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    Public Sub UpdateMyNumberKomonsakiID(ByVal userContext As UserContextData, ByVal komonsakiID As String, _
        ByVal con As SqlConnection, ByVal trans As SqlTransaction)

        ' The five UPDATEs are concatenated into one batch separated only by spaces, which T-SQL
        ' accepts, so they travel as a single command in the caller's transaction.
        Dim sql As New StringBuilder
        Dim param As New ParameterCollection

        sql.Append("UPDATE M_CmmNumberBasicInfo ")
        sql.Append("SET KomonsakiID = @newKomonsakiID ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @oldKomonsakiID ")

        sql.Append("UPDATE M_CmmNumberInfo ")
        sql.Append("SET KomonsakiID = @newKomonsakiID ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @oldKomonsakiID ")

        ' The counter row read by MyNumberSaibanDac.GetNumber moves with the rest, so numbering
        ' continues from the same current value under the new KomonsakiID.
        sql.Append("UPDATE M_CmmNumberSaibanList ")
        sql.Append("SET KomonsakiID = @newKomonsakiID ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @oldKomonsakiID ")

        sql.Append("UPDATE M_CmmNumberYoshikiInfo ")
        sql.Append("SET KomonsakiID = @newKomonsakiID ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @oldKomonsakiID ")

        sql.Append("UPDATE M_CmmNumberExcelPassword ")
        sql.Append("SET KomonsakiID = @newKomonsakiID ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @oldKomonsakiID ")

        ' 所属IDを更新するレコードの仕様
        param.Add("@JimushoID", userContext.JimushoID)
        ' The new ID comes from the argument and the old one from the user context, so the context
        ' must still hold the source KomonsakiID when this is called.
        param.Add("@newKomonsakiID", komonsakiID)
        param.Add("@oldKomonsakiID", userContext.Komonsaki.KomonsakiID)

        ' データ更新
        ExecUpdate(con, trans, sql.ToString, param, 0)

    End Sub

    ''' <summary>
    ''' マイナンバー管理所属のうち、コピー元の所属のマイナンバーを削除する
    ''' - M_CmmNumberBasicInfo(マイナンバー基本ファイル)
    ''' - M_CmmNumberInfo(マイナンバーファイル)
    ''' - M_CmmNumberSaibanList(マイナンバー採番リストファイル)
    ''' - M_CmmNumberYoshikiInfo(マイナンバー様式リストファイル)
    ''' - M_CmmNumberExcelPassword(マイナンバーエクセルパスワードファイル)
    ''' </summary>
    ''' <param name="userContext">コネクション情報</param>
    ''' <param name="delKomonsakiID">削除する所属ID</param>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    Public Sub DeleteMyNumber(ByVal userContext As UserContextData, ByVal delKomonsakiID As String, _
        ByVal con As SqlConnection, ByVal trans As SqlTransaction)

        Dim sql As New StringBuilder
        Dim param As New ParameterCollection

        ' Deletes from the same five tables, keyed by the argument rather than the user context's
        ' KomonsakiID. The per-year log counter table, which has no KomonsakiID, is untouched.
        sql.Append("DELETE FROM M_CmmNumberBasicInfo ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @delKomonsakiID ")

        sql.Append("DELETE FROM M_CmmNumberInfo ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @delKomonsakiID ")

        sql.Append("DELETE FROM M_CmmNumberSaibanList ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @delKomonsakiID ")

        sql.Append("DELETE FROM M_CmmNumberYoshikiInfo ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @delKomonsakiID ")

        sql.Append("DELETE FROM M_CmmNumberExcelPassword ")
        sql.Append("WHERE JimushoID = @JimushoID ")
        sql.Append("AND KomonsakiID = @delKomonsakiID ")

        ' 削除するレコードの仕様
        param.Add("@JimushoID", userContext.JimushoID)
        param.Add("@delKomonsakiID", delKomonsakiID)

        ' データ削除
        ExecDelete(con, trans, sql.ToString, param, 0)

    End Sub

    ''' <summary>
    '''  マイナンバー基本ファイル(M_CmmNumberBasicInfo)に
    '''  マイナンバーが存在するかを検索し、
    '''  結果を返却する。
    ''' </summary>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="userContext">UserContext</param>
    ''' <param name="komonsakiID">対象所属ID</param>
    ''' <param name="numberID">業務ID</param>
    ''' <param name="number">対象マイナンバー</param>
    ''' <returns>マイナンバーの存在有無</returns>
    ''' <remarks>マイナンバー基本ファイルにマイナンバーが存在するかを返却する。
    ''' 存在していなかった場合はfalse。
    ''' </remarks>
    Public Function IsMyNumberExist(ByVal con As SqlConnection, ByVal trans As SqlTransaction, _
            ByVal userContext As UserContextData, ByVal komonsakiID As String, _
            Optional ByVal numberID As Integer = 0, Optional ByVal number As String = "") As Boolean

        Dim sql As New StringBuilder
        Dim param As New ParameterCollection
        Dim newds As DataSet

        ' SQL作成
        sql.Append("SELECT * FROM M_CmmNumberBasicInfo ")

        sql.Append("WHERE JimushoID = @JimushoID ")
        param.Add("@JimushoID", userContext.JimushoID)

        ' In Visual Basic a Nothing string compares equal to String.Empty, so either one drops
        ' this filter and searches every KomonsakiID of the office.
        If komonsakiID <> String.Empty Then
            sql.Append("AND komonsakiID = @komonsakiID ")
            param.Add("@komonsakiID", komonsakiID)
        End If

        ' A numberID of 0, the default, means no numberID filter.
        If numberID <> 0 Then
            sql.Append("AND numberID = @numberID ")
            param.Add("@numberID", numberID)
        End If

        If number <> String.Empty Then
            Dim encodenumber As String

            ' マイナンバーをエンコードする。
            encodenumber = MyNumber.NumberEncoder(number)

            sql.Append("AND number = @number ")
            param.Add("@number", encodenumber)
        End If

        Dim selectSql As String = sql.ToString

        ' GetTable supplies the empty DataSet that ExecSelect fills, and the result is read from
        ' its first table.
        newds = ExecSelect(con, trans, selectSql, param, AddressOf Me.GetTable, 0)

        ' Without a number, a row counts only if its stored number is non-empty and decodes to a
        ' non-empty string, so rows whose number is blank or decodes to empty give False. With a
        ' number, any matching row gives True.
        If number = String.Empty Then
            ' numberが省略された場合
            If newds.Tables(0).Rows.Count = 0 Then
                Return False
            End If

            ' ループしてnumberを取り出す
            For Each dr As DataRow In newds.Tables(0).Rows
                If NullReplace.NStr(dr("number")) <> String.Empty Then
                    If MyNumber.NumberDecoder(NullReplace.NStr(dr("number"))) <> String.Empty Then
                        Return True
                    End If
                End If
            Next

            Return False
        Else
            ' numberが省略されていない場合
            If newds.Tables(0).Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Factory for ExecSelect that returns one untyped table named Table, which IsMyNumberExist
    ''' reads by index 0.
    ''' </summary>
    Private Function GetTable() As DataSet

        Dim ds As New DataSet

        ds.Tables.Add("Table")

        Return ds

    End Function


    ''' <summary>
    ''' マイナンバーログ情報(M_CmmNumberLogInfo)を登録するSQLを実行する
    ''' </summary>
    ''' <param name="usercontext">ユーザコンテキスト</param>
    ''' <param name="myNumberLogInfo">登録内容</param>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <returns>登録件数</returns>
    Public Function LogRegist(ByVal usercontext As UserContextData, _
                                      ByVal myNumberLogInfo As Data.CmmNumberLogInfoData, _
                                      ByVal con As SqlClient.SqlConnection, _
                                      ByVal trans As SqlClient.SqlTransaction) As Integer

        Dim updParam As New ParameterCollection
        Dim colInfos As ArrayList
        Dim updLogInfoSQL As String
        Dim columnName As String

        ' The insert text and the parameter names both come from the typed dataset for
        ' M_CmmNumberLogInfo. The names carry an @ prefix, which is stripped later to find the
        ' column.
        updLogInfoSQL = GetInsertSQL(myNumberLogInfo, "M_CmmNumberLogInfo")

        'SQL文を作成して、パラメータを追加
        colInfos = GetColumnInfos(myNumberLogInfo, False, "M_CmmNumberLogInfo")
        ' LastUpdateTime is compared upper-cased so any casing matches; that parameter is neither
        ' created nor filled.
        For Each columnName In colInfos
            If columnName.ToUpper = "@LASTUPDATETIME" Then
            Else
                updParam.Add(columnName)
            End If
        Next

        ' Running total of rows inserted; it stays 0 when the dataset has no rows.
        LogRegist = 0

        ' 更新履歴(M_CmmNumberLogInfo)
        For Each myNumberLogInfoDataRow As DataRow In myNumberLogInfo.M_CmmNumberLogInfo.Rows
            ' The same parameter objects are refilled for each row, so each value is overwritten
            ' before every insert.
            For Each columnName In colInfos
                If columnName.ToUpper = "@LASTUPDATETIME" Then
                Else
                    updParam(columnName).Value = myNumberLogInfoDataRow(columnName.Replace("@", ""))
                End If
            Next
            ' One INSERT per row on the caller's connection and transaction; two rows inserting
            ' one row each give a result of 2.
            LogRegist = LogRegist + ExecInsert(con, trans, updLogInfoSQL, updParam, 0)
        Next

        Return LogRegist

    End Function

    ''' <summary>所属IDキーによるマイナンバー情報（M_CmmNumberInfo）結果出力</summary>
    ''' <param name="userContext">USERコンテキスト</param>
    ''' <param name="con">コネクション(default：null)</param>
    ''' <param name="trans">トランザクション(default：null)</param> 
    ''' <returns>DataSet</returns>
    Public Function GetCmmNumberInfo(ByVal userContext As UserContextData, _
                                     Optional ByVal con As SqlConnection = Nothing, _
                                     Optional ByVal trans As SqlTransaction = Nothing) As DataSet
        Dim ds As DataSet

        Dim param As New ParameterCollection

        Dim sql As String
        param.Add("@JimushoID", userContext.JimushoID)
        param.Add("@KomonsakiID", userContext.Komonsaki.KomonsakiID)

        sql = " SELECT JimushoID, KomonsakiID, NumberID, HyojiID, NumberShoriID, DataKubun,"
        sql &= " REPLACE(REPLACE(ISNULL(Name, ''), ' ', ''), '　', '') AS Name,"
        sql &= " REPLACE(REPLACE(ISNULL(Address, ''), ' ', ''), '　', '') AS Address,"
        sql &= " HonninKakunin, Biko, JugyoinNumberID, RowVersion, LastUpdateUserID, LastUpdateTime"
        sql &= " FROM M_CmmNumberInfo WHERE JimushoID=@JimushoID AND KomonsakiID=@KomonsakiID "

        ' With no connection given, an NMDB connection is created here and the transaction
        ' argument is passed through unchanged.
        If con Is Nothing Then
            con = Connection.Create("NMDB")
        End If
        ' The result is filled into the typed CmmNumberInfoData dataset supplied by
        ' GetResultCmmNumberInfoDs.
        ds = ExecSelect(con, trans, sql, param, AddressOf Me.GetResultCmmNumberInfoDs, 0)

        Return ds

    End Function

    Private Function GetResultCmmNumberInfoDs() As DataSet

        Dim ds As DataSet

        ds = New Data.CmmNumberInfoData

        Return ds

    End Function

    ''' <summary>所属IDキーによるマイナンバー基本ファイル（M_CmmNumberBasicInfo）結果出力</summary>
    ''' <param name="userContext">USERコンテキスト</param>
    ''' <param name="con">コネクション(default：null)</param>
    ''' <param name="trans">トランザクション(default：null)</param> 
    ''' <returns>DataSet</returns>
    Public Function GetCmmNumberBasicInfo(ByVal userContext As UserContextData, _
                                     Optional ByVal con As SqlConnection = Nothing, _
                                     Optional ByVal trans As SqlTransaction = Nothing) As DataSet
        Dim ds As DataSet

        Dim param As New ParameterCollection

        Dim sql As String
        param.Add("@JimushoID", userContext.JimushoID)
        param.Add("@KomonsakiID", userContext.Komonsaki.KomonsakiID)

        'SQL作成
        sql = GetSelectSQL(New Data.CmmNumberBasicInfoData, param, "M_CmmNumberBasicInfo")


        If con Is Nothing Then
            con = Connection.Create("NMDB")
        End If
        ds = ExecSelect(con, trans, sql, param, AddressOf Me.GetResultCmmNumberBasicInfoDs, 0)

        Return ds

    End Function

    Private Function GetResultCmmNumberBasicInfoDs() As DataSet

        Dim ds As DataSet

        ds = New Data.CmmNumberBasicInfoData

        Return ds

    End Function

    ''' <summary>マイナンバー基本ファイル（M_CmmNumberBasicInfo）のマイナンバーを復号して返す。ない場合は空文字</summary>
    Public Function GetMyNumber(ByVal jimushoID As String, ByVal komonsakiID As String, ByVal numberID As Integer, Optional ByVal con As SqlConnection = Nothing, Optional ByVal trans As SqlTransaction = Nothing) As String
        Dim param As New ParameterCollection
        param.Add("@JimushoID", jimushoID)
        param.Add("@KomonsakiID", komonsakiID)
        param.Add("@NumberID", numberID)

        If con Is Nothing Then
            con = Connection.Create("NMDB")
        End If
        ' Only the first matching row is used: its Number is decoded and returned at once.
        For Each dr As DataRow In ExecSelect(con, trans, GetSelectSQL(New Data.CmmNumberBasicInfoData, param, "M_CmmNumberBasicInfo"), _
                                             param, AddressOf Me.GetResultCmmNumberBasicInfoDs, 0).Tables(0).Rows
            Return MyNumber.NumberDecoder(NullReplace.NStr(dr("Number")))
        Next

        ' No matching row gives an empty string.
        Return String.Empty
    End Function

End Class
