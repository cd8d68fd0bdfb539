''' <summary>Starts the SQL Server stand-in in this process, with the schema, once for all the tests.</summary>
Public Class StubFixture
    Public Sub New()
        SqlServerStub.Server.Start(14330, Path.Combine(AppContext.BaseDirectory, "CreateTables.sql"))
    End Sub
End Class

<CollectionDefinition("Stub")>
Public Class StubCollection
    Implements ICollectionFixture(Of StubFixture)
End Class

''' <summary>What the tests do as a caller of the library would, on the connections of ServerConfiguration.xml.</summary>
Friend Module TestDb

    Public Function Context(ByVal jimushoID As String, Optional ByVal komonsakiID As String = "K0001") As UserContextData
        Dim userContext As New UserContextData With {.JimushoID = jimushoID}
        userContext.Komonsaki.KomonsakiID = komonsakiID
        userContext.User.UserID = "tester"
        Return userContext
    End Function

    ''' <summary>Runs the work in a transaction on a new NMDB connection, then commits it or rolls it back.</summary>
    Public Sub InTransaction(ByVal work As Action(Of SqlConnection, SqlTransaction), Optional ByVal commit As Boolean = True)
        Using con As SqlConnection = Connection.Create("NMDB")
            con.Open()
            Using trans As SqlTransaction = con.BeginTransaction()
                work(con, trans)
                If commit Then trans.Commit() Else trans.Rollback()
            End Using
        End Using
    End Sub

    Public Function NextNumber(ByVal userContext As UserContextData) As Integer
        Dim number As Integer
        InTransaction(Sub(con, trans) number = New MyNumberSaibanDac().GetNumber(userContext, con, trans))
        Return number
    End Function

    ''' <summary>Runs SQL with the values as @p0, @p1, …; returns the first column of the first row.</summary>
    Public Function Sql(ByVal text As String, ByVal ParamArray values As Object()) As Object
        Using con As SqlConnection = Connection.Create("NMDB"), cmd As SqlCommand = con.CreateCommand()
            con.Open()
            cmd.CommandText = text
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
