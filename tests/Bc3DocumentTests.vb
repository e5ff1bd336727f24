' The parser's rules, on small budgets written for each case.
Public Class Bc3DocumentTests

    ''' <summary>
    ''' Fails the test at once if ParseFile rejects the written file, so each case starts from a
    ''' parsed document.
    ''' </summary>
    Private Shared Function Parse(ByVal ParamArray pStrLines() As String) As Bc3Document
        Dim lDoc As New Bc3Document
        Assert.True(lDoc.ParseFile(WriteBudget(pStrLines)))
        Return lDoc
    End Function

    <Fact>
    Public Sub Codes_GiveTheClass_AndATypeOrAnEmptyOneKeepsRootAndChapter()
        ' A## has type 1 and B# an empty type, yet they stay root and chapter, so the trailing
        ' marks outrank the last field; O1 with type 1 becomes labour.
        Dim lDoc = Parse("~C|A##||Obra|0\|161226\|1|", "~C|B#||Capitulo|0\|161226\||",
                         "~C|X#Y|u|Entidad|0\|161226\|0|", "~C|O1|h|Peon|1\|161226\|1|")
        ' Trailing marks leave the stored code, while the inner one in X#Y stays.
        Assert.Equal({"A", "B", "X#Y", "O1"}, lDoc.Conceptos.Select(Function(c) c.StrCodigo))
        Assert.Equal({"Raiz", "Capitulo", "Entidad#Concepto", "Mano de obra"}, lDoc.Conceptos.Select(Function(c) c.StrClase))
        Assert.Same(lDoc.Conceptos(0), lDoc.Raiz)
    End Sub

    <Fact>
    Public Sub FindConcepto_FindsRootAndChapterMarksUnderThePlainCode_AndInnerMarksAsTheyStand()
        Dim lDoc = Parse("~C|A#||Capitulo|0\|161226\|0|", "~C|X#Y|u|Entidad|0\|161226\|0|", "~T|X#Y|Texto|")
        ' Trailing marks are stripped before the lookup, so "A#" and "A##" both reach A.
        Assert.Same(lDoc.Conceptos(0), lDoc.FindConcepto("A#"))
        Assert.Same(lDoc.Conceptos(0), lDoc.FindConcepto("A##"))
        Assert.Same(lDoc.Conceptos(0), lDoc.FindConcepto("", "A#"))
        Assert.Equal("Texto", lDoc.FindConcepto("X#Y").StrTexto)
        Assert.Same(lDoc.Conceptos(1), lDoc.FindConcepto("", "X#Y"))
        Assert.Null(lDoc.FindConcepto("B"))
    End Sub

    <Fact>
    Public Sub Currency_IsTakenFromTheFourthFieldOfK_ElseTheSecond()
        ' USD in the fourth field wins over EUR in the second; without a fourth field, EUR is
        ' used.
        Assert.Equal("USD", Parse("~K|\2\2\EUR\|0|\2\2\USD\|").Coeficientes.StrDivisa)
        Assert.Equal("EUR", Parse("~K|\2\2\EUR\|").Coeficientes.StrDivisa)
    End Sub

    <Fact>
    Public Sub Dates_AreKept()
        Assert.Equal({"161226", "010127", ""}, Parse("~C|E1|m|Partida|1\|161226\010127\|0|").Conceptos(0).StrFechas)
    End Sub

    <Fact>
    Public Sub Text_GoesOnOverLineBreaksUntilItsFieldCloses()
        ' The blank line survives inside the text, and the ~C after the closing bar still starts a
        ' new concept.
        Dim lDoc = Parse("~C|E1|m|Partida|1\|161226\|0|", "~T|E1|Primera linea", "", "tercera linea|", "~C|E2|m|Otra|1\|161226\|0|")
        Assert.Equal("Primera linea" & vbCrLf & vbCrLf & "tercera linea", lDoc.Conceptos(0).StrTexto)
        Assert.Equal(2, lDoc.Conceptos.Count)
    End Sub

    <Fact>
    Public Sub MeasurementLineTotal_CountsZeroFactorsAsAbsent()
        ' Zero factors are skipped: L1 gives 2×3=6, L2 has only zeros and gives 1, and L3 gives
        ' 2×4=8.
        Dim lDoc = Parse("~C|E1|m|Partida|1\|161226\|0|", "~M|C1\E1|1\|15|\L1\2\3\0\0\\L2\0\0\0\0\\L3\\2\\4\|")
        Assert.Equal({6.0F, 1.0F, 8.0F}, lDoc.Conceptos(0).Mediciones(0).Lineas.Select(Function(l) l.SngLineaMedicionTotal))
    End Sub

    <Fact>
    Public Sub Import_FailsOnAMissingFileAndOnAMeasurementBeforeItsConcept()
        Dim lStrMsg As String = Nothing
        Using lConnector As New Connector
            Assert.False(lConnector.Import(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".bc3"), lStrMsg))
        End Using
        Using lConnector As New Connector
            ' The ~M comes before the ~C of E1, and Import reports this as failure.
            Assert.False(lConnector.Import(WriteBudget("~M|C1\E1|1\|1|\L1\1\\\\|", "~C|E1|m|Partida|1\|161226\|0|"), lStrMsg))
        End Using
    End Sub

End Class
