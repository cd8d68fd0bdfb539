''' <summary>
''' Checks OptionLicenceDac, which writes and reads licence rows for an office. The tests cover the
''' insert with its byte-length cuts and duplicate key, the listing by sort number, and deletion by
''' licence type with and without a caller's transaction. The Insert helper fixes every field except
''' the office, the option ID, the sort number and the type.
''' </summary>
<Collection("Stub")>
Public Class OptionLicenceDacTests

    Private ReadOnly _dac As New OptionLicenceDac

    <Fact>
    Public Sub InsertOptionLicence_CutsTheNamesByShiftJisBytes_AndGetOptionLicenceReadsIt()
        ' In Shift_JIS "a" takes one byte and each "あ" takes two, 21 bytes in all. The name comes
        ' back as "a" plus nine "あ", 19 bytes, because a tenth would cross the 20th byte. The 81
        ' "x" likewise become 80.
        Assert.Equal(1, _dac.InsertOptionLicence("INSERT", "tester", "SUB", "OPT", "a" & New String("あ"c, 10), 1,
                                                 New String("x"c, 81), True, False, 1, #2026-04-01#, #2027-03-31#, "A"))

        Dim row As DataRow = Assert.Single(_dac.GetOptionLicence("INSERT", "SUB", "OPT").Tables("OptionLicence").Rows.Cast(Of DataRow)())
        Assert.Equal("a" & New String("あ"c, 9), CStr(row("SubSystemName")))
        Assert.Equal(New String("x"c, 80), CStr(row("OptionLicenceName")))
        Assert.Equal({True, False}, {CBool(row("IsVersionInfoDisplay")), CBool(row("IsOptionLiscenceInfoDisplay"))})
        Assert.Equal(#2027-03-31#, CDate(row("ToKigen")))
        Assert.InRange(CDate(row("LastUpdateTime")), Now.AddMinutes(-1), Now.AddMinutes(1))
        ' A second insert with the same office, sub system and option ID must fail with
        ' Pap05DBException.
        Assert.Throws(Of Pap05DBException)(Sub() Insert("INSERT", "OPT", 1, "A"))
    End Sub

    <Fact>
    Public Sub GetOptionLicenceAll_GivesTheOfficesLicencesBySortNumber()
        Insert("ALL", "OPT1", 3, "A")
        Insert("ALL", "OPT2", 1, "A")
        Insert("ALL", "OPT3", 2, "A")
        ' This row belongs to another office and must not appear in the list below.
        Insert("OTHER", "OPT4", 0, "A")

        Dim rows = _dac.GetOptionLicenceAll("ALL").Tables("OptionLicence").Rows.Cast(Of DataRow)()
        ' Sort numbers 1, 2 and 3 put OPT2, OPT3 and OPT1 in that order.
        Assert.Equal({"OPT2", "OPT3", "OPT1"}, rows.Select(Function(row) CStr(row("OptionLicenceID"))))
    End Sub

    <Fact>
    Public Sub DeleteOptionLicence_RemovesTheLicencesOfOneType()
        Insert("DEL", "OPT1", 1, "A")
        Insert("DEL", "OPT2", 2, "A")
        Insert("DEL", "OPT3", 3, "B")
        Insert("DEL", "OPT4", 4, "C")
        Dim deleted As Integer

        ' The overload without a connection removes both type "A" licences. The one below runs
        ' inside the caller's transaction and removes the single "B" licence, leaving only OPT4 of
        ' type "C".
        Assert.Equal(2, _dac.DeleteOptionLicence("DEL", "A"))
        InTransaction(Sub(con, trans) deleted = _dac.DeleteOptionLicence("DEL", "B", con, trans))

        Assert.Equal(1, deleted)
        Assert.Equal("OPT4", CStr(Assert.Single(_dac.GetOptionLicenceAll("DEL").Tables(0).Rows.Cast(Of DataRow)())("OptionLicenceID")))
    End Sub

    Private Sub Insert(ByVal jimushoID As String, ByVal optionLicenceID As String, ByVal sortNumber As Integer, ByVal licenceType As String)
        _dac.InsertOptionLicence(jimushoID, "tester", "SUB", optionLicenceID, "サブシステム", 1, "オプション", True, True,
                                 sortNumber, #2026-04-01#, #2027-03-31#, licenceType)
    End Sub

End Class
