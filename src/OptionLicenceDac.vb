' Reads, deletes and inserts an office's option licence rows in M_CmmOptionLicenceInfo through the
' DacBase execution helpers. Both queries fill an untyped DataSet with one table named
' OptionLicence. The write methods use the caller's connection and transaction when a connection
' is given, and otherwise use the helper overloads that take no connection. Delete and insert
' return the affected row count from those helpers.
Imports System.Data.SqlClient
Imports System.Text
Imports Jalnorex.Pap05.Framework.Library.Attribute
Imports Jalnorex.Pap05.Framework.Library
Imports Jalnorex.Pap05.Framework.Data

''' <summary>オプション免許管理クラス</summary>
<ClassVersionAttribute("11.0.0")> _
Public Class OptionLicenceDac
    Inherits DacBase


#Region "オプション免許取得"

    ''' <summary>オプション免許情報の取得を行う。</summary>
    ''' <param name="JimushoID">事務所ID</param>
    ''' <param name="SubSystemID">サブシステムID</param>
    ''' <param name="OptionLicenceID">オプション免許ID</param>
    ''' <returns>オプション免許情報</returns>
    Public Function GetOptionLicence(ByVal JimushoID As String, ByVal SubSystemID As String, ByVal OptionLicenceID As String) As DataSet

        ' Filters by all three keys, so an empty result means no licence row exists for that
        ' office, subsystem and option.
        Dim param As New DacBase.ParameterCollection

        Dim sql As New StringBuilder

        'SQL作成
        sql.Append("SELECT * from M_CmmOptionLicenceInfo ")
        sql.Append("where JimushoID = @JimushoID ")
        sql.Append("AND SubSystemID = @SubSystemID ")
        sql.Append("AND OptionLicenceID = @OptionLicenceID ")

        Dim selectSql As String = sql.ToString

        param.Add("@JimushoID", JimushoID)
        param.Add("@SubSystemID", SubSystemID)
        param.Add("@OptionLicenceID", OptionLicenceID)
        ' This ExecSelect overload takes no connection, so the read runs outside any caller
        ' transaction.
        Return ExecSelect(selectSql, param, AddressOf Me.GetMyDataSet, 0)

    End Function

    Public Function GetOptionLicenceAll(ByVal JimushoID As String) As DataSet

        Dim param As New DacBase.ParameterCollection

        Dim sql As New StringBuilder

        'SQL作成
        sql.Append("SELECT * from M_CmmOptionLicenceInfo ")
        sql.Append("where JimushoID = @JimushoID ")
        ' Rows come back ordered by SortNumber across all subsystems of the office.
        sql.Append("ORDER BY SortNumber ")

        Dim selectSql As String = sql.ToString

        param.Add("@JimushoID", JimushoID)
        Return ExecSelect(selectSql, param, AddressOf Me.GetMyDataSet, 0)

    End Function

    ''' <summary>
    ''' Factory for ExecSelect; both queries land in the table OptionLicence, which is also
    ''' reachable as Tables(0).
    ''' </summary>
    Private Function GetMyDataSet() As DataSet

        GetMyDataSet = New DataSet
        GetMyDataSet.Tables.Add("OptionLicence")

    End Function
#End Region

#Region "オプション免許の削除"
    ''' <summary>オプション免許の削除を行う。</summary>
    ''' <param name="jimushoID">事務所ID</param>
    ''' <param name="LicenceType">免許区分</param>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <param name="dataVersion">データバージョン</param>
    ''' <returns>影響を受けたレコードの行数</returns>
    Public Function DeleteOptionLicence(ByVal jimushoID As String, ByVal LicenceType As String, Optional ByVal con As SqlConnection = Nothing, Optional ByVal trans As SqlTransaction = Nothing, Optional ByVal dataVersion As Integer = 0) As Integer

        Dim sql As New StringBuilder
        Dim param As DacBase.ParameterCollection

        'SQL作成
        sql.Append("DELETE FROM M_CmmOptionLicenceInfo ")
        ' Removes every licence of the given LicenceType for the office, whatever its subsystem or
        ' option ID.
        sql.Append("WHERE  JimushoID=@JimushoID ")
        sql.Append("AND    LicenceType=@LicenceType ")

        param = New DacBase.ParameterCollection
        param.Add("@JimushoID", jimushoID)
        param.Add("@LicenceType", LicenceType)

        ' When con is Nothing, trans is ignored and the connection-less overload is used;
        ' dataVersion is passed through unchanged to either overload.
        If con Is Nothing Then
            Return ExecDelete(sql.ToString, param, dataVersion)
        Else
            Return ExecDelete(con, trans, sql.ToString, param, dataVersion)
        End If
    End Function

#End Region

    Public Function InsertOptionLicence(ByVal jimushoID As String, ByVal userID As String, _
                                        ByVal SubSystemID As String, ByVal OptionLicenceID As String, _
                                        ByVal SubSystemName As String, ByVal SubSystemSortNumber As Integer, _
                                        ByVal OptionLicenceName As String, ByVal IsVersionInfoDisplay As Boolean, _
                                        ByVal IsOptionLiscenceInfoDisplay As Boolean, ByVal SortNumber As Integer, _
                                        ByVal FromKigen As Date, ByVal ToKigen As Date, ByVal LicenceType As String, _
                                        Optional ByVal con As SqlConnection = Nothing, _
                                        Optional ByVal trans As SqlTransaction = Nothing, _
                                        Optional ByVal dataVersion As Integer = 0) As Integer


        Dim sql As New StringBuilder
        Dim param As DacBase.ParameterCollection


        'SQL文作成
        sql.Append("INSERT INTO M_CmmOptionLicenceInfo ( ")
        sql.Append("  JimushoID, ")
        sql.Append("  SubSystemID, ")
        sql.Append("  OptionLicenceID, ")
        sql.Append("  SubSystemName, ")
        sql.Append("  SubSystemSortNumber, ")
        sql.Append("  OptionLicenceName, ")
        sql.Append("  IsVersionInfoDisplay, ")
        sql.Append("  IsOptionLiscenceInfoDisplay, ")
        sql.Append("  SortNumber, ")
        sql.Append("  FromKigen, ")
        sql.Append("  ToKigen, ")
        sql.Append("  LicenceType, ")
        sql.Append("  LastUpdateUserID, ")
        sql.Append("  LastUpdateTime ")
        sql.Append(") VALUES (")
        sql.Append("  @JimushoID, ")
        sql.Append("  @SubSystemID, ")
        sql.Append("  @OptionLicenceID, ")
        sql.Append("  @SubSystemName, ")
        sql.Append("  @SubSystemSortNumber, ")
        sql.Append("  @OptionLicenceName, ")
        sql.Append("  @IsVersionInfoDisplay, ")
        sql.Append("  @IsOptionLiscenceInfoDisplay, ")
        sql.Append("  @SortNumber, ")
        sql.Append("  @FromKigen, ")
        sql.Append("  @ToKigen, ")
        sql.Append("  @LicenceType, ")
        sql.Append("  @LastUpdateUserID, ")
        ' LastUpdateTime is set from the database clock via getdate(), not from a parameter.
        sql.Append("  getdate() ) ")

        param = New DacBase.ParameterCollection
        param.Add("@JimushoID", jimushoID)
        param.Add("@SubSystemID", SubSystemID)
        param.Add("@OptionLicenceID", OptionLicenceID)
        ' The two names are cut with MidB from position 1 to lengths 20 and 80 before the insert.
        param.Add("@SubSystemName", Library.Strings.MidB(SubSystemName, 1, 20))
        param.Add("@SubSystemSortNumber", SubSystemSortNumber)
        param.Add("@OptionLicenceName", Library.Strings.MidB(OptionLicenceName, 1, 80))
        param.Add("@IsVersionInfoDisplay", IsVersionInfoDisplay)
        param.Add("@IsOptionLiscenceInfoDisplay", IsOptionLiscenceInfoDisplay)
        param.Add("@SortNumber", SortNumber)
        param.Add("@FromKigen", FromKigen)
        param.Add("@ToKigen", ToKigen)
        param.Add("@LicenceType", LicenceType)
        param.Add("@LastUpdateUserID", userID)

        ' Same overload choice as DeleteOptionLicence: without con the insert runs outside the
        ' caller's transaction and trans is ignored.
        If con Is Nothing Then
            Return ExecInsert(sql.ToString, param, dataVersion)
        Else
            Return ExecInsert(con, trans, sql.ToString, param, dataVersion)
        End If

    End Function

End Class
