' Does the part of the program that loads connectors: imports a BC3 budget and stores it.
' Usage: FILE SERVER PORT USER PASS COMPANYID ID_PERS ID_DEVI PROJECTCODE PROJECTDATE
Module Program
    Function Main(ByVal pStrArgs() As String) As Integer
        If pStrArgs.Length <> 10 Then
            Console.WriteLine("Usage: FILE SERVER PORT USER PASS COMPANYID ID_PERS ID_DEVI PROJECTCODE PROJECTDATE")
            Return 2
        End If
        Dim lConnector As valreTor.IConnector = New valreTor.Connector
        Dim lStrMsg As String = ""
        Dim lBolImport As Boolean = lConnector.Import(pStrArgs(0), lStrMsg)
        Console.WriteLine("Import " & lBolImport & " " & lStrMsg)
        If Not lBolImport Then
            CType(lConnector, IDisposable).Dispose()
            Return 1
        End If
        lStrMsg = ""
        Dim lBolStore As Boolean = lConnector.Store(pStrArgs(1), pStrArgs(2), pStrArgs(3), pStrArgs(4), pStrArgs(5), pStrArgs(6), pStrArgs(7), pStrArgs(8), pStrArgs(9), lStrMsg)
        Console.WriteLine("Store " & lBolStore & " " & lStrMsg)
        Console.WriteLine(lConnector.AsString())
        CType(lConnector, IDisposable).Dispose()
        Return If(lBolImport And lBolStore, 0, 1)
    End Function
End Module
