''' <summary>マイナンバーIDを一つのトランザクションで二つ採番して表示する。</summary>
Module Program

    Sub Main()
        Dim userContext As New UserContextData With {.JimushoID = "0000000001"}
        userContext.Komonsaki.KomonsakiID = "00001"
        userContext.User.UserID = "example"

        ' "NMDB" must be a Database Name in ServerConfiguration.xml.
        Using con As SqlConnection = Connection.Create("NMDB")
            con.Open()
            ' Both calls run in this one transaction. If either throws, Commit is never reached,
            ' and disposing the transaction rolls back what they did.
            Using trans As SqlTransaction = con.BeginTransaction()
                Dim dac As New MyNumberSaibanDac
                Dim first As Integer = dac.GetNumber(userContext, con, trans)
                Dim second As Integer = dac.GetNumber(userContext, con, trans)
                trans.Commit()
                Console.WriteLine("採番したマイナンバーID: " & first & ", " & second)
            End Using
        End Using
    End Sub

End Module
