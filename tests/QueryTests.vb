''' <summary>
''' Runs LIST, SORT and QUERY through ExecuteQuery against the ORDERS file that WithOrders creates,
''' then reads the results through the MVResultSet calls. ExecuteQuery takes the verb, file,
''' selection, sort clause, output fields and item list, plus an optional modifier. Each row is the
''' item id followed by the output values, joined by attribute marks. The tests also check that a
''' failed query leaves an empty result and that the same Pick can still run queries afterwards.
''' </summary>
Public Class QueryTests
    Inherits StandInTest

    ''' <summary>
    ''' ChrW(254) separates attributes in records and in result rows.
    ''' </summary>
    Private Shared ReadOnly AM As Char = ChrW(254)

    Private Function WithOrders() As Pick
        Dim pick As Pick = Connected()
        pick.Execute("CREATE-FILE ORDERS")
        ' Each order holds name, amount and status as attributes 1 to 3. The dictionary entries
        ' NAME and AMOUNT point to attributes 1 and 2.
        pick.FileWrite("ORDERS", "1", "Smith" & AM & "30" & AM & "open")
        pick.FileWrite("ORDERS", "2", "Jones" & AM & "5" & AM & "closed")
        pick.FileWrite("ORDERS", "3", "Adams" & AM & "12" & AM & "open")
        pick.FileWrite("DICT ORDERS", "NAME", "A" & AM & "1")
        pick.FileWrite("DICT ORDERS", "AMOUNT", "A" & AM & "2")
        Return pick
    End Function

    Private Shared Function Rows(ByVal pick As Pick) As String()
        Return pick.MVResultSetGetRows().Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub QueriesReturnTheirRows()
        Dim pick As Pick = WithOrders()
        ' LIST keeps the item list order, 3 then 1. SORT below orders the same items by id.
        pick.ExecuteQuery("LIST", "ORDERS", "", "", "*A1", """3"" ""1""")
        Assert.Equal({"3" & AM & "Adams", "1" & AM & "Smith"}, Rows(pick))
        pick.ExecuteQuery("SORT", "ORDERS", "", "", "*A1", """3"" ""1""")
        Assert.Equal({"1" & AM & "Smith", "3" & AM & "Adams"}, Rows(pick))

        ' Only Smith (30) and Adams (12) are both over 10 and open. BY-DSND puts 30 before 12.
        pick.ExecuteQuery("QUERY", "ORDERS", "WITH AMOUNT > ""10"" WITH *A3 = ""open""", "BY-DSND AMOUNT", "NAME AMOUNT", "")
        Assert.Equal({"1" & AM & "Smith" & AM & "30", "3" & AM & "Adams" & AM & "12"}, Rows(pick))
        ' ID-SUPP drops the id, so the only order that is not open, Jones, gives just "5".
        pick.ExecuteQuery("SORT", "ORDERS", "WITH *A3 # ""open""", "BY NAME", "AMOUNT", "", "ID-SUPP")
        Assert.Equal({"5"}, Rows(pick))

        pick.ExecuteQuery("SORT", "ORDERS", "", "BY *A1", "NAME", "")
        ' MVResultSetGetColumn returns the output field names.
        Assert.Equal("NAME", pick.MVResultSetGetColumn())
        Assert.Equal(3, pick.MVResultSetGetRowCount())
        ' After MVResultSetFirst, the first MVResultSetNext lands on row 0, so the loop sees all
        ' three rows.
        Assert.True(pick.MVResultSetFirst())
        Dim walked As New List(Of String)
        While pick.MVResultSetNext()
            walked.Add(pick.MVResultSetGetRow() & ":" & pick.MVResultSetGetCurrentRow())
        End While
        Assert.Equal({"0:3" & AM & "Adams", "1:2" & AM & "Jones", "2:1" & AM & "Smith"}, walked)
        pick.MVResultSetClose()
        ' Once the result set is closed, MVResultSetFirst returns false.
        Assert.False(pick.MVResultSetFirst())
    End Sub

    <Fact>
    Public Sub QueryFailures()
        Dim pick As Pick = WithOrders()
        ' A missing file sets status 1 and a message instead of throwing, and leaves no rows.
        pick.ExecuteQuery("LIST", "NOSUCH", "", "", "*A1", "")
        Assert.Equal(1, pick.statusCode)
        Assert.Equal("[401] File 'NOSUCH' not found", pick.statusMessage)
        Assert.Equal(0, pick.MVResultSetGetRowCount())
        Assert.Empty(Rows(pick))

        ' A verb outside LIST, SORT and QUERY, or an empty file name, throws. The Pick still runs
        ' queries afterwards.
        Assert.ThrowsAny(Of Exception)(Sub() pick.ExecuteQuery("DELETE", "ORDERS", "", "", "", ""))
        Assert.ThrowsAny(Of Exception)(Sub() pick.ExecuteQuery("LIST", "", "", "", "", ""))
        pick.ExecuteQuery("LIST", "ORDERS", "", "", "*A1", "")
        Assert.Equal(3, pick.MVResultSetGetRowCount())
    End Sub
End Class
