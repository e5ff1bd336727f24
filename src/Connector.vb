' Converts a parsed BC3 budget document into database records. Import parses a file into the
' shared mBDC3 document, and Store must run after it. Store opens the ODBC database, stores the
' document currency, walks the concept tree from its root and commits only if every step reports
' success. AreaCreate recurses through chapter concepts, creating one line per chapter with a
' dotted WBS code, and hands each type-0 non-chapter child to ProcessCreate. ProcessCreate creates
' a machine, schedule task, resources and assignments for each measurement line. Line, machine and
' person ids are gathered in lists threaded through the recursion, and RelationCreate then
' cross-links them.
Imports lorlenexM2DataBase.M2DataBase
Imports valreTor.Bc3Document

Public Class Connector
    Implements IConnector, IDisposable

    Const CLASS_NAME As String = "Connector"

    ''' <summary>
    ''' Parsed document filled by Import and read by every Store step, including the FindConcepto
    ''' lookups that resolve child codes.
    ''' </summary>
    Dim mBDC3 As New Bc3Document
    ''' <summary>
    ''' Connection opened and closed by Store; the schedule queries and inserts in ScheCreate also
    ''' run on it, and Dispose releases it.
    ''' </summary>
    Dim mEDB As New OdbcDatabase(True)
    Dim mORM As New EntityMapper(mEDB)

    ''' <summary>
    ''' Text trace appended to by AreaCreate, ProcessCreate, CalculateTime and AssignmentCreate, and
    ''' returned by AsString; nothing here clears it, so repeated Store calls keep extending it.
    ''' </summary>
    Dim mAsString As String
    ''' <summary>
    ''' Production time-use defaults stored by ResultCreate; the id also suffixes timing plan keys,
    ''' so machine "M7" gets base key "M7-0".
    ''' </summary>
    Dim mStrDefault_TUProduction_Description As String = "PRODUCTION"
    Dim mStrDefault_TUProduction_Id As String = "0"
    Dim mStrDefault_Id_Unit As String = "Pieces"
    Dim mIntNotifications_Every_Secs As Integer = 604800
    ''' <summary>
    ''' Lock, monitor and short-status values passed unchanged to every machine ProcessCreate
    ''' creates, except the monitor value, which is divided by 1000 first, so 20000 becomes 20.
    ''' </summary>
    Dim mIntDefault_LockRec As Integer = 10080
    Dim mIntMonCheckStatusEv As Integer = 20000
    Dim mIntStShort As Integer = 300

    '#####################################################################################################################################################################################

    Public Function Import(ByVal pStrFileName As String, ByRef pStrMsg As String) As Boolean Implements IConnector.Import
        Try
            ' Returns the parser's own result; pStrMsg is set only when parsing throws, so a False
            ' result without an exception leaves the caller's message untouched.
            Import = mBDC3.ParseFile(pStrFileName)

        Catch ex As Exception
            pStrMsg = "Error in Connector.Import"
            Import = False
        End Try
    End Function

    ''' <summary>
    ''' The implicit return variable Store starts False, so any failed step leaves it False and the
    ''' step's message is reported through lStrMsg.
    ''' </summary>
    Public Function Store(ByVal pStrDBServer As String, ByVal pStrDBPort As String, ByVal pStrDBUser As String, ByVal pStrDBPass As String, ByVal pStrCompanyId As String, ByVal pStrId_Pers As String, ByVal pStrId_Devi As String,
                          ByVal pStrProjectCode As String, ByVal pStrProjectDate As String, ByRef pStrMsg As String) As Boolean Implements IConnector.Store
        Dim lStrLineList As New List(Of String)
        Dim lStrMachList As New List(Of String)
        Dim lStrPersList As New List(Of String)

        Dim lStrMsg As String = ""

        mEDB.DatabaseOpen(pStrDBServer, pStrDBPort, pStrDBUser, pStrDBPass, pStrCompanyId)

        ' Each stage runs only if the one before succeeded, and the commit happens only when all
        ' three pass.
        If ProjectCreate(mBDC3.Coeficientes.StrDivisa, lStrMsg) Then
            ' Parent "*" and an empty WBS make AreaCreate treat the root concept as the project
            ' line; the three lists are filled during the recursion.
            If AreaCreate(mBDC3.Raiz, "*", "", pStrId_Devi, pStrId_Pers, mBDC3.Coeficientes.StrDivisa, lStrLineList, lStrMachList, lStrPersList, pStrProjectCode, pStrProjectDate, lStrMsg) Then
                If RelationCreate(lStrLineList, lStrMachList, lStrPersList, lStrMsg) Then
                    ' The commit result itself becomes the return value, so a failed commit also
                    ' reports an error.
                    Store = mEDB.DBCommit
                End If
            End If
        End If

        ' Closed whether or not the stages succeeded; an exception escaping RelationCreate would
        ' skip this line, since it has no handler.
        mEDB.DatabaseClose()

        If Not Store Then
            pStrMsg = "Error in Connector.StoreDB: " & lStrMsg
        End If

    End Function

    ''' <summary>
    ''' Before any Store call the field is Nothing, which is returned as is.
    ''' </summary>
    Public Function AsString() As String Implements IConnector.AsString
        Try
            Return mAsString

        Catch ex As Exception
            Return "Error " & ex.Message & " in Connector.AsString(" & ex.Source & ")"

        End Try
    End Function

    '#####################################################################################################################################################################################

    Private Function ProjectCreate(ByVal pStrCurrencyCode As String, ByRef pStrMsg As String) As Boolean
        Try
            ' The currency is stored with a factor of 1, then reused as code, description and
            ' currency of the Coty record.
            Dim lLocalOBJ_Curr As New EntityMapper.Curr(pStrCurrencyCode, 1)
            If Not lLocalOBJ_Curr.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Coty As New EntityMapper.Coty(pStrCurrencyCode, pStrCurrencyCode, pStrCurrencyCode)
            Return lLocalOBJ_Coty.StoreDB(pStrMsg)

        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " in Connector.ProjectCreate(" & ex.Source & ")"
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Creates the line for one chapter concept, links it to its parent, device and person, then
    ''' recurses into chapter children and builds processes for type-0 children. Child WBS codes are
    ''' the line's WBS plus "." and the child's 1-based position padded to two digits. The lists are
    ''' shared by reference across the whole recursion.
    ''' </summary>
    Private Function AreaCreate(ByVal pConcepto As BDC3Concepto, ByVal pStrParent As String, ByVal pStrWBS As String,
                               ByVal pStrId_Devi As String, ByVal pStrId_Pers As String, ByVal pStrId_Curr As String,
                               ByRef pStrLineList As List(Of String), ByRef pStrMachList As List(Of String), ByRef pStrPersList As List(Of String),
                               ByVal pStrProjectCode As String, ByVal pStrProjectDate As String,
                               ByRef pStrMsg As String) As Boolean

        Dim lIntEType As Integer
        Dim lIntFor As Integer
        Dim lLocalOBJ_Task As Bc3Document.BDC3Concepto
        Dim lLocalOBJ_Line As EntityMapper.Line

        ' Only the root, called with "*", gets the project code as its id and plain summary text,
        ' and starts with entity type 1.
        If pStrParent = "*" Then
            lIntEType = 1
            lLocalOBJ_Line = New EntityMapper.Line(pStrProjectCode, pConcepto.StrResumen, lIntEType, pStrWBS)
            If Not lLocalOBJ_Line.StoreDB(pStrParent, pStrMsg) Then
                Return False
            End If
        Else
            ' Non-root lines pass no id and take code plus summary as text; lIntEType is still 0
            ' here, so a chapter line starts as type 0.
            lLocalOBJ_Line = New EntityMapper.Line(Nothing, pConcepto.StrCodigo() & " " & pConcepto.StrResumen, lIntEType, pStrWBS)
            If Not lLocalOBJ_Line.StoreDB(pStrParent, pStrMsg) Then
                Return False
            End If
        End If
        ' The id is read from StrId_Line after StoreDB; it is used as the parent of every child
        ' line and process below.
        pStrLineList.Add(lLocalOBJ_Line.StrId_Line)

        ' Trace entry marked [A] for an area line, e.g. ".01 <id> C01 Foundations [A]".
        mAsString = mAsString & vbCrLf & pStrWBS & " " & lLocalOBJ_Line.StrId_Line & " " & pConcepto.StrCodigo() & " " & pConcepto.StrResumen & " [A]" & vbCrLf

        Try
            ' Root lines are linked under the "*" parent, other lines under the caller's line id.
            Dim lLocalOBJ_Lili As New EntityMapper.Lili(pStrParent, lLocalOBJ_Line.StrId_Line)
            If Not lLocalOBJ_Lili.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Deli As New EntityMapper.Deli(pStrId_Devi, lLocalOBJ_Line.StrId_Line)
            If Not lLocalOBJ_Deli.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Peli As New EntityMapper.Peli(pStrId_Pers, lLocalOBJ_Line.StrId_Line)
            If Not lLocalOBJ_Peli.StoreDB(pStrMsg) Then
                Return False
            End If

            ' Child order sets the WBS: if the line's StrWBS is ".01", its third child gets
            ' ".01.03".
            For lIntFor = 0 To pConcepto.Hijos.Count - 1
                lLocalOBJ_Task = mBDC3.FindConcepto(pConcepto.Hijos(lIntFor).StrCodigo, "")

                ' Only concepts whose class is "Capitulo" become sub-lines; any failure in the
                ' subtree aborts the whole walk.
                If lLocalOBJ_Task.StrClase = "Capitulo" Then
                    If Not AreaCreate(lLocalOBJ_Task, lLocalOBJ_Line.StrId_Line, lLocalOBJ_Line.StrWBS & "." & Format(lIntFor + 1, "00"), pStrId_Devi, pStrId_Pers, pStrId_Curr, pStrLineList, pStrMachList, pStrPersList, pStrProjectCode, pStrProjectDate, pStrMsg) Then
                        Return False
                    End If
                    ' Having any chapter child marks this line as type 1, which the check after
                    ' the loop persists.
                    lIntEType = 1
                Else
                    ' Non-chapter children of any type other than 0 are skipped here; they are
                    ' reached only as components of a process.
                    If (lLocalOBJ_Task.BytTipo = 0) Then
                        If Not ProcessCreate(lLocalOBJ_Line.StrId_Line, lLocalOBJ_Task, pConcepto, lLocalOBJ_Line.StrWBS & "." & Format(lIntFor + 1, "00"), pStrId_Devi, pStrId_Pers, pStrId_Curr, pStrMachList, pStrPersList, pStrProjectDate, pStrMsg) Then
                            Return False
                        End If
                    End If
                End If
            Next

            ' The line is stored a second time, with its own id as the parent argument, only when
            ' its type changed during the loop.
            If lLocalOBJ_Line.IntEType <> lIntEType Then
                lLocalOBJ_Line.IntEType = lIntEType
                If Not lLocalOBJ_Line.StoreDB(lLocalOBJ_Line.StrId_Line, pStrMsg) Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " in Connector.AreaCreate(" & ex.Source & ")"
            Return False

        End Try
    End Function

    ''' <summary>
    ''' For each measurement line of the concept, creates one machine with its schedule task,
    ''' results, resources and two passes of assignments. All quantities come from the first
    ''' measurement, Mediciones(0). pConceptoParent is the enclosing chapter and is not otherwise
    ''' read here.
    ''' </summary>
    Private Function ProcessCreate(ByVal pStrId_Line As String, ByVal pConcepto As BDC3Concepto, ByVal pConceptoParent As BDC3Concepto, ByVal pStrWBS As String,
                                   ByVal pStrId_Devi As String, ByVal pStrId_Pers As String, ByVal pStrId_Curr As String,
                                   ByRef pStrMachList As List(Of String), ByRef pStrPersList As List(Of String),
                                   ByVal pStrProjectDate As String,
                                   ByRef pStrMsg As String) As Boolean

        Dim lIntMedicion, lIntDescomposicion As Integer
        Dim lStrMachWBS As String
        Dim lStrProcessId, lDescription As String
        Dim lLocalOBJ_Mach As EntityMapper.Mach
        Dim lLocalOBJ_Task As Bc3Document.BDC3Concepto
        Dim lIntLastLinea As Integer
        Dim lStrId_Sche As String = Nothing
        Try
            ' The unit record is stored first, and Calc reuses the unit string for all four of its
            ' fields.
            Dim lLocalOBJ_Unit As New EntityMapper.Unit(pConcepto.StrUnidad)
            If Not lLocalOBJ_Unit.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Calc As New EntityMapper.Calc(pConcepto.StrUnidad, pConcepto.StrUnidad, pConcepto.StrUnidad, pConcepto.StrUnidad)
            If Not lLocalOBJ_Calc.StoreDB(pStrMsg) Then
                Return False
            End If

            ' With no measurement lines the bound stays 0, so the loop still runs once; with three
            ' lines it runs for indices 0 to 2.
            If (pConcepto.Mediciones(0).Lineas.Count = 0) Then
                lIntLastLinea = pConcepto.Mediciones(0).Lineas.Count
            Else
                lIntLastLinea = pConcepto.Mediciones(0).Lineas.Count - 1
            End If
            For lIntMedicion = 0 To lIntLastLinea
                ' Machine WBS appends the 1-based line index, e.g. ".01.02" and index 0 give
                ' ".01.02.01".
                lStrMachWBS = pStrWBS & "." & Format(lIntMedicion + 1, "00")

                lDescription = pConcepto.StrCodigo() & " " & pConcepto.StrResumen
                ' The line's comment is appended only when there are several lines, since
                ' otherwise the line and the whole measurement coincide.
                If pConcepto.Mediciones(0).Lineas.Count > 1 Then
                    lDescription = lDescription & ". " & pConcepto.Mediciones(0).Lineas(lIntMedicion).StrComentario
                End If

                mAsString = mAsString & vbCrLf & lStrMachWBS & " " & lStrProcessId & " " & lDescription & " [P]" & " Target: " & pConcepto.Mediciones(0).SngMedicionTotal & " Unit: " & pConcepto.StrUnidad & vbCrLf

                Dim lSngQty As Single
                ' With several lines each machine targets its own line total; with one or no lines
                ' it targets the measurement total.
                If (pConcepto.Mediciones(0).Lineas.Count > 1) Then
                    lSngQty = pConcepto.Mediciones(0).Lineas(lIntMedicion).SngLineaMedicionTotal
                Else
                    lSngQty = pConcepto.Mediciones(0).SngMedicionTotal
                End If

                ' Seconds computed from the labour components for this line; the same value drives
                ' the machine, results, task due date and assignments.
                Dim lSngTiempo As Single = CalculateTime(pConcepto, lIntMedicion, pStrMsg)

                lLocalOBJ_Mach = New EntityMapper.Mach(Nothing, lDescription, pConcepto.StrUnidad, pStrId_Pers, lStrMachWBS, lSngTiempo, 0, lSngQty, mIntStShort, CInt(mIntMonCheckStatusEv / 1000), mIntDefault_LockRec)
                ' The machine is stored under this process's parent line, and its id is read back
                ' for all the links that follow.
                If Not lLocalOBJ_Mach.StoreDB(pStrId_Line, pStrMsg) Then
                    Return False
                End If
                pStrMachList.Add(lLocalOBJ_Mach.StrId_Mach)

                Dim lLocalOBJ_Macs As New EntityMapper.Macs(lLocalOBJ_Mach.StrId_Mach)
                If Not lLocalOBJ_Macs.StoreDB(pStrMsg) Then
                    Return False
                End If

                Dim lLocalOBJ_Lima As New EntityMapper.Lima(pStrId_Line, lLocalOBJ_Mach.StrId_Mach)
                If Not lLocalOBJ_Lima.StoreDB(pStrMsg) Then
                    Return False
                End If

                Dim lLocalOBJ_Pema As New EntityMapper.Pema(pStrId_Pers, lLocalOBJ_Mach.StrId_Mach)
                If Not lLocalOBJ_Pema.StoreDB(pStrMsg) Then
                    Return False
                End If

                Dim lLocalOBJ_Dema As New EntityMapper.Dema(pStrId_Devi, lLocalOBJ_Mach.StrId_Mach)
                If Not lLocalOBJ_Dema.StoreDB(pStrMsg) Then
                    Return False
                End If

                If Not ResultCreate(lLocalOBJ_Mach.StrId_Mach, pConcepto, lSngTiempo, lSngQty, pStrMsg) Then
                    Return False
                End If

                ' The machine id followed by the project date. Later code strips the last 14
                ' characters to recover the id and parses them as a date, so the project date is
                ' expected to be a 14-character timestamp.
                Dim lStrMachDate As String = lLocalOBJ_Mach.StrId_Mach & pStrProjectDate

                mAsString = mAsString & "Sche Create Time: " & lSngTiempo & vbCrLf
                ' Step selection: one line with zero length, width and height gives step 0; other
                ' lines give the 1-based index, so three lines give steps 1, 2 and 3; no lines
                ' gives step 0 through the index.
                If (pConcepto.Mediciones(0).Lineas.Count > 0) Then
                    If (pConcepto.Mediciones(0).Lineas.Count = 1 And pConcepto.Mediciones(0).Lineas(lIntMedicion).SngLongitud = 0 And pConcepto.Mediciones(0).Lineas(lIntMedicion).SngLatitud = 0 And pConcepto.Mediciones(0).Lineas(lIntMedicion).SngAltura = 0) Then
                        ' lStrId_Sche is filled by ScheCreate. When a matching task already exists
                        ' it is left unchanged, so the assignments then use the previously held
                        ' value.
                        If Not ScheCreate(lLocalOBJ_Mach.StrId_Mach, pConcepto, Nothing, lIntMedicion, 0, lStrMachWBS, pStrId_Devi, pStrId_Pers, lSngTiempo, lStrId_Sche, lStrMachDate, lSngQty, lDescription, pStrMsg) Then
                            Return False
                        End If
                    Else
                        If Not ScheCreate(lLocalOBJ_Mach.StrId_Mach, pConcepto, Nothing, lIntMedicion, lIntMedicion + 1, lStrMachWBS, pStrId_Devi, pStrId_Pers, lSngTiempo, lStrId_Sche, lStrMachDate, lSngQty, lDescription, pStrMsg) Then
                            Return False
                        End If
                    End If
                Else
                    If Not ScheCreate(lLocalOBJ_Mach.StrId_Mach, pConcepto, Nothing, lIntMedicion, lIntMedicion, lStrMachWBS, pStrId_Devi, pStrId_Pers, lSngTiempo, lStrId_Sche, lStrMachDate, lSngQty, lDescription, pStrMsg) Then
                        Return False
                    End If
                End If

                ' First pass: each component's resource record is created before its "in"
                ' assignment, which needs the resource.
                For lIntDescomposicion = 0 To pConcepto.Hijos.Count - 1
                    lLocalOBJ_Task = mBDC3.FindConcepto(pConcepto.Hijos(lIntDescomposicion).StrCodigo, "")
                    mAsString = mAsString & Space(Len(lStrMachWBS) + 1) &
                    lLocalOBJ_Task.StrCodigo() & " " & pConcepto.StrCodigo() & " " & "Factor: " & pConcepto.Hijos(lIntDescomposicion).SngFactor & " Rendimiento: " & pConcepto.Hijos(lIntDescomposicion).SngRendimiento & " Unidad: " & lLocalOBJ_Task.StrUnidad & vbCrLf

                    '                    #RESOURCE INSERT (CREATE CONDITION)
                    If Not ResourceCreate(lLocalOBJ_Task, lLocalOBJ_Mach.StrId_Mach, pStrId_Devi, pStrId_Pers, pStrId_Curr, pStrPersList, pStrMsg) Then
                        Return False
                    End If

                    mAsString = mAsString & "Assignment Create Time: " & lSngTiempo & vbCrLf
                    If Not AssignmentCreate(lLocalOBJ_Task, pConcepto, lIntDescomposicion, lIntMedicion, lStrId_Sche, lStrMachDate, pStrId_Devi, pStrId_Pers, lSngTiempo, True, pStrMsg) Then
                        Return False
                    End If
                Next
                ' Second pass writes the "out" assignments, only after every component of this
                ' line has its resource and first-pass assignment.
                For lIntDescomposicion = 0 To pConcepto.Hijos.Count - 1
                    lLocalOBJ_Task = mBDC3.FindConcepto(pConcepto.Hijos(lIntDescomposicion).StrCodigo, "")

                    '                    #ASSIGNMENT INSERT (CREATE CONDITION)
                    If Not AssignmentCreate(lLocalOBJ_Task, pConcepto, lIntDescomposicion, lIntMedicion, lStrId_Sche, lStrMachDate, pStrId_Devi, pStrId_Pers, lSngTiempo, False, pStrMsg) Then
                        Return False
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " in Connector.ProcessCreate(" & ex.Source & ")"
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Seconds of work for one measurement line, derived from labour components (types 1 and 2)
    ''' measured in "h" or "jor". The time is assigned, not summed, so the last matching component
    ''' wins, and the result is 0 when none match. Example: performance 0.5, line total 10 and
    ''' factor 1 give 0.5 * 3600 * 10 / 1 = 18000 s.
    ''' </summary>
    Private Function CalculateTime(ByVal pConcepto As BDC3Concepto, ByVal pIntLinea As Integer, ByRef pStrMsg As String) As Single
        Dim lIntDescomposicion As Integer
        Dim lLocalOBJ_Task As BDC3Concepto
        Dim lSngTime As Single

        mAsString = mAsString & "Calculate Time" & vbCrLf
        For lIntDescomposicion = 0 To pConcepto.Hijos.Count - 1
            lLocalOBJ_Task = mBDC3.FindConcepto(pConcepto.Hijos(lIntDescomposicion).StrCodigo, "")
            If (lLocalOBJ_Task.BytTipo = 1 Or lLocalOBJ_Task.BytTipo = 2) AndAlso
               (lLocalOBJ_Task.StrUnidad = "h" Or lLocalOBJ_Task.StrUnidad = "jor") Then
                mAsString = mAsString & "Rendimiento: " & pConcepto.Hijos(lIntDescomposicion).SngRendimiento & ", Medicion: " & LineaTotal(pConcepto, pIntLinea) & ", Factor: " & pConcepto.Hijos(lIntDescomposicion).SngFactor & vbCrLf
                lSngTime = pConcepto.Hijos(lIntDescomposicion).SngRendimiento * 3600 * LineaTotal(pConcepto, pIntLinea) / pConcepto.Hijos(lIntDescomposicion).SngFactor
                ' Labour measured in days ("jor") works 8 hours a day, so 18000 s becomes 144000 s.
                If lLocalOBJ_Task.StrUnidad = "jor" Then lSngTime = lSngTime * 8
                mAsString = mAsString & "Time Calculate: " & lSngTime & vbCrLf

            End If
        Next

        Return lSngTime
    End Function

    ''' <summary>
    ''' The total of measurement line pIntLinea. A measurement with no lines counts as its one line,
    ''' holding the measurement's total.
    ''' </summary>
    Private Function LineaTotal(ByVal pConcepto As BDC3Concepto, ByVal pIntLinea As Integer) As Single
        If pConcepto.Mediciones(0).Lineas.Count = 0 Then
            Return pConcepto.Mediciones(0).SngMedicionTotal
        End If
        Return pConcepto.Mediciones(0).Lineas(pIntLinea).SngLineaMedicionTotal
    End Function

    ''' <summary>
    ''' Stores the catalogue records for one component concept, chosen by type. Type 0 in "%"
    ''' becomes a Coty in the project currency. Types 1 and 2 become a person with a cost from the
    ''' first price. Other type-0 concepts and type 3 become a product with a cost. Any other type
    ''' stores nothing and still returns True.
    ''' </summary>
    Private Function ResourceCreate(ByVal pConcepto As BDC3Concepto, ByVal pStrId_Process As String, ByVal pStrId_Devi As String, ByVal pStrId_Pers As String, ByVal pStrId_Curr As String, ByRef pStrPersList As List(Of String), ByRef pStrMsg As String) As Boolean

        Try
            ' The "%" test must come first; otherwise a type-0 percentage would fall into the
            ' product branch below.
            If pConcepto.BytTipo = 0 And pConcepto.StrUnidad = "%" Then
                Dim lLocalOBJ_Coty As New EntityMapper.Coty(pConcepto.StrCodigo(), pConcepto.StrUnidad, pStrId_Curr)
                Return lLocalOBJ_Coty.StoreDB(pStrMsg)
            ElseIf pConcepto.BytTipo = 1 Or pConcepto.BytTipo = 2 Then   'Pers: Mano de Obra, Rendimientos
                Dim lLocalOBJ_Pers As New EntityMapper.Pers(pConcepto.StrCodigo(), pConcepto.StrResumen)
                If Not lLocalOBJ_Pers.StoreDB(pStrMsg) Then
                    Return False
                End If
                ' Person codes are collected for RelationCreate; duplicates across processes are
                ' removed there.
                pStrPersList.Add(pConcepto.StrCodigo())

                Dim lLocalOBJ_Come As New EntityMapper.Come(pConcepto.StrCodigo(), mBDC3.Coeficientes.StrDivisa, pConcepto.SngPrecios(0), pConcepto.StrUnidad)
                If Not lLocalOBJ_Come.StoreDB(pStrMsg) Then
                    Return False
                End If

            ElseIf pConcepto.BytTipo = 0 Or pConcepto.BytTipo = 3 Then   'Materiales, Maquinaria, Produccion: EDB Product list
                Dim lLocalOBJ_Prod As New EntityMapper.Prod(pConcepto.StrCodigo(), pConcepto.StrResumen)
                If Not lLocalOBJ_Prod.StoreDB(pStrMsg) Then
                    Return False
                End If

                Dim lLocalOBJ_Comd As New EntityMapper.Comd(pConcepto.StrCodigo(), mBDC3.Coeficientes.StrDivisa, pConcepto.SngPrecios(0), pConcepto.StrUnidad)
                If Not lLocalOBJ_Comd.StoreDB(pStrMsg) Then
                    Return False
                End If
            End If
            Return True

        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " in Connector.ResourceCreate(" & ex.Source & ") processing Resource: Nothing"
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Records the concept as a product and stores the production time use, then a timing plan base
    ''' keyed "&lt;machine&gt;-0". A timing plan keyed with the concept code and the current time
    ''' holds the cycle time in seconds, the quantity and the unit.
    ''' </summary>
    Private Function ResultCreate(ByVal pStrId_Mach As String, ByVal pConcepto As BDC3Concepto, ByVal pSngCycleT As Single, ByVal pSngCycleQ As Single, ByRef pStrMsg As String) As Boolean

        Try

            Dim lLocalOBJ_Prod As New EntityMapper.Prod(pConcepto.StrCodigo(), pConcepto.StrResumen)
            If Not lLocalOBJ_Prod.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Tius As New EntityMapper.Tius(mStrDefault_TUProduction_Id, mStrDefault_TUProduction_Description)
            If Not lLocalOBJ_Tius.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Mtp1 As New EntityMapper.TimingPlanBase(pStrId_Mach & "-" & mStrDefault_TUProduction_Id)
            If Not lLocalOBJ_Mtp1.StoreDB(pStrMsg) Then
                Return False
            End If

            Dim lLocalOBJ_Mtp2 As New EntityMapper.TimingPlan(pStrId_Mach & "-" & mStrDefault_TUProduction_Id & "-" & pConcepto.StrCodigo() & "-" & Utils.StrNow, pSngCycleT, pSngCycleQ, pConcepto.StrUnidad)
            If Not lLocalOBJ_Mtp2.StoreDB(pStrMsg) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " In Connector.ResultCreate(" & ex.Source & ")"
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Escapes text for the quoted SQL literals in ScheCreate: backslashes and single quotes are
    ''' doubled, so a'b\c becomes a''b\\c, and Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlText(ByVal pStrValue As String) As String
        If pStrValue Is Nothing Then
            Return ""
        End If
        Return pStrValue.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Inserts one schedule task for a machine, unless a task with the same order id and step
    ''' already exists for that machine. pStrId_Sche returns the new task id for the assignments
    ''' that follow. Due date and processing time both derive from pSngTime.
    ''' </summary>
    Private Function ScheCreate(ByVal pStrId_Mach As String, ByVal pConcepto As BDC3Concepto, ByVal pConceptoParent As BDC3Concepto, ByVal pIntLinea As Integer, ByVal pIntStep As Integer, ByVal pStrWBS As String, ByVal pStrId_Devi As String, ByVal pStrId_Pers As String, ByVal pSngTime As Single, ByRef pStrId_Sche As String, ByVal pStrMachDate As String, ByVal pSngTarget As Single, ByVal pStrDesc As String, ByRef pStrMsg As String) As Boolean
        Dim lStrId_Process As String

        lStrId_Process = pConcepto.StrCodigo()

        Dim lStrDate As String = Utils.StrNow
        Dim lDsPartList, lDsScheList As New List(Of List(Of String))
        Dim lStrId_ParentTask As String = ""

        Try

            ' The machine id is matched by dropping the 14-character date suffix from MachDate; a
            ' True result is taken as "task exists", and no row is inserted.
            If mEDB.DBSelect("SELECT OrderId,Step FROM m2sche WHERE OrderId='" & SqlText(lStrId_Process) & "' AND Step='" & pIntStep & "' AND LEFT(MachDate,CHAR_LENGTH(MachDate)-14)='" & SqlText(pStrId_Mach) & "'", lDsScheList) Then
                Return True
            End If

            ' ProcessCreate always passes Nothing, so the parent task id stays empty on those
            ' calls.
            If Not pConceptoParent Is Nothing Then
                If mEDB.DBSelect("SELECT Id,OrderId FROM m2sche WHERE OrderId='" & SqlText(pConceptoParent.StrCodigo()) & "'", lDsPartList) Then
                    lStrId_ParentTask = lDsPartList(0)(0)
                End If
            End If

            ' Task id is the creation timestamp, a sequence value and the device id concatenated.
            pStrId_Sche = lStrDate & Utils.SeqId() & pStrId_Devi

            ' Due date is the machine date plus pSngTime seconds, e.g. 18000 s adds five hours; a
            ' zero time adds one whole day instead.
            Dim lDatCaleDate As Date = Utils.ToDate(Right(pStrMachDate, 14))
            If pSngTime = 0 Then
                lDatCaleDate = DateAdd(DateInterval.Day, 1, lDatCaleDate)
            Else
                lDatCaleDate = DateAdd(DateInterval.Second, pSngTime, lDatCaleDate)
            End If
            Dim lStrDueDate As String = Utils.FormatYYYYMMDDhhmmss(lDatCaleDate)

            ' ProcessingTime is stored in hours, so 18000 s becomes 5. Step is written as quoted
            ' text and Id_Sche holds the parent task id. Any False from DBExecute fails the whole
            ' process.
            If Not mEDB.DBExecute("INSERT INTO m2sche " & _
                            "(`Id`," & _
                            "`MachDate`," & _
                            "`OrderId`," & _
                            "`id_prod`," & _
                            "`QT`," & _
                            "`Target`," & _
                            "`SetupTime`," & _
                            "`ProcessingTime`," & _
                            "`TeardownTime`," & _
                            "`DueDate`," & _
                            "`Status`," & _
                            "`Started`," & _
                            "`Ended`," & _
                            "`Comment`," & _
                            "`Ref`," & _
                            "`Id_Author`," & _
                            "`Created`," & _
                            "`Id_Mod`," & _
                            "`Modified`," & _
                            "`Link`," & _
                            "`URL`," & _
                            "`Id_TU`," & _
                            "`Step`," & _
                            "`Id_Sche`," & _
                            "`Work`," & _
                            "`WBS`," & _
                            "`Esti`," & _
                            "`DisableNotif`) " & _
                            "VALUES(" & _
                            "'" & SqlText(pStrId_Sche) & "'," & _
                            "'" & SqlText(pStrMachDate) & "'," & _
                            "'" & SqlText(lStrId_Process) & "'," & _
                            "'" & SqlText(lStrId_Process) & "'," & _
                            "0," & _
                            Regional.ConvertToSQLDecimalSymbol(pSngTarget) & "," & _
                            "0," & _
                            Regional.ConvertToSQLDecimalSymbol(pSngTime / 3600) & "," & _
                            "0," & _
                            "'" & lStrDueDate & "'," & _
                            "0," & _
                            "NULL," & _
                            "NULL," & _
                            "'" & SqlText(pConcepto.StrResumen & ". " & pStrDesc) & "'," & _
                            "'" & SqlText(lStrId_Process) & "'," & _
                            "'" & SqlText(pStrId_Pers) & "'," & _
                            "'" & lStrDate & "'," & _
                            "NULL," & _
                            "NULL," & _
                            "NULL," & _
                            "NULL," & _
                            "NULL," & _
                            "'" & pIntStep & "'," & _
                            "'" & SqlText(lStrId_ParentTask) & "'," & _
                            "NULL," & _
                            "'" & SqlText(pStrWBS) & "'," & _
                            "''," & _
                            "0)") Then
                pStrMsg = "Task could not be created (" & lStrId_Process & " " & pConcepto.StrResumen & ")"
                Return False
            End If

            Return True

        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " In Connector.ScheCreate(" & ex.Source & ")"
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Writes one component assignment for a process. pBolInOut True is the first pass and False
    ''' the second. pConcepto is the component and pConceptoParent the activity whose decomposition
    ''' entry pIntDescomposicion supplies factor and performance.
    ''' </summary>
    Private Function AssignmentCreate(ByVal pConcepto As BDC3Concepto, ByVal pConceptoParent As BDC3Concepto,
                                      ByVal pIntDescomposicion As Integer, ByVal pIntLinea As Integer,
                                      ByVal pStrId_Sche As String, ByVal pStrMachDate As String,
                                      ByVal pStrId_Devi As String, ByVal pStrId_Pers As String, ByVal pSngTime As Single, ByVal pBolInOut As Boolean,
                                      ByRef pStrMsg As String) As Boolean
        Dim lLocalOBJ_Pema As EntityMapper.Pema

        Try

            Dim lStrId As String = Utils.StrNow & Utils.SeqId() & pStrId_Devi
            'pConcepto =>          DesComp Componentes
            'pConceptoParent =>    Actividad 

            Dim lLocalOBJ_Descomp As BDC3Descomposicion = pConceptoParent.GetChild(pIntDescomposicion)

            ' Percentage components get no assignment in either pass.
            If pConcepto.BytTipo = 0 And pConcepto.StrUnidad = "%" Then
                Return True
            ElseIf pConcepto.BytTipo = 1 Or pConcepto.BytTipo = 2 Then   'Pers: Mano de Obra, Rendimientos
                ' The person is linked to the machine id, recovered by stripping the 14-character
                ' date from the machine date.
                lLocalOBJ_Pema = New EntityMapper.Pema(pConcepto.StrCodigo(), Left(pStrMachDate, Len(pStrMachDate) - 14))
                If Not lLocalOBJ_Pema.StoreDB(pStrMsg) Then
                    Return False
                End If

                Dim lLocalOBJ_Tspf As EntityMapper.PersonShiftLog
                Dim lBolRes As Boolean

                ' First pass logs the person at the task start, carrying the decomposition factor.
                If pBolInOut Then
                    lLocalOBJ_Tspf = New EntityMapper.PersonShiftLog(lStrId, pStrMachDate, pConcepto.StrCodigo(), lLocalOBJ_Descomp.SngFactor, pStrId_Pers)
                    lBolRes = lLocalOBJ_Tspf.StoreDB(pStrMsg)

                ElseIf pConcepto.StrUnidad = "h" Or (pConcepto.StrUnidad = "jor") Then
                    'Calculate MeasureTime
                    Dim lDatCaleDate As Date = Utils.ToDate(Right(pStrMachDate, 14))
                    lDatCaleDate = DateAdd(DateInterval.Second, pSngTime, lDatCaleDate)
                    Dim lStrDueDate As String = Utils.FormatYYYYMMDDhhmmss(lDatCaleDate)
                    Dim lStrMachDate As String = Left(pStrMachDate, Len(pStrMachDate) - 14) & lStrDueDate
                    lStrId = Utils.StrNow & Utils.SeqId() & pStrId_Devi
                    lLocalOBJ_Tspf = New EntityMapper.PersonShiftLog(lStrId, lStrMachDate, pConcepto.StrCodigo(), 0, pStrId_Pers)
                    lBolRes = lLocalOBJ_Tspf.StoreDB(pStrMsg)

                Else
                    lBolRes = True
                End If

                mAsString = mAsString & "Target: " & LineaTotal(pConceptoParent, pIntLinea) & " (" & pConceptoParent.StrUnidad & "), Horas: " & pSngTime / 3600 & vbCrLf
                Return lBolRes

            ElseIf (pConcepto.BytTipo = 0 Or pConcepto.BytTipo = 3) And pBolInOut Then             'Materiales, Maquinaria, Produccion: EDB Product list
                ' Material quantity is factor times performance times the line total, e.g. 2 * 0.5
                ' * 10 = 10; it is written only in the first pass, and the second pass returns
                ' True below.
                Dim lSngQty As Single = lLocalOBJ_Descomp.SngFactor * lLocalOBJ_Descomp.SngRendimiento * LineaTotal(pConceptoParent, pIntLinea)
                Dim lLocalOBJ_Tsio As New EntityMapper.Tsio(lStrId, pStrMachDate, pStrId_Sche, pConcepto.StrCodigo(), lSngQty, pConceptoParent.StrCodigo())
                Return lLocalOBJ_Tsio.StoreDB(pStrMsg)

            End If
            Return True

        Catch ex As Exception
            pStrMsg = "Error " & ex.Message & " in Connector.AssignmentCreate(" & ex.Source & ")"
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Removes duplicates from each list, then links every person to every line and every machine,
    ''' so 2 persons, 3 lines and 4 machines give 2 * (3 + 4) = 14 stores. The first failure stops
    ''' the loops. There is no handler here, so exceptions reach Store.
    ''' </summary>
    Private Function RelationCreate(ByVal pStrLineList As List(Of String), ByVal pStrMachList As List(Of String), ByVal pStrPersList As List(Of String), ByRef pStrMsg As String) As Boolean
        Dim lIntFor, lIntFor2, lIntFor3 As Integer

        pStrLineList = pStrLineList.Distinct.ToList
        pStrMachList = pStrMachList.Distinct.ToList
        pStrPersList = pStrPersList.Distinct.ToList

        For lIntFor = 0 To pStrPersList.Count - 1
            For lIntFor2 = 0 To pStrLineList.Count - 1
                Dim lLocalOBJ_Peli As New EntityMapper.Peli(pStrPersList.Item(lIntFor), pStrLineList.Item(lIntFor2))
                If Not lLocalOBJ_Peli.StoreDB(pStrMsg) Then
                    Return False
                End If
            Next

            For lIntFor3 = 0 To pStrMachList.Count - 1
                Dim lLocalOBJ_Pema As New EntityMapper.Pema(pStrPersList.Item(lIntFor), pStrMachList.Item(lIntFor3))
                If Not lLocalOBJ_Pema.StoreDB(pStrMsg) Then
                    Return False
                End If
            Next
        Next

        Return True

    End Function

    '#####################################################################################################################################################################################
#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call so that later calls do not dispose the connection again.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The connection is disposed only on an explicit Dispose call, which passes True.
        If Not Me.disposedValue Then
            If disposing Then
                mEDB.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
