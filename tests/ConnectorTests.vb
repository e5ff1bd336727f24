' One test for each job of the public surface, through Connector as a caller uses it.
Public Class ConnectorTests

    <Fact>
    Public Sub Import_ReadsConceptsChildrenAndMeasurements()
        Dim lStrMsg As String = Nothing
        Dim lDoc As Bc3Document
        Using lConnector As New Connector
            Assert.True(lConnector.Import(BudgetFile, lStrMsg))
            ' Reads the connector's private parsed document by reflection, so the test can inspect
            ' what Import built.
            lDoc = GetType(Connector).GetField("mBDC3", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(lConnector)
        End Using
        Assert.Equal(8, lDoc.Conceptos.Count)
        Assert.Equal("OBRA", lDoc.Raiz.StrCodigo)
        ' Children keep their chapter marks in StrCodigo, unlike the codes listed in Conceptos,
        ' which carry none.
        Assert.Equal({"C01#", "C02#"}, lDoc.Raiz.Hijos.Select(Function(h) h.StrCodigo))
        Dim lE02 = lDoc.FindConcepto("E02")
        Assert.Equal({"O01", "Q01", "M01"}, lE02.Hijos.Select(Function(h) h.StrCodigo))
        ' Factor and yield are kept on each child link: O01's factor is 2 and M01's yield is 1.5.
        Assert.Equal(2.0F, lE02.Hijos(0).SngFactor)
        Assert.Equal(1.5F, lE02.Hijos(2).SngRendimiento)
        Assert.Equal("Excavacion manual.", lDoc.FindConcepto("E01").StrTexto)
        ' E02's measurement totals 6 across three commented lines, Z1 to Z3.
        Assert.Equal(6.0F, lE02.Mediciones(0).SngMedicionTotal)
        Assert.Equal({"Zapata Z1", "Zapata Z2", "Zapata Z3"}, lE02.Mediciones(0).Lineas.Select(Function(l) l.StrComentario))
    End Sub

    <Fact>
    Public Sub Store_WritesAreasProcessesScheduleAndAssignments()
        Dim lStrCode As String = NewProjectCode()
        Dim lStrMsg As String = Nothing
        Assert.True(ImportAndStore(BudgetFile, lStrCode, lStrMsg), lStrMsg)

        Dim lStrWBS As String = Rows("SELECT WBS FROM m2line WHERE Id=?", lStrCode).Single
        ' Each chapter becomes a child line of the project line, linked through m2lili. It has
        ' EType 0, a description made of its mark-free code and its summary, and a WBS of the
        ' project's WBS plus a two-digit index.
        Assert.Equal({"C01 Movimiento de tierras|0|" & lStrWBS & ".01", "C02 Cimentacion|0|" & lStrWBS & ".02"},
                     Rows("SELECT l.`Desc`,l.EType,l.WBS FROM m2line l JOIN m2lili p ON p.Id_Line2=l.Id WHERE p.Id_Line1=? ORDER BY l.WBS", lStrCode))

        ' Per machine: WBS, cycle time and quantity, the schedule's target, hours and due date,
        ' the shift entries (opening and closing) and the material target.
        Dim lStrRows = MachineRows(lStrCode, "m.WBS,m.CycleT,m.CycleQ,s.Target,s.ProcessingTime,s.DueDate," &
                                   "(SELECT COUNT(*) FROM m2tspf t WHERE t.MachDate IN (s.MachDate,CONCAT(m.Id,s.DueDate)))," &
                                   "(SELECT i.Target FROM m2tsio i WHERE i.MachDate=s.MachDate AND i.Id2=s.Id)")
        ' Each measurement line becomes a machine whose Target equals CycleQ. ProcessingTime is
        ' CycleT in hours, and DueDate is the project date plus CycleT: 2700 s is 0.75 h, so
        ' 08:00:00 becomes 08:45:00. Within a chapter, CycleT per unit is fixed (900 s in C01, 450
        ' s in C02), and so is the material target per unit (0.1 and 1.5).
        Assert.Equal({lStrWBS & ".01.01.01|3600|4|4|1|20261216090000|4|0.4",
                      lStrWBS & ".01.01.02|2700|3|3|0.75|20261216084500|4|0.3",
                      lStrWBS & ".01.01.03|4500|5|5|1.25|20261216091500|4|0.5",
                      lStrWBS & ".02.01.01|450|1|1|0.125|20261216080730|4|1.5",
                      lStrWBS & ".02.01.02|900|2|2|0.25|20261216081500|4|3",
                      lStrWBS & ".02.01.03|1350|3|3|0.375|20261216082230|4|4.5"}, lStrRows)
    End Sub

    <Fact>
    Public Sub AsString_TracesAreasAndProcesses()
        Dim lStrMsg As String = Nothing
        Using lConnector As New Connector
            Assert.True(lConnector.Import(BudgetFile, lStrMsg))
            Assert.True(StoreBudget(lConnector, NewProjectCode(), lStrMsg), lStrMsg)
            ' The [P] lines show the item's whole measurement as Target: 12 on each E01 line and 6
            ' on each E02 line. The schedule splits this per line, for example 4, 3 and 5 for E01.
            Dim lStrTrace As String = lConnector.AsString()
            Assert.Contains(" C01 Movimiento de tierras [A]", lStrTrace)
            Assert.Contains(" C02 Cimentacion [A]", lStrTrace)
            ' Each [P] line, after its WBS, names its own measurement line.
            Assert.Equal({"  E01 Excavacion. Zanja A [P] Target: 12 Unit: m3",
                          "  E01 Excavacion. Zanja B [P] Target: 12 Unit: m3",
                          "  E01 Excavacion. Zanja C [P] Target: 12 Unit: m3",
                          "  E02 Zapatas. Zapata Z1 [P] Target: 6 Unit: m3",
                          "  E02 Zapatas. Zapata Z2 [P] Target: 6 Unit: m3",
                          "  E02 Zapatas. Zapata Z3 [P] Target: 6 Unit: m3"},
                         lStrTrace.Split(vbCrLf).Where(Function(l) l.Contains("[P]")).Select(Function(l) l.Substring(l.IndexOf(" "))))
        End Using
    End Sub

End Class
