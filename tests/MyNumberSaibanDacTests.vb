''' <summary>
''' Checks the counters that MyNumberSaibanDac keeps in the NMDB database. The tests cover first
''' numbers for a new office, a rollback leaving the counter as it was, the StartNumber/EndNumber
''' range with LoopFlg, and log numbers per year. Each test uses its own JimushoID, so counters from
''' other tests in the shared stub database never meet. The TestDb helpers open a fresh NMDB
''' connection for each call.
''' </summary>
<Collection("Stub")>
Public Class MyNumberSaibanDacTests

    Private ReadOnly _dac As New MyNumberSaibanDac

    <Fact>
    Public Sub GetNumber_GivesOneThenTwoForANewClient_AndKeepsOnlyWhatIsCommitted()
        Dim userContext As UserContextData = Context("SAIBAN")
        Dim numbers As New List(Of Integer)

        InTransaction(Sub(con, trans)
                          numbers.Add(_dac.GetNumber(userContext, con, trans))
                          numbers.Add(_dac.GetNumber(userContext, con, trans))
                      End Sub)
        ' The third number is drawn in a transaction that is rolled back, so the NextNumber after
        ' it hands out 3 again, giving {1, 2, 3, 3}.
        InTransaction(Sub(con, trans) numbers.Add(_dac.GetNumber(userContext, con, trans)), commit:=False)
        numbers.Add(NextNumber(userContext))

        Assert.Equal({1, 2, 3, 3}, numbers)
    End Sub

    ''' <summary>
    ''' With start 5 and end 9, a current of 2 below the range gives the start 5, and a current of 9
    ''' at the end wraps back to 5 when LoopFlg is True.
    ''' </summary>
    <Theory>
    <InlineData(2, False, 5)>
    <InlineData(9, True, 5)>
    Public Sub GetNumber_GivesTheStartBelowItAndAtTheEndWithLoopFlg(ByVal current As Integer, ByVal loopFlg As Boolean, ByVal expected As Integer)
        ' Appending the current number gives each theory case its own JimushoID, so the two cases
        ' never share a counter row.
        Dim userContext As UserContextData = SetRange("RANGE" & current, current, loopFlg)

        Assert.Equal(expected, NextNumber(userContext))
    End Sub

    <Fact>
    Public Sub GetNumber_RaisesAtTheEndWithoutLoopFlg()
        Dim userContext As UserContextData = SetRange("RANGEEND", 9, False)

        ' The current number already equals EndNumber 9 and LoopFlg is False, so no next number
        ' exists and GetNumber must throw.
        Dim ex = Assert.Throws(Of Pap05InvalidOperationException)(Sub() NextNumber(userContext))
        Assert.Equal("マイナンバー採番中にエラーが発生しました。", ex.Message)
    End Sub

    <Fact>
    Public Sub GetLogNumber_CountsPerOfficeAndYear()
        Dim userContext As UserContextData = Context("LOGNUMBER")
        Dim numbers As New List(Of Integer)

        InTransaction(Sub(con, trans)
                          numbers.Add(_dac.GetLogNumber(userContext, 2026, con, trans))
                          numbers.Add(_dac.GetLogNumber(userContext, 2026, con, trans))
                          ' 2026 goes on to 2 while 2027 starts again at 1, so the log counter is
                          ' kept per office and per year.
                          numbers.Add(_dac.GetLogNumber(userContext, 2027, con, trans))
                      End Sub)

        Assert.Equal({1, 2, 1}, numbers)
    End Sub

    ''' <summary>A numbering row with start 5, end 9 and the given current number and LoopFlg.</summary>
    Private Function SetRange(ByVal jimushoID As String, ByVal current As Integer, ByVal loopFlg As Boolean) As UserContextData
        Dim userContext As UserContextData = Context(jimushoID)
        ' One number is drawn first so that the office's M_CmmNumberSaibanList row exists for the
        ' UPDATE below to change.
        NextNumber(userContext)
        Sql("UPDATE M_CmmNumberSaibanList SET CurrentNumber = @p0, StartNumber = 5, EndNumber = 9, LoopFlg = @p1 WHERE JimushoID = @p2",
            current, loopFlg, jimushoID)
        Return userContext
    End Function

End Class
