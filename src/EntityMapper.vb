''' <summary>
''' Writes rows into a set of m2-prefixed database tables, one nested class per table, all through
''' the single OdbcDatabase held in the shared cEDB. An EntityMapper must be constructed before any
''' nested class or Alpha_Id_Next is used, since every one of them reads cEDB; constructing another
''' repoints them all. Each nested class copies its constructor arguments into fields, and StoreDB
''' turns them into one REPLACE, INSERT IGNORE or plain INSERT, which decides whether an existing
''' row is overwritten, kept or rejected. Line and Mach first resolve their id by description under
''' a parent, drawing a fresh one from Alpha_Id_Next when none matches. Failures return False or
''' Nothing, with text in the ByRef pStrMsg.
''' </summary>
Class EntityMapper
    ''' <summary>
    ''' Shared, so there is one connection for the whole program rather than one per instance. Until
    ''' the constructor runs it is Nothing, and any method that uses it throws inside its Try and
    ''' reports the failure through pStrMsg.
    ''' </summary>
    Private Shared cEDB As OdbcDatabase

    ''' <summary>
    ''' Only reads pEDB despite ByRef. Because the target is shared, the last EntityMapper
    ''' constructed decides the connection every nested class uses.
    ''' </summary>
    Public Sub New(ByRef pEDB As OdbcDatabase)
        cEDB = pEDB
    End Sub

    ''' <summary>
    ''' Returns the first of NumToCode(1), NumToCode(2), ... that is not already a value of
    ''' pStrId_Field in pStrTable, so a gap left by a deleted row is reused before higher numbers.
    ''' Both names go into the statement text unquoted, so they must be plain identifiers. On an
    ''' exception it returns Nothing and fills pStrMsg, which is how Line.GetIdByDesc and
    ''' Mach.GetIdByDesc detect failure.
    ''' </summary>
    Public Shared Function Alpha_Id_Next(ByVal pStrTable As String, ByVal pStrId_Field As String, ByRef pStrMsg As String) As String
        Dim vStrId_Next As String = Nothing
        ' Each inner list is one row. Column 0 holds the id, because the select asks for that
        ' single field.
        Dim vADataBase As New List(Of List(Of String))
        Try
            ' Whatever rows the list holds after this call are treated as the complete set of ids
            ' already taken.
            cEDB.DBSelect("SELECT " & pStrId_Field & " FROM " & pStrTable & " ORDER BY " & pStrId_Field & " ASC", vADataBase)
            ' The upper bound only keeps the loop open; the loop ends through Exit For as soon as
            ' a candidate is free. Each candidate may scan every row, so the cost grows with the
            ' number of candidates tried times the row count.
            For vIntNumId_Next As Integer = 1 To Integer.MaxValue
                vStrId_Next = NumToCode(vIntNumId_Next)
                ' Declared outside the inner For so its value can be read after the loop. A loop
                ' that runs to the end leaves it at Count, one past the last index.
                Dim vIntId As Integer
                For vIntId = 0 To vADataBase.Count - 1
                    ' Exact string comparison against column 0. A match means this candidate is
                    ' taken, and the next number is tried.
                    If vADataBase(vIntId)(0) = vStrId_Next Then
                        Exit For
                    End If
                Next

                ' vIntId equals Count only when no row matched. Example: the rows hold
                ' NumToCode(1) and NumToCode(2). Candidates 1 and 2 stop early on their rows;
                ' candidate 3 scans both rows, ends at 2 = Count, and is returned. With an empty
                ' table Count is 0, the inner loop never runs, and NumToCode(1) is returned at
                ' once.
                If vIntId = vADataBase.Count Then
                    Exit For
                End If
            Next
            Return vStrId_Next
        Catch ex As Exception
            ' ex.Source names the assembly or object that raised the exception, not this method,
            ' so the method name is written into the text by hand.
            pStrMsg = "Error " & ex.Message & " In Alpha_Id_Next(" & ex.Source & ")"
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Holds one m2calc row and writes it with REPLACE, so storing an existing Id overwrites its
    ''' Vars, Units and Alg.
    ''' </summary>
    Friend Class Calc
        Private Const TABLE As String = "m2calc"
        Private Const FIELDS As String = "`Id`,`Vars`,`Units`,`Alg`"

        Private mStrId_Calc As String
        Private mStrVars As String
        Private mStrUnits As String
        Private mStrAlg As String

        Public Sub New(ByVal pStrId_Calc As String, ByVal pStrVars As String, ByVal pStrUnits As String, ByVal pStrAlg As String)
            mStrId_Calc = pStrId_Calc
            mStrVars = pStrVars
            mStrUnits = pStrUnits
            ' Alg is stored with literal double-quote characters around it. An argument a+b
            ' becomes "a+b", quotes included in the column value.
            mStrAlg = """" & pStrAlg & """"
        End Sub

        ''' <summary>
        ''' Returns True only when DBExecute reports success. A False result and an exception both
        ''' leave a message in pStrMsg.
        ''' </summary>
        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("REPLACE INTO m2calc (`Id`,`Vars`,`Units`,`Alg`) " & _
                                  "VALUES ('" & mStrId_Calc & "','" & mStrVars & "','" & mStrUnits & "','" & mStrAlg & "')") Then
                    Return True
                End If

                ' Reached when DBExecute returns False without throwing. Calc defines no ToString,
                ' so the message carries the type name rather than the row values.
                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Holds one m2comd row built from a product id, a Coty id, one consumption figure and a unit,
    ''' and writes it with REPLACE.
    ''' </summary>
    Friend Class Comd
        Private Const TABLE As String = "m2comd"
        Private Const FIELDS As String = "`Id`,`ConsMin`,`ConsMax`,`CostMin`,`CO2`,`Id_Unit`,`Seconds`,`Daily`,`IO`"

        Private mStrId_Comd As String
        Private mSngConsMin As Single
        Private mSngConsMax As Single
        Private mSngCostMin As Single
        Private mSngCO2 As Single
        Private mStrId_Unit As String
        Private mSngSeconds As Single
        Private mBytDaily As Byte
        Private mBytIO As Byte

        ''' <summary>
        ''' The Id is pStrId_Prod-pStrId_Coty-StrNow(), so two objects for the same pair differ only
        ''' by the StrNow() text. If that text is the same for both, the second REPLACE overwrites
        ''' the first row.
        ''' </summary>
        Public Sub New(ByVal pStrId_Prod As String, ByVal pStrId_Coty As String, ByVal pSngCons As Single, ByVal pStrId_Unit As String)
            mStrId_Comd = pStrId_Prod & "-" & _
                          pStrId_Coty & "-" & _
                          StrNow()
            ' Minimum and maximum consumption both start at the single figure passed in. CostMin
            ' starts at 1, CO2 at 0, and Daily and IO at 0.
            mSngConsMin = pSngCons
            mSngConsMax = pSngCons
            mSngCostMin = 1
            mSngCO2 = 0
            mStrId_Unit = pStrId_Unit
            ' Only the exact string "h" gives 3600 seconds per unit. Every other unit, including
            ' an empty or Nothing one, gives 1.
            If pStrId_Unit = "h" Then
                mSngSeconds = 3600
            Else
                mSngSeconds = 1
            End If
            mBytDaily = 0
            mBytIO = 0
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                ' The four Single consumption, cost and CO2 values go through
                ' ConvertToSQLDecimalSymbol. Seconds, Daily and IO are appended with plain &.
                ' Seconds is 3600 or 1 from the constructor, whole numbers with no decimal part.
                If cEDB.DBExecute("REPLACE INTO m2comd (`Id`,`ConsMin`,`ConsMax`,`CostMin`,`CO2`,`Id_Unit`,`Seconds`,`Daily`,`IO`) " & _
                                  "VALUES ('" & mStrId_Comd & "'," & _
                                               ConvertToSQLDecimalSymbol(mSngConsMin) & "," & _
                                               ConvertToSQLDecimalSymbol(mSngConsMax) & "," & _
                                               ConvertToSQLDecimalSymbol(mSngCostMin) & "," & _
                                               ConvertToSQLDecimalSymbol(mSngCO2) & ",'" & _
                                               mStrId_Unit & "'," & _
                                               mSngSeconds & "," & _
                                               mBytDaily & "," & _
                                               mBytIO & _
                                          ")") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Same row layout and rules as Comd, but written to m2come and keyed by a person id in place
    ''' of a product id.
    ''' </summary>
    Friend Class Come
        Private Const TABLE As String = "m2come"
        Private Const FIELDS As String = "`Id`,`ConsMin`,`ConsMax`,`CostMin`,`CO2`,`Id_Unit`,`Seconds`,`Daily`,`IO`"

        Private mStrId_Come As String
        Private mSngConsMin As Single
        Private mSngConsMax As Single
        Private mSngCostMin As Single
        Private mSngCO2 As Single
        Private mStrId_Unit As String
        Private mSngSeconds As Single
        Private mBytDaily As Byte
        Private mBytIO As Byte

        ''' <summary>
        ''' The Id is pStrId_Pers-pStrId_Coty-StrNow(). The Seconds rule matches Comd: "h" gives
        ''' 3600, anything else gives 1.
        ''' </summary>
        Public Sub New(ByVal pStrId_Pers As String, ByVal pStrId_Coty As String, ByVal pSngCons As Single, ByVal pStrId_Unit As String)
            mStrId_Come = pStrId_Pers & "-" & _
                          pStrId_Coty & "-" & _
                          StrNow()
            mSngConsMin = pSngCons
            mSngConsMax = pSngCons
            mSngCostMin = 1
            mSngCO2 = 0
            mStrId_Unit = pStrId_Unit
            If pStrId_Unit = "h" Then
                mSngSeconds = 3600
            Else
                mSngSeconds = 1
            End If
            mBytDaily = 0
            mBytIO = 0
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                ' REPLACE overwrites a row with the same Id. The numeric fields are formatted as
                ' in Comd.StoreDB.
                If cEDB.DBExecute("REPLACE INTO m2come (`Id`,`ConsMin`,`ConsMax`,`CostMin`,`CO2`,`Id_Unit`,`Seconds`,`Daily`,`IO`) " & _
                                  "VALUES ('" & mStrId_Come & "'," & _
                                               ConvertToSQLDecimalSymbol(mSngConsMin) & "," & _
                                               ConvertToSQLDecimalSymbol(mSngConsMax) & "," & _
                                               ConvertToSQLDecimalSymbol(mSngCostMin) & "," & _
                                               ConvertToSQLDecimalSymbol(mSngCO2) & ",'" & _
                                               mStrId_Unit & "'," & _
                                               mSngSeconds & "," & _
                                               mBytDaily & "," & _
                                               mBytIO & _
                                          ")") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Stores an m2coty row whose Desc is always the literal COST and whose Cost is always 1. Only
    ''' Id, unit and currency come from the caller.
    ''' </summary>
    Friend Class Coty
        Private Const TABLE As String = "m2coty"
        Private Const FIELDS As String = "`Id`,`Desc`,`Id_Unit`,`Cost`,`Id_Curr`"

        Private mStrId_Coty As String
        Private mStrId_Unit As String
        Private mStrId_Curr As String

        Public Sub New(ByVal pStrId_Coty As String, ByVal pStrId_Unit As String, ByVal pStrId_Curr As String)
            mStrId_Coty = pStrId_Coty
            mStrId_Unit = pStrId_Unit
            mStrId_Curr = pStrId_Curr
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                ' Because this is a REPLACE, storing an existing Id resets its Desc to COST and
                ' its Cost to 1, whatever they held before.
                If cEDB.DBExecute("REPLACE INTO m2coty (`Id`,`Desc`,`Id_Unit`,`Cost`,`Id_Curr`) " & _
                                  "VALUES ('" & mStrId_Coty & "','COST','" & mStrId_Unit & "',1,'" & mStrId_Curr & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds a currency to m2curr at the end of the Order sequence and leaves an already stored
    ''' currency untouched.
    ''' </summary>
    Friend Class Curr
        Private Const TABLE As String = "m2curr"
        Private Const FIELDS As String = "`Id`,`Order`,`Equiv`"

        Private mStrCurrencyCode As String
        ''' <summary>
        ''' Not set by the constructor. StoreDB fills it from the table; if that lookup gives
        ''' nothing it stays 0.
        ''' </summary>
        Private mIntOrder As Integer
        Private mSngEquiv As Single

        ''' <summary>
        ''' pSngEquiv defaults to 1 when omitted.
        ''' </summary>
        Public Sub New(ByVal pStrCurrencyCode As String, Optional ByVal pSngEquiv As Single = 1)
            mStrCurrencyCode = pStrCurrencyCode
            mSngEquiv = pSngEquiv
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                ' The next Order is MAX(Order)+1, so a highest Order of 4 gives the new currency
                ' 5. If the select fails or does not return exactly one row, mIntOrder keeps its
                ' current value, which is 0 on a fresh object.
                If cEDB.DBSelect("SELECT MAX(`Order`) FROM m2curr", vADataBase) Then
                    If vADataBase.Count = 1 Then
                        mIntOrder = CInt(vADataBase(0)(0)) + 1
                    End If
                End If
                ' INSERT IGNORE: if the Id already exists nothing is added. The old Order and
                ' Equiv stay, and the Order just computed is dropped.
                If cEDB.DBExecute("INSERT IGNORE INTO m2curr (`Id`,`Order`,`Equiv`) " & _
                                  "VALUES ('" & mStrCurrencyCode & "'," & _
                                        mIntOrder & "," & _
                                 ConvertToSQLDecimalSymbol(mSngEquiv) & ")") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Adds one m2deli pair of Id_Devi and Id_Line with INSERT IGNORE, so a pair that collides with
    ''' an existing key is skipped rather than stored twice.
    ''' </summary>
    Friend Class Deli
        Private Const TABLE As String = "m2deli"
        Private Const FIELDS As String = "`Id_Devi`,`Id_Line`"

        Private mStrId_Devi As String
        Private mStrId_Line As String

        Public Sub New(ByVal pStrId_Devi As String, ByVal pStrId_Line As String)
            mStrId_Devi = pStrId_Devi
            mStrId_Line = pStrId_Line
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2deli (`Id_Devi`,`Id_Line`) " & _
                                  "VALUES('" & mStrId_Devi & "','" & mStrId_Line & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds one m2dema pair of Id_Devi and Id_Mach, with the same INSERT IGNORE rule as Deli.
    ''' </summary>
    Friend Class Dema
        Private Const TABLE As String = "m2dema"
        Private Const FIELDS As String = "`Id_Devi`,`Id_Mach`"

        Private mStrId_Devi As String
        Private mStrId_Mach As String

        Public Sub New(ByVal pStrId_Devi As String, ByVal pStrId_Mach As String)
            mStrId_Devi = pStrId_Devi
            mStrId_Mach = pStrId_Mach
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2dema (`Id_Devi`,`Id_Mach`) " & _
                                  "VALUES('" & mStrId_Devi & "','" & mStrId_Mach & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Link row in m2lili. Line.GetIdByDesc reads Id_Line1 as the parent line and Id_Line2 as the
    ''' child, so pStrId_Line1 is the parent.
    ''' </summary>
    Friend Class Lili
        Private Const TABLE As String = "m2lili"
        Private Const FIELDS As String = "`Id_Line1`,`Id_Line2`"

        Private mStrId_Line1 As String
        Private mStrId_Line2 As String

        Public Sub New(ByVal pStrId_Line1 As String, ByVal pStrId_Line2 As String)
            mStrId_Line1 = pStrId_Line1
            mStrId_Line2 = pStrId_Line2
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2lili (`Id_Line1`,`Id_Line2`) " & _
                                  "VALUES('" & mStrId_Line1 & "','" & mStrId_Line2 & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Link row in m2lima pairing a line with a machine. Mach.GetIdByDesc joins through this table
    ''' to find a machine by description within one line. A machine can therefore be matched again
    ''' only after its pair has been stored here.
    ''' </summary>
    Friend Class Lima
        Private Const TABLE As String = "m2lima"
        Private Const FIELDS As String = "`Id_Line`,`Id_Mach`"

        Private mStrId_Line As String
        Private mStrId_Mach As String

        ''' <summary>
        ''' Fields are assigned in a different order from the parameters, but each one still takes
        ''' its own argument.
        ''' </summary>
        Public Sub New(ByVal pStrId_Line As String, ByVal pStrId_Mach As String)
            mStrId_Mach = pStrId_Mach
            mStrId_Line = pStrId_Line
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2lima (`Id_Line`,`Id_Mach`) " & _
                                  "VALUES('" & mStrId_Line & "','" & mStrId_Mach & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Holds one m2line row. StoreDB either uses a known StrId_Line or looks one up by description
    ''' under a parent line, then writes the row with REPLACE.
    ''' </summary>
    Friend Class Line
        Private Const TABLE As String = "m2line"
        Private Const PARENT_TABLE As String = "m2lili"
        Private Const FIELDS As String = "`Id`,`Desc`,`EType`,`WBS`"
        ''' <summary>
        ''' Leave it Nothing or empty to make StoreDB resolve or allocate the id; GetIdByDesc then
        ''' overwrites it.
        ''' </summary>
        Public Property StrId_Line As String
        Private mStrDesc As String
        Private mIntEType As Integer
        ''' <summary>
        ''' Kept from the constructor when the id is resolved by description. When the id was given,
        ''' it is replaced from the stored row or computed.
        ''' </summary>
        Public Property StrWBS As String

        Public Property IntEType As Integer
            Get
                Return mIntEType
            End Get
            Set(ByVal value As Integer)
                mIntEType = value
            End Set
        End Property

        Public Sub New(ByVal pStrId_Line As String, ByVal pStrDesc As String, ByVal pIntEType As Integer, ByVal pStrWBS As String)
            StrId_Line = pStrId_Line
            mStrDesc = pStrDesc
            mIntEType = pIntEType
            StrWBS = pStrWBS
        End Sub

        ''' <summary>
        ''' Looks for a child of pStrId_Line, through m2lili, whose Desc equals mStrDesc. Exactly
        ''' one match reuses that id. Zero matches, several matches or a failed select all allocate
        ''' a new id with Alpha_Id_Next and set pBolNew. Example: two children with the same
        ''' description give a count of 2, so a new id is allocated. pBolNew is only ever set to
        ''' True, so the caller must start it False.
        ''' </summary>
        Friend Function GetIdByDesc(ByVal pStrDesc As String, ByVal pStrId_Line As String, ByRef pBolNew As Boolean, ByRef pStrMsg As String) As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                ' The two ? placeholders receive pStrId_Line and mStrDesc, in that order.
                If cEDB.DBSelect("SELECT `Id` FROM m2line,m2lili " & _
                                 "WHERE `Id`=`Id_Line2` " & _
                                 "AND `Id_Line1`=? " & _
                                 "AND `Desc`=?", vADataBase, pStrId_Line, mStrDesc) Then
                    If vADataBase.Count = 1 Then
                        StrId_Line = vADataBase(0)(0)
                    Else
                        ' Allocation draws from all of m2line, not only from children of this
                        ' parent, so the new id is unique across the whole table.
                        StrId_Line = Alpha_Id_Next(TABLE, "Id", pStrMsg)
                        pBolNew = True
                    End If
                Else
                    StrId_Line = Alpha_Id_Next(TABLE, "Id", pStrMsg)
                    pBolNew = True
                End If

                ' Alpha_Id_Next gives Nothing when it fails.
                Return StrId_Line IsNot Nothing
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in GetIdByDesc(" & ex.Source & ")"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' pStrId_Line is the parent line, used only when StrId_Line is empty. The result is True
        ''' once the REPLACE succeeds.
        ''' </summary>
        Friend Function StoreDB(ByVal pStrId_Line As String, ByRef pStrMsg As String) As Boolean
            Dim vBolNew As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                ' In VB, = Nothing on a String is also true for "", so an unset id and an empty id
                ' both take the lookup path.
                If StrId_Line = Nothing Then
                    ' On this path StrWBS is neither read nor computed; the row is written with
                    ' the WBS given to the constructor.
                    If Not GetIdByDesc(mStrDesc, pStrId_Line, vBolNew, pStrMsg) Then
                        Return False
                    End If
                Else
                    ' With a known id, the stored row's WBS wins over the constructor's. A missing
                    ' row or a failed select leaves StrWBS as it was.
                    If cEDB.DBSelect("SELECT `WBS` FROM m2line " & _
                                          "WHERE Id='" & StrId_Line & "'", vADataBase) Then
                        If vADataBase.Count = 1 Then
                            StrWBS = vADataBase(0)(0)
                        End If
                    End If
                    ' Also true when StrWBS is Nothing. A blank WBS gets the next two-character
                    ' top-level code: an existing maximum of 07 becomes 08. With no usable result
                    ' it stays 00.
                    If StrWBS = "" Then
                        StrWBS = "00"
                        If cEDB.DBSelect("SELECT MAX(`WBS`) FROM m2line " & _
                                          "WHERE LENGTH(`WBS`)=2", vADataBase) Then
                            If vADataBase.Count = 1 Then
                                ' CInt parses the stored text, and Format pads the result to at
                                ' least two digits, so 3 becomes 03.
                                StrWBS = Format(CInt(vADataBase(0)(0)) + 1, "00")
                            End If
                        End If
                    End If
                End If
                ' REPLACE makes this an insert for a new id and a full overwrite for an existing
                ' one. EType is appended as an integer; the three strings are bound to the ?
                ' marks.
                If cEDB.DBExecute("REPLACE INTO m2line (`Id`,`Desc`,`EType`,`WBS`) " & _
                                  "VALUES(?,?," & mIntEType & ",?)", StrId_Line, mStrDesc, StrWBS) Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Holds one m2mach row. StoreDB resolves the id by description within a line, then either
    ''' inserts a new machine at the end of the Order sequence or rewrites an existing one keeping
    ''' its Order. UpdateDB rewrites the row from the fields as they stand.
    ''' </summary>
    Friend Class Mach

        Private Const TABLE As String = "m2mach"
        Private Const PARENT_TABLE As String = "m2lima"
        Private Const FIELDS As String = "`Id`,`Order`,`Desc`,`Id_Calc`,`CycleT`,`MaxCycleT`,`CycleQ`,`Id_Unit`,`Opers`,`Resps`,`StShort`,`PrShort`,`LockRec`,`GenPStart`,`LimProdToSche`,`WBS`"

        Private mStrId_Mach As String
        ''' <summary>
        ''' Set only inside StoreDB, and 0 until then.
        ''' </summary>
        Private mIntOrder As Integer
        Private mStrDesc As String
        Private mStrUnit As String
        ''' <summary>
        ''' Always 10 from the constructor and written to Opers by every statement.
        ''' </summary>
        Private mIntOpers As Integer
        Private mStrId_Pers As String
        Private mStrWBS As String
        Private mSngCycleT As Single
        Private mSngMaxCycleT As Single
        Private mSngCycleQ As Single
        Private mIntStShort As Integer
        Private mIntPrShort As Integer
        Private mIntLockRec As Integer

        ''' <summary>
        ''' Writable, so a caller can change the cycle time between StoreDB and UpdateDB.
        ''' </summary>
        Friend Property SngCycleT() As Single
            Get
                Return mSngCycleT
            End Get
            Set(ByVal value As Single)
                mSngCycleT = value
            End Set
        End Property

        Public Property StrId_Mach As String
            Get
                Return mStrId_Mach
            End Get
            Set(ByVal value As String)
                mStrId_Mach = value
            End Set
        End Property

        Public Sub New(ByVal pStrId_Mach As String, ByVal pStrDesc As String, ByVal pStrUnit As String, ByVal pStrId_Pers As String, ByVal pStrWBS As String, ByVal pSngCycleT As Single, ByVal pSngMaxCycleT As Single, ByVal pSngCycleQ As Single, ByVal pIntStShort As Integer, ByVal pIntPrShort As Integer, ByVal pIntLockRec As Integer)
            StrId_Mach = pStrId_Mach
            mStrDesc = pStrDesc
            mStrUnit = pStrUnit
            mIntOpers = 10
            mStrId_Pers = pStrId_Pers
            mStrWBS = pStrWBS
            SngCycleT = pSngCycleT
            mSngMaxCycleT = pSngMaxCycleT
            mSngCycleQ = pSngCycleQ
            mIntStShort = pIntStShort
            mIntPrShort = pIntPrShort
            mIntLockRec = pIntLockRec
        End Sub

        ''' <summary>
        ''' Same rule as Line.GetIdByDesc, but through m2lima. One machine in pStrId_Line whose Desc
        ''' is mStrDesc reuses its id. None, several or a failed select allocates a new id from
        ''' m2mach and sets pBolNew.
        ''' </summary>
        Friend Function GetIdByDesc(ByVal pStrDesc As String, ByVal pStrId_Line As String, ByRef pBolNew As Boolean, ByRef pStrMsg As String) As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                If cEDB.DBSelect("SELECT `Id` FROM m2mach,m2lima " & _
                                 "WHERE `Id`=`Id_Mach` " & _
                                 "AND `Id_Line`=? " & _
                                 "AND `Desc`=?", vADataBase, pStrId_Line, mStrDesc) Then
                    If vADataBase.Count = 1 Then
                        StrId_Mach = vADataBase(0)(0)
                    Else
                        StrId_Mach = Alpha_Id_Next(TABLE, "Id", pStrMsg)
                        pBolNew = True
                    End If
                Else
                    StrId_Mach = Alpha_Id_Next(TABLE, "Id", pStrMsg)
                    pBolNew = True
                End If

                ' Alpha_Id_Next gives Nothing when it fails.
                Return StrId_Mach IsNot Nothing
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in GetIdByDesc(" & ex.Source & ")"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Always resolves the id by description first, so a StrId_Mach given to the constructor is
        ''' replaced by the lookup result. pStrId_Line is the line to search in.
        ''' </summary>
        Friend Function StoreDB(ByVal pStrId_Line As String, ByRef pStrMsg As String) As Boolean
            Dim vBolNew As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                If Not GetIdByDesc(mStrDesc, pStrId_Line, vBolNew, pStrMsg) Then
                    Return False
                Else
                    ' vBolNew starts False here, and only GetIdByDesc can set it.
                    If vBolNew Then
                        ' A new machine goes after the current highest Order, so a maximum of 12
                        ' gives 13. A failed lookup or one without exactly one row leaves 0.
                        If cEDB.DBSelect("SELECT MAX(`Order`) FROM m2mach", vADataBase) Then
                            If vADataBase.Count = 1 Then
                                mIntOrder = CInt(vADataBase(0)(0)) + 1
                            End If
                        End If
                        ' Values bind to the ? marks in order: Id, Desc, Id_Calc, Id_Unit, Resps,
                        ' WBS. So mStrUnit fills both Id_Calc and Id_Unit, and mStrId_Pers fills
                        ' Resps. GenPStart and LimProdToSche are fixed at 1.
                        If cEDB.DBExecute("INSERT IGNORE INTO m2mach (`Id`,`Order`,`Desc`,`Id_Calc`,`CycleT`,`MaxCycleT`,`CycleQ`,`Id_Unit`,`Opers`,`Resps`,`StShort`,`PrShort`,`LockRec`,`GenPStart`,`LimProdToSche`,`WBS`) " & _
                                          "VALUES(?," & _
                                                 mIntOrder & ",?,?," & _
                                                 ConvertToSQLDecimalSymbol(SngCycleT) & "," & _
                                                 ConvertToSQLDecimalSymbol(mSngMaxCycleT) & "," & _
                                                 ConvertToSQLDecimalSymbol(mSngCycleQ) & ",?," & _
                                                 mIntOpers & ",?," & _
                                                 mIntStShort & "," & _
                                                 mIntPrShort & "," & _
                                                 mIntLockRec & ",1,1,?)", _
                                                 StrId_Mach, mStrDesc, mStrUnit, mStrUnit, mStrId_Pers, mStrWBS) Then
                            ' For a new machine the method ends here. The REPLACE below runs only
                            ' for an existing one.
                            Return True
                        Else
                            pStrMsg = "Error in StoreDB(" & ToString() & ")"
                            Return False
                        End If
                    End If

                    ' An existing machine keeps its order.
                    If cEDB.DBSelect("SELECT `Order` FROM m2mach WHERE `Id`=?", vADataBase, StrId_Mach) Then
                        ' Reads row 0 without a count check, so a select that returns no rows
                        ' throws, and the Catch returns False.
                        mIntOrder = CInt(vADataBase(0)(0))
                    End If
                    ' Rewrites every column from the current fields and the Order just read. The
                    ' bindings match the INSERT above.
                    If cEDB.DBExecute("REPLACE INTO m2mach (`Id`,`Order`,`Desc`,`Id_Calc`,`CycleT`,`MaxCycleT`,`CycleQ`,`Id_Unit`,`Opers`,`Resps`,`StShort`,`PrShort`,`LockRec`,`GenPStart`,`LimProdToSche`,`WBS`) " & _
                                      "VALUES(?," & _
                                             mIntOrder & ",?,?," & _
                                             ConvertToSQLDecimalSymbol(SngCycleT) & "," & _
                                             ConvertToSQLDecimalSymbol(mSngMaxCycleT) & "," & _
                                             ConvertToSQLDecimalSymbol(mSngCycleQ) & ",?," & _
                                             mIntOpers & ",?," & _
                                             mIntStShort & "," & _
                                             mIntPrShort & "," & _
                                             mIntLockRec & ",1,1,?)", _
                                             StrId_Mach, mStrDesc, mStrUnit, mStrUnit, mStrId_Pers, mStrWBS) Then
                        Return True
                    End If

                    pStrMsg = "Error in StoreDB(" & ToString() & ")"
                    Return False
                End If
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the row from the fields with no lookup. StrId_Mach must already hold the right
        ''' id and mIntOrder the right Order, and only StoreDB on this same object sets them. On a
        ''' fresh object, Order 0 is written.
        ''' </summary>
        Friend Function UpdateDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("REPLACE INTO m2mach (`Id`,`Order`,`Desc`,`Id_Calc`,`CycleT`,`MaxCycleT`,`CycleQ`,`Id_Unit`,`Opers`,`Resps`,`StShort`,`PrShort`,`LockRec`,`GenPStart`,`LimProdToSche`,`WBS`) " & _
                                  "VALUES(?," & _
                                         mIntOrder & ",?,?," & _
                                         ConvertToSQLDecimalSymbol(SngCycleT) & "," & _
                                         ConvertToSQLDecimalSymbol(mSngMaxCycleT) & "," & _
                                         ConvertToSQLDecimalSymbol(mSngCycleQ) & ",?," & _
                                         mIntOpers & ",?," & _
                                         mIntStShort & "," & _
                                         mIntPrShort & "," & _
                                         mIntLockRec & ",1,1,?)", _
                                         StrId_Mach, mStrDesc, mStrUnit, mStrUnit, mStrId_Pers, mStrWBS) Then
                    Return True
                End If

                pStrMsg = "Error in UpdateDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in UpdateDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds an Id to m2macs with INSERT IGNORE; an Id already present is left as it is.
    ''' </summary>
    Friend Class Macs
        Private Const TABLE As String = "m2macs"
        Private Const FIELDS As String = "`Id`"

        Private mStrId_Mach As String

        Public Sub New(ByVal pStrId_Mach As String)
            mStrId_Mach = pStrId_Mach
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2macs (`Id`) " & _
                                  "VALUES('" & mStrId_Mach & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' The same single-column INSERT IGNORE pattern as Macs, for m2mtp1.
    ''' </summary>
    Friend Class TimingPlanBase
        Private Const TABLE As String = "m2mtp1"
        Private Const FIELDS As String = "`Id`"

        Private mStrId_Mtp1 As String

        Public Sub New(ByVal pStrId_Mtp1 As String)
            mStrId_Mtp1 = pStrId_Mtp1
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2mtp1 (`Id`) " & _
                                  "VALUES('" & mStrId_Mtp1 & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Holds an m2mtp2 row with cycle time, cycle quantity and calc id from the caller. It is
    ''' written with INSERT IGNORE, so an existing Id keeps its old cycle values.
    ''' </summary>
    Friend Class TimingPlan
        Private Const TABLE As String = "m2mtp2"
        Private Const FIELDS As String = "`Id`,`CycleT`,`CycleQ`,`NPCAuto`,`ActPct`,`Opers`,`Id_Calc`,`DisallowConf`"

        Private mStrId_Mtp2 As String
        Private mSngCycleT As Single
        Private mSngCycleQ As Single
        Private mIntNPCAuto As Integer
        Private mIntActPct As Integer
        Private mIntOpers As Integer
        Private mStrId_Calc As String
        Private mBytDisallowConf As Byte

        Public Sub New(ByVal pStrId_Mtp2 As String, ByVal pSngCycleT As Single, ByVal pSngCycleQ As Single, ByVal pStrId_Calc As String)
            mStrId_Mtp2 = pStrId_Mtp2
            mSngCycleT = pSngCycleT
            mSngCycleQ = pSngCycleQ
            ' Fixed defaults: NPCAuto 0, ActPct 100, Opers 10, DisallowConf 0.
            mIntNPCAuto = 0
            mIntActPct = 100
            mIntOpers = 10
            mStrId_Calc = pStrId_Calc
            mBytDisallowConf = 0
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                ' Id and Id_Calc are quoted, the cycle values go through
                ' ConvertToSQLDecimalSymbol, and the integer and byte fields are appended as they
                ' are.
                If cEDB.DBExecute("INSERT IGNORE INTO m2mtp2 (`Id`,`CycleT`,`CycleQ`,`NPCAuto`,`ActPct`,`Opers`,`Id_Calc`,`DisallowConf`) " & _
                                  "VALUES('" & mStrId_Mtp2 & "'," & _
                                         ConvertToSQLDecimalSymbol(mSngCycleT) & "," & _
                                         ConvertToSQLDecimalSymbol(mSngCycleQ) & "," & _
                                         mIntNPCAuto & "," & _
                                         mIntActPct & "," & _
                                         mIntOpers & ",'" & _
                                         mStrId_Calc & "'," & _
                                         mBytDisallowConf & ")") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds an m2peli pair of Id_Pers and Id_Line with INSERT IGNORE, so a colliding pair is
    ''' skipped.
    ''' </summary>
    Friend Class Peli
        Private Const TABLE As String = "m2peli"
        Private Const FIELDS As String = "`Id_Pers`,`Id_Line`"

        Private mStrId_Pers As String
        Private mStrId_Line As String

        Public Sub New(ByVal pStrId_Pers As String, ByVal pStrId_Line As String)
            mStrId_Pers = pStrId_Pers
            mStrId_Line = pStrId_Line
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2peli (`Id_Pers`,`Id_Line`) " & _
                                  "VALUES('" & mStrId_Pers & "','" & mStrId_Line & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds an m2pema pair of Id_Pers and Id_Mach with INSERT IGNORE, so a colliding pair is
    ''' skipped.
    ''' </summary>
    Friend Class Pema
        Private Const TABLE As String = "m2pema"
        Private Const FIELDS As String = "`Id_Pers`,`Id_Mach`"

        Private mStrId_Pers As String
        Private mStrId_Mach As String

        Public Sub New(ByVal pStrId_Pers As String, ByVal pStrId_Mach As String)
            mStrId_Pers = pStrId_Pers
            mStrId_Mach = pStrId_Mach
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2pema (`Id_Pers`,`Id_Mach`) " & _
                                  "VALUES('" & mStrId_Pers & "','" & mStrId_Mach & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds a person with INSERT IGNORE and bound values. A person already stored keeps the old
    ''' Name even when a different one is passed.
    ''' </summary>
    Friend Class Pers
        Private Const TABLE As String = "m2pers"
        Private Const FIELDS As String = "`Id`,`Name`"

        Private mStrId_Pers As String
        Private mStrName As String

        Public Sub New(ByVal pStrId_Pers As String, ByVal pStrName As String)
            mStrId_Pers = pStrId_Pers
            mStrName = pStrName
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("INSERT IGNORE INTO m2pers (`Id`,`Name`) " & _
                                  "VALUES(?,?)", mStrId_Pers, mStrName) Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Writes a product with REPLACE and bound values, so storing an existing product Id overwrites
    ''' its Desc.
    ''' </summary>
    Friend Class Prod
        Private Const TABLE As String = "m2prod"
        Private Const FIELDS As String = "`Id`,`Desc`"

        Private mStrId_Prod As String
        Private mStrDesc As String

        Public Sub New(ByVal pStrId_Prod As String, ByVal pStrDesc As String)
            mStrId_Prod = pStrId_Prod
            mStrDesc = pStrDesc
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("REPLACE INTO m2prod (`Id`,`Desc`) " & _
                                  "VALUES(?,?)", mStrId_Prod, mStrDesc) Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    Friend Class Tius
        Private Const TABLE As String = "m2tius"
        Private Const FIELDS As String = "`Id`,`Desc`"

        Private mStrId_Tius As String
        Private mStrDesc As String

        ''' <summary>
        ''' With no arguments the object describes the row with Id "0" and Desc PRODUCTION. Each
        ''' store resets that row's Desc through REPLACE.
        ''' </summary>
        Public Sub New(Optional ByVal pStrId_Tius As String = "0", Optional ByVal pStrDesc As String = "PRODUCTION")
            mStrId_Tius = pStrId_Tius
            mStrDesc = pStrDesc
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                If cEDB.DBExecute("REPLACE INTO m2tius (`Id`,`Desc`) " & _
                                  "VALUES('" & mStrId_Tius & "','" & mStrDesc & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds an m2tsio row with a plain INSERT. An Id that collides with an existing key makes the
    ''' insert fail instead of overwriting or being skipped, and StoreDB returns False.
    ''' </summary>
    Friend Class Tsio
        Private Const TABLE As String = "m2tsio"
        Private Const FIELDS As String = "`Id`,`MachDate`,`Id2`,`IO`,`Id_Prod`,`QT`,`Target`,`Ref`,`PN`,`QTPrev`,`Id_Sync`,`DueDate`,`Work`"

        Private mStrId As String
        Private mStrMachDate As String
        Private mStrId_Sche As String
        Private mStrId_Prod As String
        Private mSngTarget As Single
        Private mStrPN As String

        Public Sub New(ByVal pStrId As String, ByVal pStrMachDate As String, ByVal pStrId_Sche As String, ByVal pStrId_Prod As String, ByVal pSngTarget As Single, ByVal pStrPN As String)
            mStrId = pStrId
            mStrMachDate = pStrMachDate
            mStrId_Sche = pStrId_Sche
            mStrId_Prod = pStrId_Prod
            mSngTarget = pSngTarget
            mStrPN = pStrPN
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Try
                ' Id2 takes mStrId_Sche. IO is fixed at 1, QT and QTPrev at 0, and Ref, Id_Sync,
                ' DueDate and Work at empty strings. Only Target goes through
                ' ConvertToSQLDecimalSymbol.
                If cEDB.DBExecute("INSERT INTO m2tsio (`Id`,`MachDate`,`Id2`,`IO`,`Id_Prod`,`QT`,`Target`,`Ref`,`PN`,`QTPrev`,`Id_Sync`,`DueDate`,`Work`) " & _
                                  "VALUES('" & mStrId & "','" & mStrMachDate & "','" & mStrId_Sche & "',1,'" & mStrId_Prod & "',0," & ConvertToSQLDecimalSymbol(mSngTarget) & ",'','" & mStrPN & "',0,'','','')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Appends an m2tspf row recording a person going in or out, together with the resulting
    ''' comma-separated list of people present.
    ''' </summary>
    Friend Class PersonShiftLog
        Private Const TABLE As String = "m2tspf"
        Private Const FIELDS As String = "`Id`,`MachDate`,`Id_Pers`,`InOut`,`OperNames`,`Id_Author`,`Created`"

        Private mStrId As String
        Private mStrMachDate As String
        Private mStrId_Pers As String
        Private mSngInOut As Single
        ''' <summary>
        ''' Derived in StoreDB from the latest earlier row, not taken from the constructor. As a
        ''' field it carries over, so a repeat StoreDB whose select finds no row starts from the
        ''' previous result.
        ''' </summary>
        Private mStrOperNames As String
        Private mStrId_Author As String

        Public Sub New(ByVal pStrId As String, ByVal pStrMachDate As String, ByVal pStrId_Pers As String, ByVal pSngInOut As Single, ByVal pStrId_Author As String)
            mStrId = pStrId
            mStrMachDate = pStrMachDate
            mStrId_Pers = pStrId_Pers
            mSngInOut = pSngInOut
            mStrId_Author = pStrId_Author
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                ' The lower bound is mStrMachDate with its last 14 characters cut off. Any longer
                ' value starting with that prefix compares greater, so the search covers rows
                ' sharing the prefix up to and including this MachDate, newest first, with ties
                ' broken by the highest Id. A MachDate shorter than 14 characters gives Left a
                ' negative length, which throws, and the Catch returns False.
                If cEDB.DBSelect("SELECT `OperNames` FROM m2tspf " & _
                                 "WHERE  `MachDate` > '" & Left(mStrMachDate, mStrMachDate.Length - 14) & "' " & _
                                 "AND `MachDate` <= '" & mStrMachDate & "' " & _
                                 "ORDER BY MachDate DESC,Id DESC " & _
                                 "LIMIT 1", vADataBase) Then
                    If vADataBase.Count = 1 Then
                        mStrOperNames = vADataBase(0)(0)
                    End If
                End If
                ' Turns Nothing into "" so the Length test below cannot throw.
                If mStrOperNames Is Nothing Then
                    mStrOperNames = ""
                End If
                ' With no earlier list, an arrival (InOut > 0) starts the list with this person,
                ' and a departure leaves it empty.
                If mStrOperNames.Length = 0 Then
                    If mSngInOut > 0 Then
                        mStrOperNames = mStrId_Pers
                    Else
                        mStrOperNames = ""
                    End If
                Else
                    ' Example: the previous list is P1,P2. P3 with InOut 1 gives P1,P2,P3. P1 with
                    ' InOut 0 or below gives P2. P2 arriving again leaves P1,P2 unchanged, so an
                    ' arrival never adds an id twice.
                    Dim vAOperNames As List(Of String)
                    vAOperNames = Split(mStrOperNames, ",").ToList
                    If mSngInOut > 0 Then
                        If Not vAOperNames.Contains(mStrId_Pers) Then
                            vAOperNames.Add(mStrId_Pers)
                        End If
                    Else
                        If vAOperNames.Contains(mStrId_Pers) Then
                            ' List.Remove drops only the first occurrence of the id.
                            vAOperNames.Remove(mStrId_Pers)
                        End If
                    End If
                    ' Removing the last person joins an empty list into "".
                    mStrOperNames = Join(vAOperNames.ToArray, ",")
                End If

                ' Plain INSERT, with Created set to StrNow(). InOut is written inside quotes as
                ' the converted text.
                If cEDB.DBExecute("INSERT INTO m2tspf (`Id`,`MachDate`,`Id_Pers`,`InOut`,`OperNames`,`Id_Author`,`Created`) " & _
                                  "VALUES('" & mStrId & "','" & _
                                             mStrMachDate & "','" & _
                                             mStrId_Pers & "','" & _
                                             ConvertToSQLDecimalSymbol(mSngInOut) & "','" & _
                                             mStrOperNames & "','" & _
                                             mStrId_Author & "','" & _
                                             StrNow() & "')") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Adds a unit code to m2unit after the current highest Order and leaves an already stored unit
    ''' untouched.
    ''' </summary>
    Friend Class Unit
        Private Const TABLE As String = "m2unit"
        Private Const FIELDS As String = "`Id`,`Order`"

        Private mStrUnitCode As String
        Private mIntOrder As Integer

        Public Sub New(ByVal pStrUnitCode As String)
            mStrUnitCode = pStrUnitCode
        End Sub

        Friend Function StoreDB(ByRef pStrMsg As String) As Boolean
            Dim vADataBase As New List(Of List(Of String))
            Try
                ' The next Order is MAX(Order)+1, so a highest of 2 gives 3. A failed select, or
                ' one without exactly one row, leaves mIntOrder at its current value, which is 0
                ' on a fresh object.
                If cEDB.DBSelect("SELECT MAX(`Order`) FROM m2unit", vADataBase) Then
                    If vADataBase.Count = 1 Then
                        mIntOrder = CInt(vADataBase(0)(0)) + 1
                    End If
                End If
                ' INSERT IGNORE: an existing unit code keeps its Order, and the value computed
                ' above is discarded.
                If cEDB.DBExecute("INSERT IGNORE INTO m2unit (`Id`,`Order`) " & _
                                  "VALUES ('" & mStrUnitCode & "'," & mIntOrder & ")") Then
                    Return True
                End If

                pStrMsg = "Error in StoreDB(" & ToString() & ")"
                Return False
            Catch ex As Exception
                pStrMsg = "Error " & ex.Message & " in StoreDB(" & ex.Source & ")"
                Return False
            End Try
        End Function
    End Class


End Class
