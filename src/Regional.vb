''' <summary>
''' Adapts text conversion to the current culture. It probes the culture's date order and decimal
''' symbol by parsing fixed samples. The decimal symbol is then used to normalise numeric strings
''' before CSng or CDbl, and to turn numbers back into point-decimal text for SQL. SetNow stores a
''' seconds offset that SafeNow adds to the system clock.
''' </summary>
Module Regional
    ''' <summary>
    ''' Stays zero until SetNow accepts a time, so SafeNow equals Now by default.
    ''' </summary>
    Dim mLngNowCorrectionSecs As Long
    Friend Function LocalDateFormat() As String
        ' The sample's first two fields differ, so reading month 1 means the culture puts the
        ' month first.
        If Month(CDate("01/02/2003")) = 1 Then
            LocalDateFormat = "MM/DD/YYYY"
        Else
            LocalDateFormat = "DD/MM/YYYY"
        End If
    End Function

    Friend Function LocalDecimalSymbol() As String
        ' Any reading other than one tenth is taken to mean a comma culture.
        If CSng("0.1") = 0.1F Then
            LocalDecimalSymbol = "."
        Else
            LocalDecimalSymbol = ","
        End If
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the last match, or 0, by searching again from just past each
    ''' hit.
    ''' </summary>
    Private Function InStrMostRight(ByVal pStr As String, ByVal pStrSearch As String) As Long
        Dim lIntPos As Integer
        lIntPos = InStr(pStr, pStrSearch)
        InStrMostRight = lIntPos
        Do While lIntPos <> 0
            lIntPos = InStr(lIntPos + 1, pStr, pStrSearch)
            If lIntPos <> 0 Then InStrMostRight = lIntPos
        Loop
    End Function
    ''' <summary>
    ''' Empty input gives "0", and input with neither symbol comes back unchanged.
    ''' </summary>
    Private Function LocalConvertDecimalSymbol(ByVal pStr As String) As String
        Dim lStrFrom As String
        Dim lStrFrom2 As String
        Dim lStrTo As String
        Dim lBolSymbolOrder As Boolean
        Dim lLngPointSymbolPos As Long
        Dim lLngCommaSymbolPos As Long
        lStrFrom = ""
        lStrFrom2 = ""
        lStrTo = "0"
        If pStr.Length > 0 Then
            lLngPointSymbolPos = InStrMostRight(pStr, ".")
            lLngCommaSymbolPos = InStrMostRight(pStr, ",")
            If lLngPointSymbolPos = 0 And lLngCommaSymbolPos = 0 Then
                LocalConvertDecimalSymbol = pStr
                Exit Function
            End If
            Dim lStrLocalDecimalSymbol As String
            lStrLocalDecimalSymbol = LocalDecimalSymbol()
            If (lLngPointSymbolPos = 0 Or lLngCommaSymbolPos = 0) And (lLngPointSymbolPos <> 0 Or lLngCommaSymbolPos <> 0) Then
                ' With one symbol, the sum of positions is its position. It counts as decimal
                ' within the last three characters: "12.5" (3 of 4) does, "1.250" (2 of 5) falls
                ' to the general replace.
                If Math.Abs(lLngPointSymbolPos + lLngCommaSymbolPos - Len(pStr)) < 3 Then
                    If lLngPointSymbolPos <> 0 Then
                        lStrFrom = "."
                    Else
                        lStrFrom = ","
                    End If
                End If
            ElseIf lLngPointSymbolPos <> 0 And lLngCommaSymbolPos <> 0 Then
                ' In "1.234,56" (point 2, comma 6) the rightmost symbol is the decimal and the
                ' other the thousands separator.
                If Math.Abs(lLngPointSymbolPos - lLngCommaSymbolPos) = 4 Then
                    lBolSymbolOrder = True
                    If lLngPointSymbolPos > lLngCommaSymbolPos Then
                        lStrFrom = "."
                        lStrFrom2 = ","
                    Else
                        lStrFrom = ","
                        lStrFrom2 = "."
                    End If
                Else
                    ' With a point culture, "1,2.3" becomes "12.3".
                    Select Case lStrLocalDecimalSymbol
                        Case "."
                            pStr = Replace(pStr, ",", "")
                        Case ","
                            pStr = Replace(pStr, ".", "")
                    End Select
                End If
            End If

            ' No decimal identified, so the other symbol maps to the local one: "1.250" becomes
            ' "1,250" in a comma culture.
            If lStrFrom.Length = 0 Then
                Select Case lStrLocalDecimalSymbol
                    Case "."
                        lStrTo = Replace(pStr, ",", lStrLocalDecimalSymbol)
                    Case ","
                        lStrTo = Replace(pStr, ".", lStrLocalDecimalSymbol)
                End Select
            Else
                If lStrFrom = lStrLocalDecimalSymbol Then
                    lStrTo = pStr
                Else
                    ' Removing the separator first keeps "1.234,56" from becoming "1.234.56" in a
                    ' point culture.
                    If lBolSymbolOrder Then pStr = Replace(pStr, lStrFrom2, Nothing)
                    lStrTo = Replace(pStr, lStrFrom, lStrLocalDecimalSymbol)
                End If
            End If
        End If
        LocalConvertDecimalSymbol = lStrTo
    End Function
    ''' <summary>
    ''' A "%" cuts off the text from there and divides by 100, so "12,5%" gives 0.125; CSafeDbl does
    ''' the same for Double.
    ''' </summary>
    Friend Function CSafeSng(ByVal pStr As String) As Single
        Dim lLngPercentPos As Integer
        lLngPercentPos = InStr(pStr, "%")
        If lLngPercentPos Then pStr = Left(pStr, lLngPercentPos - 1)
        CSafeSng = CSng(LocalConvertDecimalSymbol(pStr))
        If lLngPercentPos Then CSafeSng = CSafeSng / 100
    End Function
    Friend Function CSafeDbl(ByVal pStr As String) As Double
        Dim lLngPercentPos As Integer
        lLngPercentPos = InStr(pStr, "%")
        If lLngPercentPos Then pStr = Left(pStr, lLngPercentPos - 1)
        CSafeDbl = CDbl(LocalConvertDecimalSymbol(pStr))
        If lLngPercentPos Then CSafeDbl = CSafeDbl / 100
    End Function
    ''' <summary>
    ''' Keeps the whole-second gap between the supplied time and the system clock, ignoring times
    ''' not after a fixed cutoff.
    ''' </summary>
    Friend Sub SetNow(ByVal pDatNowShould As Date)
        If IsDate(pDatNowShould) Then If pDatNowShould > DateSerial(2012, 1, 1) Then mLngNowCorrectionSecs = DateDiff("s", Now, pDatNowShould)
    End Sub
    Friend Function SafeNow() As Date
        SafeNow = DateAdd("s", mLngNowCorrectionSecs, Now)
    End Function
    ''' <summary>
    ''' Parses day/month/year with an optional time after the first space. pStrTime is assigned only
    ''' when a space exists, and fewer than three parts raise an index error.
    ''' </summary>
    Friend Sub StdDateToParts(ByVal pStr As String, ByRef pIntYear As Integer, ByRef pIntMonth As Integer, ByRef pIntDay As Integer, ByRef pStrTime As String)
        Dim lArrDate() As String
        Dim lIntSpacePos As Integer

        lIntSpacePos = InStr(pStr, " ")
        If lIntSpacePos > 0 Then
            lArrDate = Split(Left(pStr, lIntSpacePos - 1), "/")
        Else
            lArrDate = Split(pStr, "/")
        End If
        pIntYear = lArrDate(2)
        pIntMonth = lArrDate(1)
        pIntDay = lArrDate(0)
        If lIntSpacePos > 0 Then
            pStrTime = Right(pStr, Len(pStr) - lIntSpacePos)
        End If
    End Sub
    ''' <summary>
    ''' In a comma culture, 1234.5 formatted by CStr as "1234,5" becomes "1234.5".
    ''' </summary>
    Friend Function ConvertToSQLDecimalSymbol(ByVal pNumber) As String
        Dim lStrSymbol As String
        lStrSymbol = CStr(pNumber)
        If LocalDecimalSymbol() = "," Then
            lStrSymbol = Replace(lStrSymbol, ".", "")
            lStrSymbol = Replace(lStrSymbol, ",", ".")
        Else
            lStrSymbol = Replace(lStrSymbol, ",", "")
        End If
        ConvertToSQLDecimalSymbol = lStrSymbol
    End Function
End Module
