' Helpers for the tests: the test database's connection values (the same variables and defaults
' as db/setup.sh), its rows, and budgets written to temporary files.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestDb
    Friend Const PROJECT_DATE As String = "20261216080000"
    Friend ReadOnly Server As String = Env("M2_DB_HOST", "127.0.0.1")
    Friend ReadOnly Port As String = Env("M2_DB_PORT", "3306")
    Friend ReadOnly User As String = Env("M2_DB_USER", "m2")
    Friend ReadOnly Pass As String = Env("M2_DB_PASS", "m2")
    Friend ReadOnly CompanyId As String = Env("M2_COMPANY_ID", "1")
    Friend ReadOnly BudgetFile As String = Path.Combine(AppContext.BaseDirectory, "budget.bc3")

    Private Function Env(ByVal pStrName As String, ByVal pStrDefault As String) As String
        Dim lStrValue As String = Environment.GetEnvironmentVariable(pStrName)
        Return If(String.IsNullOrEmpty(lStrValue), pStrDefault, lStrValue)
    End Function

    ''' <summary>A project code that no earlier run has stored.</summary>
    Friend Function NewProjectCode() As String
        Return "T" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    Friend Function OpenDatabase(ByVal pBolTransactional As Boolean) As OdbcDatabase
        Dim lEDB As New OdbcDatabase(pBolTransactional)
        Assert.True(lEDB.DatabaseOpen(Server, Port, User, Pass, CompanyId), lEDB.StrError)
        Return lEDB
    End Function

    ''' <summary>
    ''' Runs pStrSQL with its "?" values bound as parameters, on the database's own connection and
    ''' pending transaction, and returns each row as its values joined by "|".
    ''' </summary>
    Friend Function Query(ByVal pEDB As OdbcDatabase, ByVal pStrSQL As String, ByVal ParamArray pValues() As Object) As List(Of String)
        Dim lFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim lStrRows As New List(Of String)
        Using lCommand As New System.Data.Odbc.OdbcCommand(pStrSQL, GetType(OdbcDatabase).GetField("mCon", lFlags).GetValue(pEDB))
            lCommand.Transaction = GetType(OdbcDatabase).GetField("mTrans", lFlags).GetValue(pEDB)
            For Each lValue In pValues
                lCommand.Parameters.AddWithValue("?", lValue)
            Next
            Using lReader = lCommand.ExecuteReader()
                Do While lReader.Read
                    lStrRows.Add(String.Join("|", Enumerable.Range(0, lReader.FieldCount).Select(Function(i) CStr(lReader(i)))))
                Loop
            End Using
        End Using
        Return lStrRows
    End Function

    Friend Function Rows(ByVal pStrSQL As String, ByVal ParamArray pValues() As Object) As List(Of String)
        Using lEDB As OdbcDatabase = OpenDatabase(False)
            Return Query(lEDB, pStrSQL, pValues)
        End Using
    End Function

    ''' <summary>
    ''' For each machine of a stored project, in WBS order, the given columns of the machine (m)
    ''' and of its schedule row (s) at the project date.
    ''' </summary>
    Friend Function MachineRows(ByVal pStrProjectCode As String, ByVal pStrColumns As String) As List(Of String)
        Return Rows("SELECT " & pStrColumns & " FROM m2mach m JOIN m2lima a ON a.Id_Mach=m.Id " &
                    "JOIN m2lili p ON p.Id_Line2=a.Id_Line JOIN m2sche s ON s.MachDate=CONCAT(m.Id,?) " &
                    "WHERE p.Id_Line1=? ORDER BY m.WBS", PROJECT_DATE, pStrProjectCode)
    End Function

    Friend Function StoreBudget(ByVal pConnector As Connector, ByVal pStrProjectCode As String, ByRef pStrMsg As String) As Boolean
        Return pConnector.Store(Server, Port, User, Pass, CompanyId, "P1", "D1", pStrProjectCode, PROJECT_DATE, pStrMsg)
    End Function

    Friend Function ImportAndStore(ByVal pStrFile As String, ByVal pStrCode As String, ByRef pStrMsg As String) As Boolean
        Using lConnector As New Connector
            Assert.True(lConnector.Import(pStrFile, pStrMsg))
            Return StoreBudget(lConnector, pStrCode, pStrMsg)
        End Using
    End Function

    Friend Function WriteBudget(ByVal ParamArray pStrLines() As String) As String
        Dim lStrFile As String = Path.GetTempFileName()
        File.WriteAllLines(lStrFile, pStrLines)
        Return lStrFile
    End Function
End Module
