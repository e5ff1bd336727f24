''' <summary>
''' Holds numeric and text helpers: binary-string conversion used by BitPut to set one bit, base-36
''' codes using 0-9 then A-Z and their inverse, and fourteen-character timestamp formatting and
''' parsing. A module-level counter yields rolling three-letter IDs.
''' </summary>
Module Utils

    Friend Const STR_ZERO As String = "0"
    Friend Const STR_ONE As String = "1"
    ''' <summary>
    ''' Last value given out by SeqId, kept across calls.
    ''' </summary>
    Dim mIntSeq As Integer
    ''' <summary>
    ''' Bit 0 is least significant. BitPut(5,1) turns "101" into "111", which is 7. BitPut(5,3)
    ''' prefixes "101" with the leading "1" of CBin(8), giving "1101", which is 13.
    ''' </summary>
    Friend Function BitPut(ByVal pDbl As Double, ByVal pIntBit As Integer) As Double
        Dim lStrBin As String
        lStrBin = CBin(pDbl)
        If Len(lStrBin) > pIntBit Then
            Mid(lStrBin, Len(lStrBin) - pIntBit, 1) = STR_ONE
            BitPut = CBinToDec(lStrBin)
        Else
            Dim lStrBin2 As String
            lStrBin2 = CBin(2 ^ pIntBit)
            BitPut = CBinToDec(Left(lStrBin2, Len(lStrBin2) - Len(lStrBin)) & lStrBin)
        End If
    End Function
    ''' <summary>
    ''' Weights each character by its distance from the right end; any character other than "0"
    ''' counts as one.
    ''' </summary>
    Friend Function CBinToDec(ByVal pStrBin As String) As Double
        Dim lLngIdx As Integer
        CBinToDec = 0
        For lLngIdx = Len(pStrBin) To 1 Step -1
            If Mid(pStrBin, lLngIdx, 1) <> STR_ZERO Then CBinToDec = CBinToDec + 2 ^ (Len(pStrBin) - lLngIdx)
        Next lLngIdx
    End Function
    ''' <summary>
    ''' Finds the lowest power of two above the number, halves it, then emits one digit per power
    ''' down to 1, so fractions are dropped.
    ''' </summary>
    Friend Function CBin(ByVal pDblNum As Double) As String
        Dim lDblPivot As Double
        CBin = ""
        If pDblNum = 0 Then
            CBin = STR_ZERO
        Else
            lDblPivot = 1
            Do While lDblPivot <= pDblNum
                lDblPivot = lDblPivot * 2
            Loop
            lDblPivot = lDblPivot / 2
            Do While lDblPivot >= 1
                If pDblNum >= lDblPivot Then
                    CBin = CBin & STR_ONE
                    pDblNum = pDblNum - lDblPivot
                Else
                    CBin = CBin & STR_ZERO
                End If
                lDblPivot = lDblPivot / 2
            Loop
        End If
    End Function
    Friend Function NumToCode(ByVal pDbl As Double) As String
        Dim lIntPivot As Integer
        Dim lIntDigit As Integer
        Dim lStrReturn As String = Nothing
        ' Digit count follows from the base-36 logarithm: 71 needs 2 digits and becomes "1Z" (1*36
        ' + 35). Zero is "0"; a negative number has no code and gives "", as in CBin.
        If pDbl <= 0 Then Return If(pDbl = 0, STR_ZERO, "")
        lIntPivot = Math.Truncate(Math.Log(pDbl) / Math.Log(36)) + 1
        For lIntDigit = lIntPivot To 1 Step -1
            ' A place value larger than the remainder gives a "0" digit.
            If pDbl < (36 ^ (lIntDigit - 1)) Then
                lStrReturn = lStrReturn & STR_ZERO
            Else
                Dim lIntPart As Integer
                lIntPart = Int(pDbl / (36 ^ (lIntDigit - 1)))
                If lIntPart < 10 Then
                    ' Values 0-9 map to "0"-"9" and 10-35 to "A"-"Z".
                    lStrReturn = lStrReturn & Chr(48 + lIntPart)
                Else
                    lStrReturn = lStrReturn & Chr(65 + lIntPart - 10)
                End If
            End If
            pDbl = pDbl Mod (36 ^ (lIntDigit - 1))
        Next
        NumToCode = lStrReturn
    End Function
    ''' <summary>
    ''' Inverse of NumToCode for uppercase codes, with "A" = 10, so "1Z" gives 71.
    ''' </summary>
    Friend Function CodeToNum(ByVal pStr As String) As Double
        Dim lIntChar As Integer
        CodeToNum = 0
        For lIntChar = 1 To Len(pStr)
            If Mid(pStr, lIntChar, 1) <= "9" Then
                CodeToNum = CodeToNum + (Asc(Mid(pStr, lIntChar, 1)) - 48) * 36 ^ (Len(pStr) - lIntChar)
            Else
                CodeToNum = CodeToNum + (Asc(Mid(pStr, lIntChar, 1)) - 55) * 36 ^ (Len(pStr) - lIntChar)
            End If
        Next
    End Function
    Friend Function StrNow() As String
        StrNow = FormatYYYYMMDDhhmmss(Now)
    End Function
    ''' <summary>
    ''' The year is unpadded, so four-digit years give the fourteen characters ToDate reads.
    ''' </summary>
    Friend Function FormatYYYYMMDDhhmmss(ByVal pDatTime As Date) As String
        FormatYYYYMMDDhhmmss = Year(pDatTime) & Format(Month(pDatTime), "00") & Format(Day(pDatTime), "00") & Format(Hour(pDatTime), "00") & Format(Minute(pDatTime), "00") & Format(Second(pDatTime), "00")
    End Function
    ''' <summary>
    ''' The time is added only when the text is exactly fourteen long; empty text returns the
    ''' default Date.
    ''' </summary>
    Friend Function ToDate(ByVal pStrYYYYMMDDhhmmss As String) As Date
        If pStrYYYYMMDDhhmmss.Length Then
            ToDate = DateSerial(CLng(Left(pStrYYYYMMDDhhmmss, 4)), CLng(Mid(pStrYYYYMMDDhhmmss, 5, 2)), CLng(Mid(pStrYYYYMMDDhhmmss, 7, 2)))
            If Len(pStrYYYYMMDDhhmmss) = 14 Then
                ToDate = DateAdd(DateInterval.Hour, CLng(Mid(pStrYYYYMMDDhhmmss, 9, 2)), ToDate)
                ToDate = DateAdd(DateInterval.Minute, CLng(Mid(pStrYYYYMMDDhhmmss, 11, 2)), ToDate)
                ToDate = DateAdd(DateInterval.Second, CLng(Right(pStrYYYYMMDDhhmmss, 2)), ToDate)
            End If
        End If
    End Function
    ''' <summary>
    ''' Increments first, so the first call gives "AAB"; after "ZZZ" (17575) it wraps to 0, "AAA".
    ''' </summary>
    Friend Function SeqId() As String
        mIntSeq = mIntSeq + 1
        If mIntSeq >= 26 * 26 * 26 Then mIntSeq = 0
        SeqId = Chr(mIntSeq Mod 26 + 65)
        SeqId = Chr(Int((mIntSeq Mod (26 * 26)) / 26) + 65) & SeqId
        SeqId = Chr(Int(mIntSeq / (26 * 26)) + 65) & SeqId
    End Function
End Module
