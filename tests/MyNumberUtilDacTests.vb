''' <summary>
''' Checks how MyNumberUtilDac moves, deletes, looks up and reads the per-client rows of one office.
''' Seed puts one row for a client into each of the five tables in Tables and draws its first
''' counter number. Counts then reads back one count per table in that same order. Each test uses
''' its own JimushoID, and K0003 serves as a bystander client whose rows must stay untouched.
''' </summary>
<Collection("Stub")>
Public Class MyNumberUtilDacTests

    Private Const Number As String = "123456789012"
    ''' <summary>
    ''' The order here fixes the order of the arrays Counts returns and the tests compare against.
    ''' </summary>
    Private Shared ReadOnly Tables As String() = {"M_CmmNumberBasicInfo", "M_CmmNumberInfo", "M_CmmNumberSaibanList", "M_CmmNumberYoshikiInfo", "M_CmmNumberExcelPassword"}

    Private ReadOnly _dac As New MyNumberUtilDac

    <Fact>
    Public Sub UpdateMyNumberKomonsakiID_MovesOnlyTheClientsRows_AndItsCounter()
        Seed("MOVE", "K0001")
        Seed("MOVE", "K0003")

        InTransaction(Sub(con, trans) _dac.UpdateMyNumberKomonsakiID(Context("MOVE", "K0001"), "K0002", con, trans))

        Assert.Equal({0, 0, 0, 0, 0}, Counts("MOVE", "K0001"))
        Assert.Equal({1, 1, 1, 1, 1}, Counts("MOVE", "K0002"))
        Assert.Equal({1, 1, 1, 1, 1}, Counts("MOVE", "K0003"))
        ' Seed left K0001's counter at 1; getting 2 for K0002 shows the counter row moved along
        ' with the data rows.
        Assert.Equal(2, NextNumber(Context("MOVE", "K0002")))
    End Sub

    <Fact>
    Public Sub DeleteMyNumber_RemovesOnlyThatClientsRows()
        Seed("DELETE", "K0001")
        Seed("DELETE", "K0003")

        ' The context names K0003, but the K0001 rows are deleted, so the komonsakiID argument
        ' decides which rows go.
        InTransaction(Sub(con, trans) _dac.DeleteMyNumber(Context("DELETE", "K0003"), "K0001", con, trans))

        Assert.Equal({0, 0, 0, 0, 0}, Counts("DELETE", "K0001"))
        Assert.Equal({1, 1, 1, 1, 1}, Counts("DELETE", "K0003"))
        ' K0001's counter row is gone too, so numbering for it starts again at 1.
        Assert.Equal(1, NextNumber(Context("DELETE", "K0001")))
    End Sub

    <Fact>
    Public Sub IsMyNumberExist_MatchesTheEncodedNumber_AndSkipsBlankNumbers()
        Seed("EXIST", "K0001")
        Seed("BLANK", "K0001", "")
        ' The connection is passed unopened and with no transaction.
        Dim exist = Function(jimushoID As String, komonsakiID As String, numberID As Integer, value As String) As Boolean
                        Using con As SqlConnection = Connection.Create("NMDB")
                            Return _dac.IsMyNumberExist(con, Nothing, Context(jimushoID), komonsakiID, numberID, value)
                        End Using
                    End Function

        Assert.True(exist("EXIST", "K0001", 1, Number))
        ' An empty komonsakiID with numberID 0 still finds the K0001 number.
        Assert.True(exist("EXIST", "", 0, Number))
        Assert.False(exist("EXIST", "K0001", 1, "999999999999"))
        ' K0003 has no rows in the EXIST office, and NumberID 2 of K0001 below was never seeded,
        ' so both give False.
        Assert.False(exist("EXIST", "K0003", 0, Number))
        Assert.False(exist("EXIST", "K0001", 2, Number))
        ' An empty value gives True in EXIST, whose stored number isn't blank, but False in BLANK,
        ' whose only number is blank.
        Assert.True(exist("EXIST", "", 0, ""))
        Assert.False(exist("BLANK", "", 0, ""))
    End Sub

    <Fact>
    Public Sub LogRegist_InsertsEachRowWithTheServersTime()
        Dim userContext As UserContextData = Context("LOGREGIST")
        Dim log As New CmmNumberLogInfoData
        Dim count As Integer

        InTransaction(Sub(con, trans)
                          For numberID As Integer = 1 To 2
                              ' GetLogNumber runs in the same transaction and yields log numbers 1
                              ' and 2 for 2026, so each row gets its own NumberLogID.
                              log.M_CmmNumberLogInfo.Rows.Add("LOGREGIST", 2026, New MyNumberSaibanDac().GetLogNumber(userContext, 2026, con, trans), "K0001", numberID, "tester")
                          Next
                          count = _dac.LogRegist(userContext, log, con, trans)
                      End Sub)

        Assert.Equal(2, count)
        ' LastUpdateTime of the second row must lie within a minute of the local clock.
        Assert.InRange(CDate(Sql("SELECT LastUpdateTime FROM M_CmmNumberLogInfo WHERE JimushoID = 'LOGREGIST' AND NumberLogID = 2")), Now.AddMinutes(-1), Now.AddMinutes(1))
        ' A log dataset with no rows inserts nothing and returns 0.
        InTransaction(Sub(con, trans) count = _dac.LogRegist(userContext, New CmmNumberLogInfoData, con, trans))
        Assert.Equal(0, count)
    End Sub

    <Fact>
    Public Sub GetCmmNumberInfo_RemovesSpacesFromNameAndAddress_OnItsOwnConnection()
        Seed("INFO", "K0001")
        Seed("INFO", "K0003")
        ' This second row of K0001 has no Name or Address, which tests the empty case.
        Sql("INSERT INTO M_CmmNumberInfo (JimushoID, KomonsakiID, NumberID) VALUES ('INFO', 'K0001', 2)")

        ' No connection is passed here, so the method has to open its own.
        Dim ds As DataSet = _dac.GetCmmNumberInfo(Context("INFO"))

        Dim rows As DataRow() = CType(ds, CmmNumberInfoData).M_CmmNumberInfo.Select("", "NumberID")
        Assert.Equal(2, rows.Length)
        Assert.Equal({"山田太郎", "東京都港区1"}, {CStr(rows(0)("Name")), CStr(rows(0)("Address"))})
        ' CStr of DBNull would throw, so the missing Name and Address must come back as empty
        ' strings. The count of 2 also shows that K0003's rows are left out.
        Assert.Equal({"", ""}, {CStr(rows(1)("Name")), CStr(rows(1)("Address"))})
    End Sub

    <Fact>
    Public Sub GetCmmNumberBasicInfo_GivesTheContextClientsRows()
        Seed("BASIC", "K0001")
        Seed("BASIC", "K0003")

        Dim table As DataTable = CType(_dac.GetCmmNumberBasicInfo(Context("BASIC", "K0003")), CmmNumberBasicInfoData).M_CmmNumberBasicInfo

        Assert.Equal("K0003", CStr(Assert.Single(table.Rows.Cast(Of DataRow)())("KomonsakiID")))
    End Sub

    <Fact>
    Public Sub GetMyNumber_GivesTheStoredNumberDecoded()
        Seed("MYNUMBER", "K0001")

        Assert.Equal(Number, _dac.GetMyNumber("MYNUMBER", "K0001", 1))
        ' A NumberID with no stored row gives an empty string rather than an error.
        Assert.Equal("", _dac.GetMyNumber("MYNUMBER", "K0001", 2))
    End Sub

    ''' <summary>One row of the client in each of the five tables (its counter by GetNumber).</summary>
    Private Sub Seed(ByVal jimushoID As String, ByVal komonsakiID As String, Optional ByVal value As String = Number)
        Sql("INSERT INTO M_CmmNumberBasicInfo (JimushoID, KomonsakiID, NumberID, Number) VALUES (@p0, @p1, 1, @p2)",
            jimushoID, komonsakiID, MyNumber.NumberEncoder(value))
        Sql("INSERT INTO M_CmmNumberInfo (JimushoID, KomonsakiID, NumberID, Name, Address) VALUES (@p0, @p1, 1, @p2, @p3)",
            jimushoID, komonsakiID, "山田 太郎", " 東京都　港区 1")
        Sql("INSERT INTO M_CmmNumberYoshikiInfo (JimushoID, KomonsakiID, NumberID) VALUES (@p0, @p1, 1)", jimushoID, komonsakiID)
        Sql("INSERT INTO M_CmmNumberExcelPassword (JimushoID, KomonsakiID, NumberID) VALUES (@p0, @p1, 1)", jimushoID, komonsakiID)
        NextNumber(Context(jimushoID, komonsakiID))
    End Sub

    Private Function Counts(ByVal jimushoID As String, ByVal komonsakiID As String) As Integer()
        ' The table name is joined in from the fixed Tables array, and only the ID values are sent
        ' as parameters.
        Return Tables.Select(Function(table) CInt(Sql("SELECT COUNT(*) FROM " & table & " WHERE JimushoID = @p0 AND KomonsakiID = @p1", jimushoID, komonsakiID))).ToArray()
    End Function

End Class
