' The rules and error paths that Store rests on, against the test database.
Public Class StoreTests

    <Fact>
    Public Sub Store_MultipliesTheTimeOfLabourInDaysByEight_AndGivesStepZeroToOneDimensionlessLineOrNone()
        Dim lStrCode As String = NewProjectCode()
        Dim lStrMsg As String = Nothing
        ' J1 needs 0.5 h of O01 per unit, S1 needs 0.25 jor of O02, and T1 needs 0.25 h of O01 and
        ' 0.5 of M01. For J1, lines of 2 and 3 units give 3600 and 5400 s at steps 1 and 2. For
        ' S1, the single line of 4 gives 0.25×8×4=8 h, which is 28800 s at step 0. T1 has no
        ' lines, so its total of 4 gives 0.25×4=1 h at step 0 and 0.5×4=2 of M01.
        Assert.True(ImportAndStore(WriteBudget("~K|\2\EUR\|", "~C|R##||Obra|0\|161226\|0|", "~C|C1#||Capitulo|0\|161226\|0|",
                                               "~C|J1|jor|Jornada|1\|161226\|0|", "~C|S1|m2|Solera|1\|161226\|0|", "~C|T1|m2|Tabique|1\|161226\|0|",
                                               "~C|O01|h|Peon|18\|161226\|1|", "~C|O02|jor|Oficial|140\|161226\|1|", "~C|M01|m3|Mortero|60\|161226\|3|",
                                               "~D|R##|C1#\1\1\|", "~D|C1#|J1\1\1\S1\1\1\T1\1\1\|", "~D|J1|O01\1\0.5\|", "~D|S1|O02\1\0.25\|",
                                               "~D|T1|O01\1\0.25\M01\1\0.5\|", "~M|C1\J1|1\1\|5|\Tramo 1\2\\\\\Tramo 2\3\\\\|",
                                               "~M|C1\S1|1\2\|4|\Unica\4\\\\|", "~M|C1\T1|1\3\|4||"),
                                   lStrCode, lStrMsg), lStrMsg)
        ' Order, step, cycle time in seconds and the material's target; T1's measurement has no lines.
        Assert.Equal({"J1|1|3600|", "J1|2|5400|", "S1|0|28800|", "T1|0|3600|2"},
                     MachineRows(lStrCode, "s.OrderId,s.Step,m.CycleT,COALESCE((SELECT i.Target FROM m2tsio i WHERE i.MachDate=s.MachDate AND i.Id2=s.Id),'')"))
    End Sub

    <Fact>
    Public Sub Store_KeepsQuotesInDescriptionsAndNames_AndFindsThemAgain()
        Dim lStrCode As String = NewProjectCode()
        ' The person code is derived from the project code, so each run inserts a fresh person
        ' row.
        Dim lStrPers As String = "O" & lStrCode
        Dim lStrMsg As String = Nothing
        Using lConnector As New Connector
            ' Apostrophes appear in a chapter description, an item summary and a person name.
            Assert.True(lConnector.Import(WriteBudget("~K|\2\EUR\|", "~C|R##||Obra|0\|161226\|0|", "~C|C1#||Movimiento d'tierras|0\|161226\|0|",
                                                      "~C|S1|m2|Solera 'A'|1\|161226\|0|", "~C|" & lStrPers & "|h|Peon d'obra|18\|161226\|1|",
                                                      "~D|R##|C1#\1\1\|", "~D|C1#|S1\1\1\|", "~D|S1|" & lStrPers & "\1\0.25\|", "~M|C1\S1|1\1\|4|\Unica\4\\\\|"),
                                          lStrMsg))
            ' The second store finds the line and the machine again by their descriptions.
            Assert.True(StoreBudget(lConnector, lStrCode, lStrMsg), lStrMsg)
            Assert.True(StoreBudget(lConnector, lStrCode, lStrMsg), lStrMsg)
        End Using
        ' A single chapter line after two stores shows that no duplicate was added.
        Assert.Equal({"C1 Movimiento d'tierras"}, Rows("SELECT l.`Desc` FROM m2line l JOIN m2lili p ON p.Id_Line2=l.Id WHERE p.Id_Line1=?", lStrCode))
        ' The machine's description carries the code prefix S1, while the product's description
        ' holds the bare summary.
        Assert.Equal({"S1 Solera 'A'|Solera 'A'"}, MachineRows(lStrCode, "m.`Desc`,(SELECT d.`Desc` FROM m2prod d WHERE d.Id=s.OrderId)"))
        Assert.Equal({"Peon d'obra"}, Rows("SELECT Name FROM m2pers WHERE Id=?", lStrPers))
    End Sub

    <Fact>
    Public Sub Store_Twice_AddsNoSecondScheduleRow_AndKeepsTheMachinesOrder()
        Dim lStrCode As String = NewProjectCode()
        Dim lStrMsg As String = Nothing
        Dim lStrOrders As List(Of String)
        Using lConnector As New Connector
            Assert.True(lConnector.Import(BudgetFile, lStrMsg))
            Assert.True(StoreBudget(lConnector, lStrCode, lStrMsg), lStrMsg)
            ' Captured between the two stores, so the second store can be checked against it.
            lStrOrders = MachineRows(lStrCode, "m.`Order`")
            Assert.True(StoreBudget(lConnector, lStrCode, lStrMsg), lStrMsg)
        End Using
        ' Six measurement lines give six schedule rows, and the count is the same after the second
        ' store.
        Assert.Equal(6, MachineRows(lStrCode, "s.Id").Count)
        Assert.Equal(lStrOrders, MachineRows(lStrCode, "m.`Order`"))
    End Sub

    <Fact>
    Public Sub Store_WithAWrongPassword_ReturnsFalseWithItsMessage()
        Dim lStrMsg As String = Nothing
        Using lConnector As New Connector
            Assert.True(lConnector.Import(BudgetFile, lStrMsg))
            ' Only the password differs, with "-wrong" appended, and Store reports the failure by
            ' returning False.
            Assert.False(lConnector.Store(Server, Port, User, Pass & "-wrong", CompanyId, "P1", "D1", NewProjectCode(), PROJECT_DATE, lStrMsg))
        End Using
        ' The message wraps the error from the StoreDB of EntityMapper's nested Curr type, the
        ' entity at which this store failed.
        Assert.Equal("Error in Connector.StoreDB: Error in StoreDB(valreTor.EntityMapper+Curr)", lStrMsg)
    End Sub

    <Fact>
    Public Sub Store_OfAnItemWithoutMeasurement_FailsAndLeavesNoRows()
        Dim lStrCode As String = NewProjectCode()
        Dim lStrMsg As String = Nothing
        ' S1 has no ~M record, and the failure is reported from ProcessCreate.
        Assert.False(ImportAndStore(WriteBudget("~K|\2\EUR\|", "~C|R##||Obra|0\|161226\|0|", "~C|C1#||Capitulo|0\|161226\|0|",
                                                "~C|S1|m2|Solera|1\|161226\|0|", "~D|R##|C1#\1\1\|", "~D|C1#|S1\1\1\|"),
                                    lStrCode, lStrMsg))
        Assert.Matches("^Error in Connector\.StoreDB: Error .+ in Connector\.ProcessCreate\(", lStrMsg)
        ' Neither the project line nor any chapter link remains, so the rows written before the
        ' failure were undone.
        Assert.Empty(Rows("SELECT Id FROM m2line WHERE Id=? UNION SELECT Id_Line2 FROM m2lili WHERE Id_Line1=?", lStrCode, lStrCode))
    End Sub

    <Fact>
    Public Sub Database_ReadsNullsAndATablesColumn()
        Dim lRows As New List(Of List(Of String))
        Using lEDB As OdbcDatabase = OpenDatabase(False)
            ' Both NULLs come back as Nothing in the row lists.
            Assert.True(lEDB.DBSelect("SELECT 'a',NULL UNION ALL SELECT NULL,'b'", lRows), lEDB.StrError)
            ' DBGetColumn reports the .NET type of a column, which is String for m2mach.Desc.
            Assert.Equal(GetType(String), lEDB.DBGetColumn("m2mach", "Desc").DataType)
        End Using
        Assert.Equal({"a", Nothing, Nothing, "b"}, lRows.SelectMany(Function(r) r))
    End Sub

    <Fact>
    Public Sub AlphaIdNext_GivesTheFirstFreeCode()
        Dim lStrMsg As String = Nothing
        Using lEDB As OdbcDatabase = OpenDatabase(True)
            Dim lMapper As New EntityMapper(lEDB)
            ' A temporary table on the transactional connection keeps the test codes away from
            ' real tables.
            Assert.True(lEDB.DBExecute("CREATE TEMPORARY TABLE ids (Id VARCHAR(8))"))
            Query(lEDB, "INSERT INTO ids VALUES (?),(?),(?),(?),(?),(?),(?),(?),(?),(?),(?)", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "C")
            ' Codes 1 to 9, A and C are taken, so the first free code in order is B, which fills
            ' the gap instead of following C.
            Assert.Equal("B", EntityMapper.Alpha_Id_Next("ids", "Id", lStrMsg))
        End Using
    End Sub

    <Fact>
    Public Sub PersonShiftLog_AddsOnOpeningAndRemovesOnClosing()
        ' A fresh code serves as the prefix for the log ids and the machine key, so the LIKE query
        ' sees only this test's rows.
        Dim lStrMach As String = NewProjectCode()
        Dim lStrMsg As String = Nothing
        Dim lStrNames As List(Of String)
        ' Never committed: disposing the database rolls the rows back.
        Using lEDB As OdbcDatabase = OpenDatabase(True)
            Dim lMapper As New EntityMapper(lEDB)
            ' Each row's OperNames holds who is on shift after it: O01 is added, then O02, and
            ' then the entry with 0 removes O01.
            Assert.True(New EntityMapper.PersonShiftLog(lStrMach & "1", lStrMach & PROJECT_DATE, "O01", 1, "P1").StoreDB(lStrMsg), lStrMsg)
            Assert.True(New EntityMapper.PersonShiftLog(lStrMach & "2", lStrMach & PROJECT_DATE, "O02", 2, "P1").StoreDB(lStrMsg), lStrMsg)
            Assert.True(New EntityMapper.PersonShiftLog(lStrMach & "3", lStrMach & "20261216100000", "O01", 0, "P1").StoreDB(lStrMsg), lStrMsg)
            lStrNames = Query(lEDB, "SELECT OperNames FROM m2tspf WHERE Id LIKE CONCAT(?,'%') ORDER BY Id", lStrMach)
        End Using
        Assert.Equal({"O01", "O01,O02", "O02"}, lStrNames)
    End Sub

End Class
