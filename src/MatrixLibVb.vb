Public Class MatrixLibVb

    ''' <summary>
    ''' Initialize installs this value as the marker returned for invalid indices and failed
    ''' results.
    ''' </summary>
    Private Const DEF_BAD_VAL As Double = -1.1E+100

    ''' <summary>
    ''' Zero until Initialize or SetBadDataVal runs, so values returned for bad input before that
    ''' are 0.
    ''' </summary>
    Private Shared mfBadDataVal As Double
    Private Shared mnErrCount As Integer
    Private Shared msErrMessage() As String
    Private Shared msErrSrc() As String

    ''' <summary>
    ''' Filled by InitShiftData. Until then every entry is zero, so Initialize must run before
    ''' RShift or LShift.
    ''' </summary>
    Private Shared m_lPower2(31) As Long

    'Use functions instead of macros
    Private Shared Sub INC(ByRef N As Integer, Optional I As Integer = 1)
        N = N + I
    End Sub
    Private Shared Sub DEC(ByRef N As Integer, Optional I As Integer = 1)
        N = N - I
    End Sub
    Private Shared Sub INCL(ByRef N As Long, Optional I As Long = 1)
        N = N + I
    End Sub
    Private Shared Sub DECL(ByRef N As Long, Optional I As Long = 1)
        N = N - I
    End Sub
    Private Shared Sub INCX(ByRef N As Double, Optional I As Double = 1)
        N = N + I
    End Sub
    Private Shared Sub DECX(ByRef N As Double, Optional I As Double = 1)
        N = N - I
    End Sub


    ' ------------------------------------------------------------------------
    ' Init/report error messages. 
    ' ------------------------------------------------------------------------
    Public Shared Sub ResetErrors()
        ' The arrays keep one slot so they are never Nothing after a reset. mnErrCount, not the
        ' array length, says how many entries are valid.
        mnErrCount = 0 ' First index will be 0
        ReDim msErrMessage(mnErrCount)
        ReDim msErrSrc(mnErrCount)
    End Sub

    Public Shared Function GetErrorCount() As Integer
        GetErrorCount = mnErrCount
    End Function

    Private Shared Sub ReportError(ByVal sMessage As String, ByVal sSource As String)
        ' Each report grows both arrays by one and keeps the older entries. After two reports,
        ' indices 0 and 1 are filled and mnErrCount is 2.
        ReDim Preserve msErrMessage(mnErrCount)
        ReDim Preserve msErrSrc(mnErrCount)

        msErrMessage(mnErrCount) = sMessage
        msErrSrc(mnErrCount) = sSource

        INC(mnErrCount)
    End Sub

    Public Shared Function GetRecentMessageAndSource(ByRef sErrMsg As String, ByRef sErrSrc As String, ByVal bDecrementErrMessageIndex As Boolean) As Boolean
        ' Both outputs are set to empty strings first, so they are empty whenever False is
        ' returned.
        sErrMsg = ""
        sErrSrc = ""
        If mnErrCount > 0 Then
            sErrMsg = msErrMessage(mnErrCount - 1)
            sErrSrc = msErrSrc(mnErrCount - 1)
            ' The count never drops below 1 here, so with one entry left, repeated calls keep
            ' returning it. Popping lowers GetErrorCount, which callers compare before and after a
            ' call to spot new errors.
            If bDecrementErrMessageIndex = True And mnErrCount > 1 Then
                DEC(mnErrCount)
            End If
            GetRecentMessageAndSource = True
        Else
            GetRecentMessageAndSource = False
        End If
    End Function

    Public Shared Sub GetErrorMessages(ByRef sMsgArr() As String)
        Dim I As Integer
        ' msErrMessage must exist, so ResetErrors or Initialize has to run first. The copy is
        ' sized to the stored array, which can be longer than mnErrCount after popping; slots past
        ' the count are left Nothing. Use GetErrorCount, not the array length.
        ReDim sMsgArr(UBound(msErrMessage))
        For I = 0 To mnErrCount - 1     ' mnErrCount = 1+ indexed value of last error message = total # of errors
            sMsgArr(I) = msErrMessage(I)
        Next
    End Sub

    Public Shared Sub GetErrorSources(ByRef sMsgSrc() As String)
        Dim I As Integer

        ReDim sMsgSrc(UBound(msErrSrc))
        For I = 0 To mnErrCount - 1     ' mnErrCount = 1+ indexed value of last error message = total # of errors
            sMsgSrc(I) = msErrSrc(I)
        Next
    End Sub

    'Special functions used while program is trying to obtain appropriate input data
    Public Shared Function GetBadDataVal() As Double
        GetBadDataVal = mfBadDataVal
    End Function

    ''' <summary>
    ''' Returns the previous value so a caller can restore it after a temporary change.
    ''' </summary>
    Public Shared Function SetBadDataVal(ByVal X As Double) As Double
        Dim fOldVal As Double

        fOldVal = mfBadDataVal
        mfBadDataVal = X
        SetBadDataVal = fOldVal
    End Function


    ' ------------------------------------------------------------------------
    ' Internal functions and macros
    ' ------------------------------------------------------------------------
    Private Shared Function Max(ByVal X As Double, ByVal Y As Double) As Double
        Max = IIf(X > Y, X, Y)
    End Function

    Private Shared Function Square(ByVal X As Double) As Double
        Square = X * X
    End Function

    Private Shared Function Sign(ByVal A As Double, ByVal B As Double) As Double
        ' Returns |A| with the sign of B, counting B = 0 as positive: Sign(3, -2) = -3 and
        ' Sign(-3, 0) = 3.
        Sign = IIf(B >= 0, IIf(A >= 0, A, -A), IIf(A >= 0, -A, A))
    End Function

    Private Shared Sub Swap(ByRef X As Double, ByRef Y As Double)
        Dim T As Double

        T = X
        X = Y
        Y = T
    End Sub


    ' ------------------------------------------------------------------------
    ' Bitwise shift functions
    ' ------------------------------------------------------------------------
    Public Shared Function LShift(ByVal lThis As Long, ByVal lBits As Long) As Long
        If lBits <= 0 Then
            LShift = lThis
            Exit Function
        End If
        ' Counts of 32 and up return 0; above 63 the jump to the end label also leaves the default
        ' 0.
        If lBits > 63 Then GoTo ErrorHandler
        If lBits > 31 Then
            LShift = 0
            Exit Function
        End If
        ' LShift moves bits toward the high end by multiplying. Bits above 31 - lBits are dropped
        ' first, and bit 31 - lBits is carried into bit 31 through the Or below, keeping a signed
        ' 32-bit pattern. Example with the table filled: LShift(3, 1) = 6.
        If (lThis And (m_lPower2(31 - lBits))) = (m_lPower2(31 - lBits)) Then
            LShift = ((lThis And (m_lPower2(31 - lBits) - 1)) * m_lPower2(lBits)) Or m_lPower2(31)
        Else
            LShift = ((lThis And (m_lPower2(31 - lBits) - 1)) * m_lPower2(lBits))
        End If
ErrorHandler:
    End Function

    Public Shared Function RShift(ByVal lThis As Long, ByVal lBits As Long) As Long
        If lBits <= 0 Then
            RShift = lThis
            Exit Function
        End If
        If lBits > 63 Then GoTo ErrorHandler
        If lBits > 31 Then
            RShift = 0
            Exit Function
        End If
        ' RShift moves bits toward the low end by integer division. For a value with bit 31 set,
        ' that bit is cleared before dividing and put back at bit 31 - lBits. Example: RShift(8,
        ' 2) = 2 and RShift(-2147483648, 1) = &H40000000.
        If (lThis And m_lPower2(31)) = m_lPower2(31) Then
            RShift = ((lThis And &H7FFFFFFF) \ m_lPower2(lBits)) Or (m_lPower2(31 - lBits))
        Else
            RShift = (lThis \ m_lPower2(lBits))
        End If
ErrorHandler:
    End Function

    Public Shared Sub InitShiftData()
        m_lPower2(0) = &H1
        m_lPower2(1) = &H2
        m_lPower2(2) = &H4
        m_lPower2(3) = &H8
        m_lPower2(4) = &H10
        m_lPower2(5) = &H20
        m_lPower2(6) = &H40
        m_lPower2(7) = &H80
        m_lPower2(8) = &H100
        m_lPower2(9) = &H200
        m_lPower2(10) = &H400
        m_lPower2(11) = &H800
        m_lPower2(12) = &H1000
        m_lPower2(13) = &H2000
        m_lPower2(14) = &H4000
        m_lPower2(15) = &H8000
        m_lPower2(16) = &H10000
        m_lPower2(17) = &H20000
        m_lPower2(18) = &H40000
        m_lPower2(19) = &H80000
        m_lPower2(20) = &H100000
        m_lPower2(21) = &H200000
        m_lPower2(22) = &H400000
        m_lPower2(23) = &H800000
        m_lPower2(24) = &H1000000
        m_lPower2(25) = &H2000000
        m_lPower2(26) = &H4000000
        m_lPower2(27) = &H8000000
        m_lPower2(28) = &H10000000
        m_lPower2(29) = &H20000000
        m_lPower2(30) = &H40000000
        ' &H80000000 is a negative Integer literal, so this entry holds -2147483648 as a Long, and
        ' Or with it sets every bit from 31 up.
        m_lPower2(31) = &H80000000
    End Sub

    ' ------------------------------------------------------------------------
    ' Matrix utility functions
    ' ------------------------------------------------------------------------
    Public Shared Function isFullOfEqualTo(ByVal A(,) As Double, ByVal fValue As Double) As Boolean
        ' True only when every element equals fValue exactly; an array with no elements gives
        ' True.
        Dim nR As Integer, nC As Integer

        isFullOfEqualTo = False
        For nR = 0 To UBound(A, 1)
            For nC = 0 To UBound(A, 2)
                If fValue <> A(nR, nC) Then
                    Exit Function
                End If
            Next
        Next
        isFullOfEqualTo = True
    End Function

    ''' <summary>
    ''' A NaN element fails the &lt; test, so it never makes this function, or the three checks
    ''' below, return False.
    ''' </summary>
    Public Shared Function isFullOfEqOrGreaterThan(ByVal A(,) As Double, ByVal fValue As Double) As Boolean
        Dim nR As Integer, nC As Integer

        isFullOfEqOrGreaterThan = False
        For nR = 0 To UBound(A, 1)
            For nC = 0 To UBound(A, 2)
                If A(nR, nC) < fValue Then
                    Exit Function
                End If
            Next
        Next
        isFullOfEqOrGreaterThan = True
    End Function

    Public Shared Function isFullOfGreaterThan(ByVal A(,) As Double, ByVal fValue As Double) As Boolean
        Dim nR As Integer, nC As Integer

        isFullOfGreaterThan = False
        For nR = 0 To UBound(A, 1)
            For nC = 0 To UBound(A, 2)
                If A(nR, nC) <= fValue Then
                    Exit Function
                End If
            Next
        Next
        isFullOfGreaterThan = True
    End Function

    Public Shared Function isFullOfEqOrLessThan(ByVal A(,) As Double, ByVal fValue As Double) As Boolean
        Dim nR As Integer, nC As Integer

        isFullOfEqOrLessThan = False
        For nR = 0 To UBound(A, 1)
            For nC = 0 To UBound(A, 2)
                If A(nR, nC) > fValue Then
                    Exit Function
                End If
            Next
        Next
        isFullOfEqOrLessThan = True
    End Function

    Public Shared Function isFullOfLess(ByVal A(,) As Double, ByVal fValue As Double) As Boolean
        Dim nR As Integer, nC As Integer

        isFullOfLess = False
        For nR = 0 To UBound(A, 1)
            For nC = 0 To UBound(A, 2)
                If A(nR, nC) >= fValue Then
                    Exit Function
                End If
            Next
        Next
        isFullOfLess = True
    End Function

    Public Shared Sub MatchMatDim(ByRef SourceMat(,) As Double, ByRef TargetMat(,) As Double)
        ' ReDim without Preserve: TargetMat's old contents are discarded, and it comes back
        ' zero-filled with SourceMat's bounds.
        ReDim TargetMat(UBound(SourceMat, 1), UBound(SourceMat, 2))
    End Sub

    Public Shared Sub MatchVectDim(ByRef SourceVect(,) As Double, ByRef TargetVect() As Double)
        ' The vector gets one element per row of SourceVect.
        ReDim TargetVect(UBound(SourceVect, 1))
    End Sub

    Public Shared Sub DuplicateMat(ByRef SourceMat(,) As Double, ByRef TargetMat(,) As Double)
        Dim nRow As Integer, nCol As Integer
        Dim nNumCols As Integer, nNumRows As Integer

        On Error GoTo ErrorHandler:

        nNumRows = UBound(SourceMat, 1) + 1
        nNumCols = UBound(SourceMat, 2) + 1
        ' TargetMat is resized here, so the caller need not size it; an error such as a Nothing
        ' source is logged and the sub returns.
        ReDim TargetMat(UBound(SourceMat, 1), UBound(SourceMat, 2))

        For nRow = 0 To nNumRows - 1
            For nCol = 0 To nNumCols - 1
                TargetMat(nRow, nCol) = SourceMat(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "DuplicateMat")
        Resume ExitHere
    End Sub

    Public Shared Sub DuplicateVector(ByRef SourceVect() As Double, ByRef TargetVect() As Double)
        Dim I As Integer, nNumElems As Integer

        On Error GoTo ErrorHandler:

        nNumElems = UBound(SourceVect)
        ReDim TargetVect(nNumElems)

        For I = 0 To nNumElems
            TargetVect(I) = SourceVect(I)
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ' Logged under the name DuplicateVect.
        ReportError(Err.Description, "DuplicateVect")
        Resume ExitHere
    End Sub

    Public Shared Sub MatCopy(ByRef SourceMat(,) As Double, ByRef TargetMat(,) As Double)
        Dim nRow As Integer, nCol As Integer
        Dim nNumRows As Integer, nNumCols As Integer

        On Error GoTo ErrorHandler:

        ' TargetMat is not resized and must be at least as large as SourceMat. An overrun is
        ' logged after the earlier rows have been copied.
        nNumRows = UBound(SourceMat, 1) + 1
        nNumCols = UBound(SourceMat, 2) + 1

        For nRow = 0 To nNumRows - 1
            For nCol = 0 To nNumCols - 1
                TargetMat(nRow, nCol) = SourceMat(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatCopy")
        Resume ExitHere
    End Sub

    Public Shared Sub MatPartialCopy(ByRef SourceMat(,) As Double, ByRef TargetMat(,) As Double, ByVal nRowStart As Integer, ByVal nNumRows As Integer, ByVal nColStart As Integer, ByVal nNumCols As Integer, ByVal nRowStartTarg As Integer, ByVal nColStartTarg As Integer)

        Dim nRow As Integer, nCol As Integer
        Dim nCr As Integer, nCc As Integer
        Dim nEndRow As Integer, nEndCol As Integer

        On Error GoTo ErrorHandler:

        'Adjust end col and row
        nEndRow = nRowStart + nNumRows - 1
        ' Example: nRowStart = 1 and nNumRows = 3 give rows 1 to 3. Only lower limits are checked
        ' before copying; running past either matrix is logged by the handler after the earlier
        ' elements were written.
        nEndCol = nColStart + nNumCols - 1

        'Is everything within matrix range? If not
        If nRowStart < 0 Or nNumRows < 1 Or nEndRow < 0 Or nColStart < 0 Or nNumCols < 1 Or nEndCol < 0 Then
            ReportError("Invalid indices", "MatPartialCopy")
            Exit Sub
        End If

        nCr = nRowStartTarg
        For nRow = nRowStart To nEndRow
            nCc = nColStartTarg
            For nCol = nColStart To nEndCol
                TargetMat(nCr, nCc) = SourceMat(nRow, nCol)
                INC(nCc)
            Next
            INC(nCr)
        Next nRow
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatPartialCopy")
        Resume ExitHere
    End Sub

    Public Shared Sub CopySomeVectElemnts(ByRef SourceVect() As Double, ByRef TargetVect() As Double, ByVal nFirst As Integer, ByVal nNumElems As Integer, ByVal nFirstTarg As Integer)
        Dim I As Integer
        Dim nLast As Integer

        On Error GoTo ErrorHandler:

        'Adjust last element
        nLast = nFirst + nNumElems - 1

        'Is everything within vector range? If not
        If nFirst < 0 Or nNumElems < 1 Or nLast < 0 Then
            ReportError("Invalid indices", "CopySomeVectElemnts")
            Exit Sub
        End If

        For I = nFirst To nLast
            TargetVect(nFirstTarg) = SourceVect(I)
            ' nFirstTarg is ByVal, so advancing it changes only the local copy.
            INC(nFirstTarg)
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "CopySomeVectElemnts")
        Resume ExitHere
    End Sub

    Public Shared Function VectorFindVal(ByVal AVect() As Double, ByVal SearchVal As Double, ByVal MinDiff As Double, ByVal nFirst As Integer) As Integer
        Dim nLast As Integer
        Dim nCol As Integer

        ' Returns -1 when nothing matches or nFirst is past the end.
        VectorFindVal = -1
        If nFirst < 0 Then
            nFirst = 0
        End If

        nLast = UBound(AVect)
        For nCol = nFirst To nLast
            ' The test is strict, so MinDiff = 0 never matches, even for equal values.
            If Math.Abs(AVect(nCol) - SearchVal) < MinDiff Then
                VectorFindVal = nCol
                Exit Function
            End If
        Next
    End Function

    Public Shared Function VectorFindValRev(ByVal AVect() As Double, ByVal SearchVal As Double, ByVal MinDiff As Double, ByVal nFirst As Integer) As Integer
        Dim nCol As Integer

        VectorFindValRev = -1
        ' nFirst is clamped only from above; a negative nFirst skips the loop and returns -1.
        If nFirst > UBound(AVect) Then
            nFirst = UBound(AVect)
        End If

        For nCol = nFirst To 0 Step -1
            If Math.Abs(AVect(nCol) - SearchVal) < MinDiff Then
                VectorFindValRev = nCol
                Exit Function
            End If
        Next
    End Function

    Public Shared Function MatFindValByRows(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        Dim nCol As Integer, nRow As Integer
        Dim nNumRows As Integer, nNumCols As Integer

        MatFindValByRows = False

        ' Starts are clamped only from below, so StartRow must be a valid row.
        If StartRow < 0 Then
            StartRow = 0
        End If
        If StartCol < 0 Then
            StartCol = 0
        End If

        nNumCols = UBound(A, 2)
        nNumRows = UBound(A, 1)
        For nCol = StartCol To nNumCols
            If Math.Abs(A(StartRow, nCol) - SearchVal) < MinDiff Then
                RowFound = StartRow
                ColFound = nCol
                MatFindValByRows = True
                Exit Function
            End If
        Next

        ' The rest is scanned column by column over the rows below StartRow, so the first hit is
        ' the leftmost column with a match there, not the next element in row order.
        For nCol = 0 To nNumCols
            For nRow = StartRow + 1 To nNumRows
                If Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then
                    RowFound = nRow
                    ColFound = nCol
                    MatFindValByRows = True
                    Exit Function
                End If
            Next
        Next
        RowFound = -1
        ColFound = -1
    End Function

    Public Shared Function MatFindValByRowsRev(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        Dim nCol As Integer, nRow As Integer

        MatFindValByRowsRev = False
        ' Starts are clamped only from above, so StartRow must not be negative.
        If StartRow > UBound(A, 1) Then StartRow = UBound(A, 1)
        If StartCol > UBound(A, 2) Then StartCol = UBound(A, 2)

        'Search first row
        For nCol = StartCol To 0 Step -1
            If Math.Abs(A(StartRow, nCol) - SearchVal) < MinDiff Then
                RowFound = StartRow
                ColFound = nCol
                MatFindValByRowsRev = True
                Exit Function
            End If
        Next

        'Search rest of rows in the opposite order from MatFindValByRows()
        'i.e. from last column to first and from the previous row back to the first
        For nCol = UBound(A, 2) To 0 Step -1
            For nRow = StartRow - 1 To 0 Step -1
                If Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then
                    RowFound = nRow
                    ColFound = nCol
                    MatFindValByRowsRev = True
                    Exit Function
                End If
            Next
        Next

        'Not found in Mat
        RowFound = -1
        ColFound = -1
    End Function

    Public Shared Function MatFindValByCols(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        Dim nCol As Integer, nRow As Integer
        Dim nNumRows As Integer, nNumCols As Integer

        MatFindValByCols = False
        If StartRow < 0 Then
            StartRow = 0
        End If
        If StartCol < 0 Then
            StartCol = 0
        End If

        nNumCols = UBound(A, 2)
        nNumRows = UBound(A, 1)
        For nRow = StartRow To nNumRows
            If Math.Abs(A(nRow, StartCol) - SearchVal) < MinDiff Then
                RowFound = nRow
                ColFound = StartCol
                MatFindValByCols = True
                Exit Function
            End If
        Next

        ' The rest is scanned row by row over the columns right of StartCol, so the first hit is
        ' the topmost row with a match there.
        For nRow = 0 To nNumRows
            For nCol = StartCol + 1 To nNumCols
                If Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then
                    RowFound = nRow
                    ColFound = nCol
                    MatFindValByCols = True
                    Exit Function
                End If
            Next
        Next
        RowFound = -1
        ColFound = -1
    End Function

    Public Shared Function MatFindValByColsRev(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        Dim nCol As Integer, nRow As Integer

        MatFindValByColsRev = False
        ' Starts are clamped only from below, so both must lie inside the matrix.
        If StartRow < 0 Then
            StartRow = 0
        End If
        If StartCol < 0 Then
            StartCol = 0
        End If

        'Search first column
        For nRow = StartRow To 0 Step -1
            If Math.Abs(A(nRow, StartCol) - SearchVal) < MinDiff Then
                RowFound = nRow
                ColFound = StartCol
                MatFindValByColsRev = True
                Exit Function
            End If
        Next

        'Search rest of columns in the opposite order from MatFindValByCols()
        'i.e. from last row to first and from the previous column back to the first
        For nRow = UBound(A, 1) To 0 Step -1
            For nCol = StartCol - 1 To 0 Step -1
                If Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then
                    RowFound = nRow
                    ColFound = nCol
                    MatFindValByColsRev = True
                    Exit Function
                End If
            Next
        Next

        RowFound = -1
        ColFound = -1
    End Function

    Public Shared Sub MatSwapRows(ByRef A(,) As Double, ByVal Row1 As Integer, ByVal Row2 As Integer)
        Dim nCol As Integer
        Dim tempVal As Double

        ' Out-of-range rows are logged and leave A unchanged.
        If Row1 < 0 Or Row1 > UBound(A, 1) Or Row2 < 0 Or Row2 > UBound(A, 1) Then
            ReportError("Invalid row values", "MatSwapRows")
            Exit Sub
        End If

        If Row1 = Row2 Then
            Exit Sub
        End If
        On Error GoTo ErrorHandler:
        For nCol = 0 To UBound(A, 2)
            tempVal = A(Row1, nCol)
            A(Row1, nCol) = A(Row2, nCol)
            A(Row2, nCol) = tempVal
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatSwapRows")
        Resume ExitHere
    End Sub

    Public Shared Sub MatSwapCols(ByRef A(,) As Double, ByVal Col1 As Integer, ByVal Col2 As Integer)
        Dim nRow As Integer
        Dim tempVal As Double

        If Col1 < 0 Or Col1 > UBound(A, 2) Or Col2 < 0 Or Col2 > UBound(A, 2) Then
            ReportError("Invalid row values", "MatSwapCols")
            Exit Sub
        End If

        If Col1 = Col2 Then
            Exit Sub
        End If
        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            tempVal = A(nRow, Col1)
            A(nRow, Col1) = A(nRow, Col2)
            A(nRow, Col2) = tempVal
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatSwapCols")
        Resume ExitHere
    End Sub

    Public Shared Function MatRowSum(ByRef A(,) As Double, ByVal nRow As Integer) As Double
        Dim I As Integer
        Dim RowSum As Double

        ' An invalid row returns the bad-data value without logging anything; the sums below
        ' follow the same rule.
        RowSum = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nRow >= 0 And nRow <= UBound(A, 1) Then
            RowSum = 0
            For I = 0 To UBound(A, 2)
                RowSum = RowSum + A(nRow, I)
            Next
        End If
ExitHere:
        MatRowSum = RowSum
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatRowSum")
        Resume ExitHere
    End Function

    Public Shared Function MatColSum(ByRef A(,) As Double, ByVal nCol As Integer) As Double
        Dim I As Integer
        Dim ColSum As Double

        ColSum = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nCol >= 0 And nCol <= UBound(A, 2) Then
            ColSum = 0
            For I = 0 To UBound(A, 1)
                ColSum = ColSum + A(I, nCol)
            Next
        End If
ExitHere:
        MatColSum = ColSum
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatColSum")
        Resume ExitHere
    End Function

    Public Shared Sub MatColStats(ByRef A(,) As Double, ByVal nCol As Integer, ByRef N As Integer, ByRef Mean As Double, ByRef Sdev As Double)
        Dim I As Integer
        Dim Sum As Double, SumSqr As Double, x As Double

        Mean = mfBadDataVal
        Sdev = mfBadDataVal
        N = -1

        On Error GoTo ErrorHandler:
        If nCol >= 0 And nCol <= UBound(A, 2) Then
            N = UBound(A, 1) + 1
            Sum = 0
            SumSqr = 0
            For I = 0 To UBound(A, 1)
                x = A(I, nCol)
                Sum = Sum + x
                SumSqr = SumSqr + x * x
            Next

            Mean = Sum / N
            ' Sample standard deviation with N - 1. Example column (1, 2, 3): Sum 6, SumSqr 14,
            ' Mean 2, Sdev Sqrt((14 - 12) / 2) = 1. A single row gives 0/0, which is NaN in
            ' Double arithmetic rather than an error.
            Sdev = Math.Sqrt((SumSqr - (Sum ^ 2 / N)) / (N - 1))
        End If

ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatColStats")
        Resume ExitHere
    End Sub

    Public Shared Function MatRowSumSquared(ByVal A(,) As Double, ByVal nRow As Integer) As Double
        Dim I As Integer
        Dim SumSqrs As Double

        SumSqrs = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nRow >= 0 And nRow <= UBound(A, 1) Then
            SumSqrs = 0
            For I = 0 To UBound(A, 2)
                SumSqrs = SumSqrs + A(nRow, I) ^ 2
            Next
        End If
ExitHere:
        MatRowSumSquared = SumSqrs
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatRowSumSquared")
        Resume ExitHere
    End Function

    Public Shared Function MatColSumSquared(ByVal A(,) As Double, ByVal nCol As Integer) As Double
        Dim I As Integer
        Dim SumSqrs As Double

        SumSqrs = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nCol >= 0 And nCol <= UBound(A, 2) Then
            SumSqrs = 0
            For I = 0 To UBound(A, 1)
                SumSqrs = SumSqrs + A(I, nCol) ^ 2
            Next
        End If
ExitHere:
        MatColSumSquared = SumSqrs
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatColSumSquared")
        Resume ExitHere
    End Function

    Public Shared Function MatSumDiffTwoCols(ByVal A(,) As Double, ByVal nCol1 As Integer, ByVal nCol2 As Integer) As Double
        Dim I As Integer
        Dim Sum As Double

        Sum = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nCol1 >= 0 And nCol1 <= UBound(A, 2) And nCol2 >= 0 And nCol2 <= UBound(A, 2) Then
            Sum = 0
            For I = 0 To UBound(A, 1)
                ' Column nCol2 minus column nCol1. Example: rows (1, 4) and (2, 7) with nCol1 = 0
                ' and nCol2 = 1 give 8.
                Sum = Sum + A(I, nCol2) - A(I, nCol1)
            Next
        End If
ExitHere:
        MatSumDiffTwoCols = Sum
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatSumDiffTwoCols")
        Resume ExitHere
    End Function

    Public Shared Function MatSumDiffTwoColsSquared(ByVal A(,) As Double, ByVal nCol1 As Integer, ByVal nCol2 As Integer) As Double
        Dim I As Integer
        Dim Sum As Double

        Sum = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nCol1 >= 0 And nCol1 <= UBound(A, 2) And nCol2 >= 0 And nCol2 <= UBound(A, 2) Then
            Sum = 0
            For I = 0 To UBound(A, 1)
                Sum = Sum + (A(I, nCol2) - A(I, nCol1)) ^ 2
            Next
        End If
ExitHere:
        MatSumDiffTwoColsSquared = Sum
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatSumDiffTwoColsSquared")
        Resume ExitHere
    End Function

    Public Shared Function MatRowMinMax(ByRef A(,) As Double, ByVal nRow As Integer, ByRef fMax As Double) As Double
        Dim I As Integer
        Dim fMin As Double

        fMax = mfBadDataVal
        fMin = mfBadDataVal
        On Error GoTo ErrorHandler:
        ' UBound(A) is the row bound. The minimum is returned and the maximum comes back through
        ' fMax; both stay at the bad-data value for an invalid row.
        If nRow >= 0 And nRow <= UBound(A) Then
            fMin = A(nRow, 0)
            fMax = fMin
            For I = 1 To UBound(A, 2)
                If fMin > A(nRow, I) Then fMin = A(nRow, I)
                If fMax < A(nRow, I) Then fMax = A(nRow, I)
            Next
        End If
ExitHere:
        MatRowMinMax = fMin
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatRowMinMax")
        Resume ExitHere
    End Function

    Public Shared Function MatColMinMax(ByRef A(,) As Double, ByVal nCol As Integer, ByRef fMax As Double) As Double
        Dim I As Integer
        Dim tempMin As Double

        tempMin = mfBadDataVal
        fMax = mfBadDataVal
        On Error GoTo ErrorHandler:
        If nCol >= 0 And nCol <= UBound(A, 2) Then
            tempMin = A(0, nCol)
            fMax = tempMin
            For I = 1 To UBound(A)
                If tempMin > A(I, nCol) Then tempMin = A(I, nCol)
                If fMax < A(I, nCol) Then fMax = A(I, nCol)
            Next
        End If
ExitHere:
        MatColMinMax = tempMin
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatColMinMax")
        Resume ExitHere
    End Function

    Public Shared Function MatDiaglElemProduct(ByRef A(,) As Double) As Double
        Dim ProdDiagElements As Double
        Dim nN As Integer
        Dim nRow As Integer, nCol As Integer

        ProdDiagElements = 1
        On Error GoTo ErrorHandler:
        If UBound(A, 2) = UBound(A, 1) Then
            For nRow = 0 To UBound(A, 1)
                ProdDiagElements = ProdDiagElements * A(nRow, nRow)
            Next
        Else
            ' For a non-square matrix, the leading diagonal of the smaller dimension is used; a 2
            ' x 3 matrix gives A(0,0) * A(1,1).
            nN = IIf(UBound(A, 2) > UBound(A, 1), UBound(A, 1) + 1, UBound(A, 2) + 1)
            For nRow = 0 To nN - 1
                For nCol = 0 To nN - 1
                    If nRow = nCol Then
                        ProdDiagElements = ProdDiagElements * A(nRow, nCol)
                    End If
                Next
            Next
        End If
ExitHere:
        MatDiaglElemProduct = ProdDiagElements
        Exit Function
ErrorHandler:
        ReportError(Err.Description, "MatDiaglElemProduct")
        Resume ExitHere
    End Function

    Public Shared Sub VectToColumnMat(ByRef AVect() As Double, ByRef A(,) As Double)
        Dim I As Integer

        ReDim A(UBound(AVect), 0)

        For I = 0 To UBound(AVect)
            A(I, 0) = AVect(I)
        Next
    End Sub

    Public Shared Sub VectToRowMat(ByRef AVect() As Double, ByRef A(,) As Double)
        Dim I As Integer

        ReDim A(0, UBound(AVect))

        For I = 0 To UBound(AVect)
            A(0, I) = AVect(I)
        Next
    End Sub

    Public Shared Function VectNorm(ByRef AVect() As Double, Optional ByVal P As Integer = 2) As Double
        Dim I As Integer

        VectNorm = 0
        For I = 0 To UBound(AVect)
            ' The P-norm of the magnitudes. For P = 2, (3, 4) gives 5.
            VectNorm = VectNorm + Math.Abs(AVect(I)) ^ P
        Next
        VectNorm = VectNorm ^ (1 / P)
    End Function

    Public Shared Function MatNorm(ByRef A(,) As Double, Optional ByVal P As Integer = 2) As Double
        Dim nRow As Integer, nCol As Integer

        MatNorm = 0
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                MatNorm = MatNorm + Math.Abs(A(nRow, nCol)) ^ P
            Next
        Next
        MatNorm = MatNorm ^ (1 / P)
    End Function

    Public Shared Function VectSum(ByRef AVect() As Double) As Double
        Dim I As Integer

        VectSum = 0
        For I = 0 To UBound(AVect)
            VectSum = VectSum + AVect(I)
        Next
    End Function

    Public Shared Function VectSumAbsVal(ByRef AVect() As Double) As Double
        Dim I As Integer

        VectSumAbsVal = 0
        For I = 0 To UBound(AVect)
            VectSumAbsVal = VectSumAbsVal + Math.Abs(AVect(I))
        Next
    End Function

    Public Shared Function VectProd(ByRef AVect() As Double) As Double
        Dim I As Integer

        VectProd = 1
        For I = 0 To UBound(AVect)
            VectProd = VectProd * AVect(I)
        Next
    End Function

    Public Shared Function VectProdOfSum(ByRef AVect() As Double, ByVal X As Double) As Double
        Dim I As Integer

        VectProdOfSum = 1
        For I = 0 To UBound(AVect)
            VectProdOfSum = VectProdOfSum * (X + AVect(I))
        Next
    End Function

    Public Shared Function VectProdOfXminusVect(ByRef AVect() As Double, ByVal X As Double) As Double
        Dim I As Integer

        VectProdOfXminusVect = 1
        For I = 0 To UBound(AVect)
            ' Product of (X - a) over the elements, the monic polynomial with those roots
            ' evaluated at X. Example: (1, 2) at X = 4 gives 6; an empty vector gives 1.
            VectProdOfXminusVect = VectProdOfXminusVect * (X - AVect(I))
        Next
    End Function

    Public Shared Function VectProdOfVectMinusX(ByRef AVect() As Double, ByVal X As Double) As Double
        Dim I As Integer

        VectProdOfVectMinusX = 1
        For I = 0 To UBound(AVect)
            VectProdOfVectMinusX = VectProdOfVectMinusX * (AVect(I) - X)
        Next
    End Function

    Public Shared Sub NormalizeVect(ByRef AVect() As Double)
        Dim I As Integer, N As Integer
        Dim Norm As Double

        N = UBound(AVect)
        Norm = 0
        For I = 0 To N
            Norm = Norm + AVect(I) ^ 2
        Next
        Norm = Math.Sqrt(Norm)
        For I = 0 To N
            ' A zero vector makes Norm 0 and every element 0/0 = NaN; Double division raises no
            ' error here.
            AVect(I) = AVect(I) / Norm
        Next
    End Sub

    Public Shared Sub MatAddMat(ByRef A(,) As Double, ByRef B(,) As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer

        ' C takes A's shape. B must be at least as large, or the overrun is logged with C partly
        ' filled.
        ReDim C(UBound(A, 1), UBound(A, 2))
        On Error GoTo ErrorHandler:
        For nRow = LBound(A, 1) To UBound(A, 1)
            For nCol = LBound(A, 2) To UBound(A, 2)
                C(nRow, nCol) = A(nRow, nCol) + B(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatAddMat")
        Resume ExitHere
    End Sub

    Public Shared Sub MatAddMatInPlace(ByRef A(,) As Double, ByRef B(,) As Double)
        Dim nRow As Integer, nCol As Integer

        On Error GoTo ErrorHandler:
        For nRow = LBound(A, 1) To UBound(A, 1)
            For nCol = LBound(A, 2) To UBound(A, 2)
                A(nRow, nCol) = A(nRow, nCol) + B(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatAddMatInPlace")
        Resume ExitHere
    End Sub

    Public Shared Sub MatSubVal(ByVal X As Double, ByRef A(,) As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer

        ReDim C(UBound(A, 1), UBound(A, 2))
        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                C(nRow, nCol) = A(nRow, nCol) - X
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ' On failure C becomes a 2 x 2 matrix with the bad-data value at (1, 1) and zeros
        ' elsewhere, the error shape shared by the other operations that return a new matrix.
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatSubVal")
        Resume ExitHere
    End Sub

    Public Shared Sub MatSubValInPlace(ByVal X As Double, ByRef A(,) As Double)
        Dim nRow As Integer, nCol As Integer

        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = A(nRow, nCol) - X
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatSubValInPlace")
        Resume ExitHere
    End Sub

    Public Shared Sub MatSubMat(ByRef A(,) As Double, ByRef B(,) As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer

        ReDim C(UBound(A, 1), UBound(A, 2))
        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                C(nRow, nCol) = A(nRow, nCol) - B(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatSubMat")
        Resume ExitHere
    End Sub

    Public Shared Sub MatSubMatInPlace(ByRef A(,) As Double, ByRef B(,) As Double)
        Dim nRow As Integer, nCol As Integer

        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = A(nRow, nCol) - B(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatSubMatInPlace")
        Resume ExitHere
    End Sub

    Public Shared Sub MatAddVal(ByRef A(,) As Double, ByVal X As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer

        ReDim C(UBound(A, 1), UBound(A, 2))
        On Error GoTo ErrorHandler:
        For nRow = LBound(A, 1) To UBound(A, 1)
            For nCol = LBound(A, 2) To UBound(A, 2)
                C(nRow, nCol) = A(nRow, nCol) + X
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatAddVal")
        Resume ExitHere
    End Sub

    Public Shared Sub MatAddValInPlace(ByRef A(,) As Double, ByVal X As Double)
        Dim nRow As Integer, nCol As Integer

        On Error GoTo ErrorHandler:
        For nRow = LBound(A, 1) To UBound(A, 1)
            For nCol = LBound(A, 2) To UBound(A, 2)
                A(nRow, nCol) = A(nRow, nCol) + X
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatAddValInPlace")
        Resume ExitHere
    End Sub

    Public Shared Sub VectAddVect(ByRef AVect() As Double, ByRef BVect() As Double, ByRef CVect() As Double)
        Dim I As Integer

        ReDim CVect(UBound(AVect))
        For I = 0 To UBound(AVect)
            CVect(I) = AVect(I) + BVect(I)
        Next
    End Sub

    Public Shared Sub VectAddScaledVect(ByRef AVect() As Double, ByVal X As Double, ByRef BVect() As Double, ByRef CVect() As Double)
        Dim I As Integer

        ReDim CVect(UBound(AVect))
        For I = 0 To UBound(AVect)
            CVect(I) = AVect(I) + X * BVect(I)
        Next
    End Sub

    Public Shared Function VectTransMultVect(ByRef AVect() As Double, ByRef BVect() As Double) As Double
        Dim I As Integer

        '  Returns A * B   = A[0]B[0]  + ... + A[n-1]B[n-1]
        VectTransMultVect = 0
        For I = 0 To UBound(AVect)
            VectTransMultVect = VectTransMultVect + AVect(I) * BVect(I)
        Next
    End Function

    Public Shared Sub VectMultVal(ByRef AVect() As Double, ByVal X As Double, ByRef BVect() As Double)
        Dim I As Integer

        ReDim BVect(UBound(AVect))
        For I = 0 To UBound(AVect)
            BVect(I) = X * AVect(I)
        Next
    End Sub

    Public Shared Sub VectMultValInPlace(ByRef AVect() As Double, ByVal X As Double)
        Dim I As Integer

        For I = 0 To UBound(AVect)
            AVect(I) = AVect(I) * X
        Next
    End Sub

    Public Shared Sub MatMultVal(ByRef A(,) As Double, ByRef B As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer

        ReDim C(UBound(A, 1), UBound(A, 2))
        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                C(nRow, nCol) = B * A(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatMultVal")
        Resume ExitHere
    End Sub

    Public Shared Sub MatMultValInPlace(ByRef A(,) As Double, ByRef B As Double)
        Dim nRow As Integer, nCol As Integer

        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = B * A(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatMultValInPlace")
        Resume ExitHere
    End Sub

    Public Shared Sub MatMultVect(ByRef A(,) As Double, ByRef BVect() As Double, ByRef CVect() As Double)
        Dim I As Integer, J As Integer
        Dim Total As Double

        ' CVect gets one element per row of A. On a runtime error the handler leaves a
        ' two-element vector whose element 1 is the bad-data value.
        ReDim CVect(UBound(A, 1))

        On Error GoTo ErrorHandler:
        For J = 0 To UBound(A, 1)
            ' Prefilling with the bad-data value means a dimension mismatch returns a vector of
            ' bad values.
            CVect(J) = mfBadDataVal
        Next

        If UBound(A, 2) <> UBound(BVect) Then
            ReportError("Incompatible matrix dimensions", "MatMultVect")
            Exit Sub
        End If
        For I = 0 To UBound(A, 1)
            Total = 0
            For J = 0 To UBound(BVect)
                Total = Total + BVect(J) * A(I, J)
            Next
            CVect(I) = Total
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim CVect(1)
        CVect(1) = mfBadDataVal
        ReportError(Err.Description, "MatMultVect")
        Resume ExitHere
    End Sub

    Public Shared Sub MatMultVectInPlace(ByRef A(,) As Double, ByRef BVect() As Double)
        Dim I As Integer, J As Integer
        Dim Total As Double
        Dim DummyVect() As Double

        ' Results go through DummyVect because BVect is read for every row. A dimension mismatch
        ' exits before the copy and leaves BVect unchanged; otherwise BVect gets one element per
        ' row of A.
        ReDim DummyVect(UBound(A, 1))

        On Error GoTo ErrorHandler:
        For J = 0 To UBound(A, 1)
            DummyVect(J) = mfBadDataVal
        Next

        If UBound(A, 2) <> UBound(BVect) Then
            ReportError("Incompatible matrix dimensions", "MatMultVect")
            Exit Sub
        End If
        For I = 0 To UBound(A, 1)
            Total = 0
            For J = 0 To UBound(BVect)
                Total = Total + BVect(J) * A(I, J)
            Next
            DummyVect(I) = Total
        Next

CopyBack:
        ' The handler also resumes here, so after a runtime error BVect gets the finished rows and
        ' the bad-data value for the rest.
        ReDim BVect(UBound(DummyVect))
        For J = 0 To UBound(BVect)
            BVect(J) = DummyVect(J)
        Next
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatMultVectInPlace")
        Resume CopyBack
    End Sub

    Public Shared Sub MatMultMat(ByRef A(,) As Double, ByRef B(,) As Double, ByRef C(,) As Double)
        Dim I As Integer, J As Integer, K As Integer
        Dim Total As Double

        ReDim C(UBound(A, 1), UBound(B, 2))

        On Error GoTo ErrorHandler:

        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(B, 2)
                ' Prefilled so a dimension mismatch returns a full-size matrix of bad-data values.
                C(I, J) = mfBadDataVal
            Next
        Next

        If UBound(A, 2) <> UBound(B, 1) Then
            ReportError("Incompatible matrix dimensions", "MatMultMat)")
            Exit Sub
        End If
        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(B, 2)
                Total = 0
                For K = 0 To UBound(A, 2)
                    Total = Total + A(I, K) * B(K, J)
                Next
                C(I, J) = Total
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatMultMat")
        Resume ExitHere
    End Sub

    Public Shared Sub MatMultMatInPlace(ByRef A(,) As Double, ByRef B(,) As Double)
        Dim I As Integer, J As Integer, K As Integer
        Dim Total As Double
        Dim TempMat(,) As Double

        ' Products go into TempMat because A is read for every term; writing into A directly would
        ' change elements still needed. A is then resized to the product's shape and gets the
        ' result.
        ReDim TempMat(UBound(A, 1), UBound(B, 2))

        On Error GoTo ErrorHandler:
        If UBound(A, 2) <> UBound(B, 1) Then
            ReportError("Incompatible matrix dimensions", "MatMultMat)")
            Exit Sub
        End If
        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(B, 2)
                Total = 0
                For K = 0 To UBound(A, 2)
                    Total = Total + A(I, K) * B(K, J)
                Next
                TempMat(I, J) = Total
            Next
        Next

CopyBack:
        ReDim A(UBound(TempMat, 1), UBound(TempMat, 2))
        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(B, 2)
                A(I, J) = TempMat(I, J)
            Next
        Next
        Exit Sub
ErrorHandler:
        For I = 0 To UBound(A, 1)
            For J = 0 To UBound(B, 2)
                TempMat(I, J) = mfBadDataVal
            Next
        Next
        ReportError(Err.Description, "MatMultMatInPlace")
        Resume CopyBack
    End Sub

    Public Shared Sub MatDivVal(ByRef A(,) As Double, ByVal X As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer

        ReDim C(UBound(A, 1), UBound(A, 2))

        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                ' Dividing by zero gives infinity or NaN in Double arithmetic, not an error, so
                ' the handler is not reached.
                C(nRow, nCol) = A(nRow, nCol) / X
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatDivVal")
        Resume ExitHere
    End Sub

    Public Shared Sub MatDivValInPlace(ByRef A(,) As Double, ByVal X As Double)
        Dim nRow As Integer, nCol As Integer

        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = A(nRow, nCol) / X
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "MatDivValInPlace")
        Resume ExitHere
    End Sub

    Public Shared Sub MatTrans(ByRef A(,) As Double, ByRef C(,) As Double)
        Dim nRow As Integer, nCol As Integer
        ' C's bounds are A's, swapped.
        ReDim C(UBound(A, 2), UBound(A, 1))

        On Error GoTo ErrorHandler:
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                C(nCol, nRow) = A(nRow, nCol)
            Next
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReDim C(1, 1)
        C(1, 1) = mfBadDataVal
        ReportError(Err.Description, "MatTrans")
        Resume ExitHere
    End Sub

    Public Shared Sub MatIdentity(ByRef A(,) As Double)
        Dim nRow As Integer, nCol As Integer

        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                ' On a non-square matrix, ones go on the leading diagonal only.
                A(nRow, nCol) = IIf(nRow = nCol, 1, 0)
            Next
        Next
    End Sub

    Public Shared Sub MatZero(ByRef A(,) As Double)
        Dim nRow As Integer, nCol As Integer

        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = 0
            Next
        Next
    End Sub

    Public Shared Sub MatRandom(ByRef A(,) As Double, ByVal Xlow As Double, ByVal XHi As Double)
        Dim nRow As Integer, nCol As Integer

        Randomize(Timer)
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                ' Rnd is at least 0 and below 1, so values fall in [Xlow, XHi).
                A(nRow, nCol) = Xlow + (XHi - Xlow) * Rnd()
            Next
        Next
    End Sub

    Public Shared Sub MatRandomNormal(ByRef A(,) As Double, ByVal Mean As Double, ByVal Sdev As Double)
        Dim nRow As Integer, nCol As Integer
        Randomize(Timer)
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = RandNorm(Mean, Sdev)
            Next
        Next
    End Sub

    Private Shared Function RandNorm(ByVal Mean As Double, ByVal Sdev As Double) As Double
        Static bSpare As Boolean
        Static fSpareVal As Double
        Dim fac As Double, rsq As Double, V1 As Double, V2 As Double

        If bSpare Then
            RandNorm = Mean + Sdev * fSpareVal
            bSpare = False
        Else
            Do
                ' Polar method: a point (V1, V2) is kept only inside the unit circle, and V2 * fac
                ' is then a standard normal value, scaled by Sdev and shifted by Mean.
                V1 = 2 * Rnd() - 1.0
                V2 = 2 * Rnd() - 1.0
                rsq = V1 * V1 + V2 * V2
            Loop Until rsq <= 1
            fac = Math.Sqrt(-2.0# * Math.Log(rsq) / rsq)
            RandNorm = Mean + Sdev * (V2 * fac)
        End If
    End Function

    Public Shared Sub MatFill(ByRef A(,) As Double, ByVal X As Double)
        Dim nRow As Integer, nCol As Integer
        For nRow = 0 To UBound(A, 1)
            For nCol = 0 To UBound(A, 2)
                A(nRow, nCol) = X
            Next
        Next
    End Sub

    Public Shared Sub OpMult_Vect_VectT(ByRef AVect() As Double, ByRef BVect() As Double, ByRef CMat(,) As Double)
        '  Returns  A x B   = | A[0]B[0]    ...     A[0]B[n-1] |
        '                     |   ...                          |
        '                     | A[n-1]B[0]  ...  A[n-1]B[n-1]  |
        ' This type of operation is called 'outer' product & results in a matrix
        '  A . BT
        ' for column vectors A,B (the T on B indicates a transposed vector)
        Dim nRow As Integer, nCol As Integer

        If UBound(AVect) = UBound(BVect) Then
            ' Both vectors must have the same length. Example: (1, 2) and (3, 4) give rows (3, 4)
            ' and (6, 8).
            ReDim CMat(UBound(AVect), UBound(BVect))

            For nRow = 0 To UBound(AVect)
                For nCol = 0 To UBound(BVect)
                    CMat(nRow, nCol) = AVect(nRow) * BVect(nCol)
                Next
            Next
        Else
            ReDim CMat(0, 0)
            ' The error marker here is the fixed -1.1E+30, not the bad-data value.
            CMat(0, 0) = -1.1E+30
        End If
    End Sub

    Public Shared Function OpMult_VectT_Vect(ByRef AVect() As Double, ByRef BVect() As Double) As Double
        '  Returns A * B   = A[0]B[0]  + ... + A[n-1]B[n-1]
        ' This type of operation is called 'inner' product & results in a scalar
        ' for column vectors A,B
        Dim nR As Integer

        If UBound(AVect) = UBound(BVect) Then
            OpMult_VectT_Vect = 0
            For nR = 0 To UBound(AVect)
                OpMult_VectT_Vect = OpMult_VectT_Vect + AVect(nR) * BVect(nR)
            Next
        Else
            OpMult_VectT_Vect = -1.1E+30
        End If
    End Function

    Public Shared Function OpMult_VectT_Mat_SameVect(ByRef BVect() As Double, ByRef AMat(,) As Double) As Double
        Dim CVect() As Double
        Dim nCol As Integer

        If UBound(BVect) = UBound(AMat, 1) And UBound(BVect) = UBound(AMat, 2) Then
            ReDim CVect(UBound(BVect))
            MatMultVect(AMat, BVect, CVect)

            OpMult_VectT_Mat_SameVect = 0
            For nCol = 0 To UBound(BVect)
                OpMult_VectT_Mat_SameVect = OpMult_VectT_Mat_SameVect + CVect(nCol) * BVect(nCol)
            Next
        Else
            OpMult_VectT_Mat_SameVect = -1.1E+30
        End If
    End Function

    Public Shared Sub OpMult_Vect_VectT_Mat(ByRef AVect() As Double, ByRef BVect() As Double, ByRef AMat(,) As Double, ByRef CMat(,) As Double)
        '  Returns AMat * (A x BT), where A x BT is the outer product of A and B

        Dim n As Integer
        Dim BtA(,) As Double

        ReDim BtA(1, 1)

        n = UBound(AVect)
        If n = UBound(BVect) And n = UBound(AMat, 1) And n = UBound(AMat, 2) Then
            OpMult_Vect_VectT(AVect, BVect, BtA)       ' (n+1 x n+1) mat
            MatMultMat(AMat, BtA, CMat)                 ' AMat(n+1 x n+1), BtA (n+1 x n+1) --> CMat (n+1 x n+1)
        Else
            ReDim CMat(0, 0)        'Set error flag
            CMat(0, 0) = -1.1E+30
        End If
    End Sub

    Public Shared Sub OpMult_Mat_Vect_VectT(ByRef AVect() As Double, ByRef BVect() As Double, ByRef AMat(,) As Double, ByRef CMat(,) As Double)
        ' Gives the same AMat * (A x BT) as OpMult_Vect_VectT_Mat, with the same argument order.
        OpMult_Vect_VectT_Mat(AVect, BVect, AMat, CMat)
    End Sub


    ' ------------------------------------------------------------------------
    ' Hypotenuse without destructive underflow or overflow
    ' ------------------------------------------------------------------------
    Private Shared Function Pythag(ByVal A As Double, ByVal B As Double) As Double
        Dim T1 As Double, T2 As Double, R As Double

        ' Dividing by the larger magnitude keeps the squared term at most 1. Example (3, 4): R =
        ' 0.75, result 4 * Sqrt(1.5625) = 5. Two zeros give 0 instead of 0/0.
        T1 = Math.Abs(A)
        T2 = Math.Abs(B)
        If T1 > T2 Then
            R = T2 / T1
            Pythag = T1 * Math.Sqrt(1 + R ^ 2)
        Else
            R = T1 / T2
            Pythag = IIf(T2 = 0, 0.0#, T2 * Math.Sqrt(1 + R ^ 2))
        End If
    End Function


    ' ------------------------------------------------------------------------
    ' LU decomposition
    ' ------------------------------------------------------------------------
    'Find the maximum coefficient of each row and use its inverse as the row scale.
    'For each column, the row with the largest scaled element becomes the pivot row
    'and is swapped with the row holding the diagonal element.
    'pivotIndex records the row swaps and must be sized by the calling routine.
    Public Shared Sub LuDecomp(ByRef A(,) As Double, ByVal nNumRows As Integer, ByRef pivotIndex() As Integer, ByRef Factor As Double)
        '          Decomposes matrix A into lower and upper triangular matrices using Crout's method.
        '          The matrix A is overwritten by the lu matrix.
        Dim RowCount As Integer, PivotRowCount As Integer, LowRowCount As Integer
        ' On return, A holds L below the diagonal (unit diagonal implied) and U on and above it.
        ' Factor is negated per row swap, so it ends at +1 or -1 for the determinant sign.
        ' pivotIndex needs nNumRows elements.
        Dim RowSum As Double
        Dim TempRowVal As Double                    'Holds value of largest row element
        Dim PivotRowVal As Double
        Dim NewSumVal As Double
        Dim PivotInv As Double
        Dim RowMaxValArr() As Double                'Saves inverse of largest val of each row (singular matrix check)
        Dim nPivot As Integer

        Const TOL = 1.0E-20

        nPivot = 0

        On Error GoTo ErrorHandler:
        ReDim RowMaxValArr(nNumRows)

        Factor = 1

        For RowCount = 0 To nNumRows - 1
            TempRowVal = 0
            For PivotRowCount = 0 To nNumRows - 1
                PivotRowVal = Math.Abs(A(RowCount, PivotRowCount))
                If PivotRowVal > TempRowVal Then
                    TempRowVal = PivotRowVal
                End If
            Next
            ' A row with no nonzero element stops the routine before A is changed, since this
            ' first pass only reads A.
            If TempRowVal = 0 Then
                ReportError("Singular matrix", "LuDecomp")
                Exit Sub
            End If
            ' Implicit scaling: pivots are compared as |value| / row maximum, so multiplying a row
            ' by a constant does not change the pivot choice.
            RowMaxValArr(RowCount) = 1.0 / TempRowVal
        Next

        For PivotRowCount = 0 To nNumRows - 1
            For RowCount = 0 To PivotRowCount - 1
                RowSum = A(RowCount, PivotRowCount)
                For LowRowCount = 0 To RowCount - 1
                    RowSum = RowSum - A(RowCount, LowRowCount) * A(LowRowCount, PivotRowCount)
                Next
                A(RowCount, PivotRowCount) = RowSum
            Next
            TempRowVal = 0
            For RowCount = PivotRowCount To nNumRows - 1
                RowSum = A(RowCount, PivotRowCount)
                For LowRowCount = 0 To PivotRowCount - 1
                    RowSum = RowSum - A(RowCount, LowRowCount) * A(LowRowCount, PivotRowCount)
                Next
                A(RowCount, PivotRowCount) = RowSum
                NewSumVal = RowMaxValArr(RowCount) * Math.Abs(RowSum)
                ' >= lets a later row win a tie; when every candidate is zero, the last row is
                ' chosen.
                If NewSumVal >= TempRowVal Then
                    TempRowVal = NewSumVal
                    nPivot = RowCount
                End If
            Next

            'Do we need a row swap?
            If PivotRowCount <> nPivot Then
                For LowRowCount = 0 To nNumRows - 1
                    NewSumVal = A(nPivot, LowRowCount)
                    A(nPivot, LowRowCount) = A(PivotRowCount, LowRowCount)
                    A(PivotRowCount, LowRowCount) = NewSumVal
                Next
                Factor = -Factor
                ' The moved row's scale follows it; the scale of the row now at PivotRowCount is
                ' not needed again.
                RowMaxValArr(nPivot) = RowMaxValArr(PivotRowCount)
            End If

            pivotIndex(PivotRowCount) = nPivot

            'Replace a zero pivot by a tiny value
            If A(PivotRowCount, PivotRowCount) = 0 Then
                ' A zero pivot becomes 1E-20 so elimination can continue. The result is then
                ' near-singular rather than an error, and nothing is logged.
                A(PivotRowCount, PivotRowCount) = TOL
            End If

            'Divide by pivot element
            If (PivotRowCount <> nNumRows - 1) Then
                PivotInv = 1 / A(PivotRowCount, PivotRowCount)
                For RowCount = PivotRowCount + 1 To nNumRows - 1
                    A(RowCount, PivotRowCount) = PivotInv * A(RowCount, PivotRowCount)
                Next
            End If
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "LuDecomp")
        Resume ExitHere
    End Sub

    'Forward substitution starts at the first non-zero element of the right hand side
    Public Shared Sub LuBackSubst(ByRef A(,) As Double, ByVal nNumRows As Integer, ByRef pivotIndex() As Integer, ByRef BVect() As Double)
        Dim I As Integer
        Dim PivotRowNum As Integer
        Dim RowSum As Double
        Dim AnyNonZeroCoeffFound As Integer
        Dim RowCount As Integer

        ' Leading zeros of the permuted right-hand side add nothing to the forward sums, so the
        ' sums start at the first nonzero. Example: permuted b = (0, 0, 5, ...) sets the marker to
        ' 3, and later rows sum from column 2.
        AnyNonZeroCoeffFound = 0

        On Error GoTo ErrorHandler:
        For I = 0 To nNumRows - 1
            'pivotIndex entries give the row that was swapped into row I during decomposition,
            'so the right hand side is unscrambled as we go
            PivotRowNum = pivotIndex(I)
            RowSum = BVect(PivotRowNum)

            BVect(PivotRowNum) = BVect(I)

            'AnyNonZeroCoeffFound = 1 + index of the first non-zero element of BVect
            If AnyNonZeroCoeffFound <> 0 Then
                For RowCount = AnyNonZeroCoeffFound - 1 To I - 1
                    RowSum = RowSum - A(I, RowCount) * BVect(RowCount)
                Next
            ElseIf RowSum <> 0 Then
                AnyNonZeroCoeffFound = I + 1
            End If
            BVect(I) = RowSum
        Next

        'Perform back substitution once done with forward substitution
        For I = nNumRows - 1 To 0 Step -1
            RowSum = BVect(I)
            For RowCount = I + 1 To nNumRows - 1
                RowSum = RowSum - A(I, RowCount) * BVect(RowCount)
            Next
            ' BVect is overwritten with the solution. A must hold the LuDecomp form and pivotIndex
            ' its swaps.
            BVect(I) = RowSum / A(I, I)
        Next
ExitHere:
        Exit Sub
ErrorHandler:
        ReportError(Err.Description, "LuBackSubst")
        Resume ExitHere
    End Sub

    Public Shared Sub MV_LUBackSubst(ByRef A(,) As Double, ByRef Index() As Integer, ByVal nNumRows As Integer, ByRef B() As Double)
        Dim I As Integer, L As Integer, j As Integer
        Dim RowStart As Integer
        Dim SaxPY As Double

        'A is assumed to hold the LU form produced by MV_LUDecomp
        RowStart = -1
        'Forward substitution
        For I = 0 To nNumRows - 1
            L = Index(I)
            SaxPY = B(L)
            B(L) = B(I)
            If RowStart > -1 Then
                For j = RowStart To I - 1
                    SaxPY = SaxPY - A(I, j) * B(j)
                Next
            ElseIf SaxPY <> 0 Then
                RowStart = I
            End If
            B(I) = SaxPY
        Next

        'Back substitution
        For I = nNumRows - 1 To 0 Step -1
            SaxPY = B(I)
            For j = I + 1 To nNumRows - 1
                SaxPY = SaxPY - A(I, j) * B(j)
            Next
            B(I) = SaxPY / A(I, I)
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' Crout's method for decomposing a matrix with implicit partial pivoting
    ' ------------------------------------------------------------------------
    Public Shared Sub MV_LUDecomp(ByRef A(,) As Double, ByRef Index() As Integer, ByVal nNumRows As Integer)
        Dim I As Integer, J As Integer, K As Integer
        Dim Imax As Integer
        Dim LargestSum As Double, Sum As Double, Dummy As Double, AbsVal As Double
        ' vv has at least 51 elements whatever nNumRows is.
        Dim vv(Math.Max(nNumRows, 50)) As Double 'Scaling factor

        'Find the largest element of each row for the implicit scaling
        For I = 0 To nNumRows - 1
            LargestSum = 0
            For J = 0 To nNumRows - 1
                AbsVal = Math.Abs(A(I, J))
                If (AbsVal > LargestSum) Then LargestSum = AbsVal
            Next

            'Did we get a useless matrix with all 0 row?
            If (LargestSum = 0) Then
                ' An all-zero row stops the routine before A is changed. Callers detect this by a
                ' rise in GetErrorCount.
                ReportError("Calculations error", "MV_LUDecomp")
                Exit Sub
            End If

            vv(I) = 1 / LargestSum
        Next

        'Loop over the columns
        For J = 0 To nNumRows - 1
            'Upper triangle (beta values)
            For I = 0 To J - 1
                Sum = A(I, J)
                For K = 0 To I - 1
                    Sum = Sum - A(I, K) * A(K, J)
                Next
                A(I, J) = Sum
            Next

            'Diagonal and lower triangle (alpha values), searching for the largest pivot
            LargestSum = 0
            For I = J To nNumRows - 1
                Sum = A(I, J)
                For K = 0 To J - 1
                    Sum = Sum - A(I, K) * A(K, J)
                Next
                A(I, J) = Sum
                Dummy = vv(I) * Math.Abs(Sum)
                If (Dummy >= LargestSum) Then
                    LargestSum = Dummy
                    Imax = I
                End If
            Next

            'Swap rows if needed
            If (J <> Imax) Then
                For K = 0 To nNumRows - 1
                    Dummy = A(Imax, K)
                    A(Imax, K) = A(J, K)
                    A(J, K) = Dummy
                Next
                vv(Imax) = vv(J)
            End If
            ' Index must hold nNumRows elements. No sign factor is returned, so callers count
            ' Index(J) <> J to get the swap parity.
            Index(J) = Imax

            'Replace a zero pivot by a tiny value
            If A(J, J) = 0 Then A(J, J) = 1.0E-15

            'Divide by the pivot element
            If J <> nNumRows Then
                Dummy = 1 / A(J, J)
                For I = J + 1 To nNumRows - 1
                    A(I, J) = A(I, J) * Dummy
                Next
            End If
        Next
    End Sub

    Public Shared Function MV_LUDeterminant(ByRef A(,) As Double, ByVal nNumRows As Integer, ByVal rowSwapFlag As Integer) As Double
        Dim I As Integer
        ' rowSwapFlag is the starting multiplier, +1 or -1 by swap parity. Example: diagonal 2, 3
        ' with -1 gives -6.
        MV_LUDeterminant = rowSwapFlag
        For I = 0 To nNumRows - 1
            MV_LUDeterminant = MV_LUDeterminant * A(I, I)
        Next
    End Function

    Public Shared Sub MV_LUInverse(ByRef A(,) As Double, ByRef InvA(,) As Double, ByRef Index() As Integer, ByVal nNumRows As Integer)
        Dim I As Integer, j As Integer
        ' A must already hold the MV_LUDecomp form. InvA is written, not resized, so the caller
        ' sizes it nNumRows x nNumRows.
        Dim Column(nNumRows) As Double

        'Solve for the columns of the inverse one at a time
        For j = 0 To nNumRows - 1
            For I = 0 To nNumRows - 1
                Column(I) = 0
            Next
            Column(j) = 1
            MV_LUBackSubst(A, Index, nNumRows, Column)
            For I = 0 To nNumRows - 1
                InvA(I, j) = Column(I)
            Next
        Next
    End Sub

    Public Shared Function MatDeterminant(ByRef A(,) As Double, ByVal nNumRows As Integer) As Double
        Dim I As Integer
        Dim Index() As Integer
        Dim Det As Double
        Dim lastErrNum As Integer

        ReDim Index(nNumRows)

        lastErrNum = GetErrorCount()
        ' A is overwritten with its LU form.
        MV_LUDecomp(A, Index, nNumRows)
        If GetErrorCount() <> lastErrNum Then
            ' An all-zero row returns the bad-data value. A singular matrix without such a row
            ' returns a tiny value instead, because zero pivots become 1E-15.
            MatDeterminant = mfBadDataVal
            Exit Function
        End If

        ' Example: Index = (1, 1) for a 2 x 2 matrix means one swap, so the product of the
        ' diagonal is negated.
        Det = 1
        For I = 0 To nNumRows - 1
            'Each row swap changes the sign of the determinant
            If Index(I) <> I Then Det = -Det
            Det = Det * A(I, I)
        Next

        MatDeterminant = Det
    End Function

    Public Shared Sub MatInverse(ByRef A(,) As Double, ByVal nNumRows As Integer)     ' Simply replace the mat A
        Dim I As Integer, J As Integer
        Dim Index() As Integer
        Dim X() As Double
        Dim InvA(,) As Double
        Dim lastErrNum As Integer

        ReDim X(nNumRows)
        ReDim Index(nNumRows)

        lastErrNum = GetErrorCount()
        MV_LUDecomp(A, Index, nNumRows)
        If GetErrorCount() <> lastErrNum Then
            ' On failure two entries are logged, the decomposition's and this one, and A is left
            ' as passed in.
            ReportError("Error", "MatInverse")
            Exit Sub
        End If

        'Solve for the columns of the inverse one at a time
        ReDim InvA(nNumRows, nNumRows)
        For J = 0 To nNumRows - 1
            For I = 0 To nNumRows - 1
                X(I) = 0
            Next
            X(J) = 1
            MV_LUBackSubst(A, Index, nNumRows, X)
            For I = 0 To nNumRows - 1
                InvA(I, J) = X(I)
            Next
        Next

        'The LU form is needed for every column, so A is replaced only at the end
        For J = 0 To nNumRows - 1
            For I = 0 To nNumRows - 1
                A(I, J) = InvA(I, J)
            Next
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' Back substitution using LU decomposition
    '  -Solves a set of n simultaneous linear equations Ax = b
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveLU(ByRef A(,) As Double, ByRef BVect() As Double, ByVal nCount As Integer)
        Dim Det As Double
        Dim Index() As Integer
        Dim errCount As Integer

        ReDim Index(nCount)

        Det = 1
        errCount = GetErrorCount()
        LuDecomp(A, nCount, Index, Det)
        ' On success A holds the LU form and BVect the solution. If the decomposition fails, BVect
        ' is unchanged.
        If GetErrorCount() > errCount Then Exit Sub
        LuBackSubst(A, nCount, Index, BVect)
    End Sub

    ' ------------------------------------------------------------------------
    ' Iterative improvement - rarely used
    ' ------------------------------------------------------------------------
    Public Shared Sub LuImprove(ByRef A(,) As Double, ByRef ALud(,) As Double, ByRef pivotIndex() As Integer, ByRef BVect() As Double, ByRef Xvect() As Double, ByVal nCount As Integer)
        '        Improves the solution vector Xvect for a given set of simultaneous linear
        '        equations  Ax = b, by performing a single iteration of iterative improvement.
        '        ALud must have been decomposed using LuDecomp(), and pivotIndex must
        '        have been found using the same routine.
        Dim I As Integer, J As Integer
        Dim Sum As Double
        Dim r() As Double

        ReDim r(nCount)
        For I = 0 To nCount - 1
            ' Starting the sum at -b gives r = A.x - b. The original A is used here, not ALud,
            ' because ALud holds the LU factors.
            Sum = -BVect(I)
            For J = 0 To nCount - 1
                Sum = Sum + A(I, J) * Xvect(J)
            Next
            r(I) = Sum
        Next
        ' Solving ALud.d = r gives the correction d, which is subtracted. An exact x gives r = 0
        ' and is left unchanged.
        LuBackSubst(ALud, nCount, pivotIndex, r)
        For I = 0 To nCount - 1
            Xvect(I) = Xvect(I) - r(I)
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' Back substitution using LU decomposition and Iterative Improvement
    '  -Solves a set of n simultaneous linear equations Ax = b
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveLU_Ex(ByRef A(,) As Double, ByRef B() As Double, ByVal nCount As Integer)
        Dim Det As Double
        Dim Index() As Integer
        Dim errCount As Integer
        Dim ATemp(,) As Double
        Dim BTemp() As Double

        Det = 1

        errCount = GetErrorCount()

        ReDim BTemp(UBound(B))
        ReDim Index(nCount)
        ReDim ATemp(1, 1)
        ATemp(0, 0) = 0

        ' LuDecomp overwrites A, and the improvement step needs the original matrix to form the
        ' residual, so A and B are copied first.
        DuplicateMat(A, ATemp)                  'Save A mat for the iterative improvement step
        DuplicateVector(B, BTemp)
        LuDecomp(A, nCount, Index, Det)

        If GetErrorCount() > errCount Then Exit Sub
        ' B still holds the right-hand side and is passed as the starting guess. One step moves
        ' any x to x - A^-1(Ax - b) = A^-1 b, so B ends holding the solution. The residual comes
        ' from the saved copy ATemp, because A now holds LU factors.
        LuImprove(ATemp, A, Index, BTemp, B, nCount)
    End Sub

    ' ------------------------------------------------------------------------
    ' Singular value decomposition. SvdDecomp replaces the m x n matrix A with
    ' the product U * W * VT of three matrices; U (m x n) is column orthogonal
    ' so that UT * U = I; W is a diagonal n x n matrix with its diagonal
    ' elements - the singular values wi >= 0; V (n x n) is an orthogonal
    ' matrix.  Wi is returned as a vector, and V (not VT) is a matrix.  The
    ' decomposition is by bidiagonalisation followed by QR
    ' diagonalisation.  Can be used for solving homogeneous equations,
    ' inverting symmetric matrices and solving equality constrained least-
    ' squares problems.
    ' ------------------------------------------------------------------------
    Public Shared Sub SvdDecomp(ByRef A(,) As Double, ByVal nNumRows As Integer, ByVal nNumCols As Integer, ByRef W() As Double, ByRef V(,) As Double)
        ' A is overwritten by U. W and V are written, not resized, so the caller must size them.
        Dim Flag As Boolean
        Dim I As Integer, J As Integer, K As Integer, L As Integer
        Dim nm As Integer, Its As Integer
        Dim c As Double, F As Double, h As Double, s As Double, x As Double, y As Double, z As Double
        Dim Anorm As Double, G As Double, Scale As Double
        Dim RV1() As Double

        ' RV1 holds the superdiagonal of the bidiagonal form; RV1(0) is set from Scale * G while
        ' both are zero, so it is zero.
        ReDim RV1(nNumRows - 1)

        L = 0
        nm = 0
        G = 0
        Scale = 0
        Anorm = 0

        'Householder reduction to bidiagonal form
        For I = 0 To nNumRows - 1
            L = I + 2
            RV1(I) = Scale * G
            G = 0
            s = 0
            Scale = 0
            If I < nNumCols Then
                For K = I To nNumCols - 1
                    Scale = Scale + Math.Abs(A(K, I))
                Next
                If Scale <> 0 Then
                    For K = I To nNumCols - 1
                        A(K, I) = A(K, I) / Scale
                        s = s + A(K, I) ^ 2
                    Next
                    F = A(I, I)
                    G = -Sign(Math.Sqrt(s), F)
                    h = F * G - s
                    A(I, I) = F - G
                    For J = L - 1 To nNumRows - 1
                        s = 0
                        For K = I To nNumCols - 1
                            s = s + A(K, I) * A(K, J)
                        Next
                        F = s / h
                        For K = I To nNumCols - 1
                            A(K, J) = A(K, J) + F * A(K, I)
                        Next
                    Next
                    For K = I To nNumCols - 1
                        A(K, I) = Scale * A(K, I)
                    Next
                End If
            End If
            W(I) = Scale * G
            G = 0
            s = 0
            Scale = 0
            If (I + 1 <= nNumCols) And (I <> nNumRows) Then
                For K = L - 1 To nNumRows - 1
                    Scale = Scale + Math.Abs(A(I, K))
                Next
                If Scale <> 0 Then
                    For K = L - 1 To nNumRows - 1
                        A(I, K) = A(I, K) / Scale
                        s = s + A(I, K) * A(I, K)
                    Next
                    F = A(I, L - 1)
                    G = -Sign(Math.Sqrt(s), F)
                    h = F * G - s
                    A(I, L - 1) = F - G
                    For K = L - 1 To nNumRows - 1
                        RV1(K) = A(I, K) / h
                    Next
                    For J = L - 1 To nNumCols - 1
                        s = 0
                        For K = L - 1 To nNumRows - 1
                            s = s + A(J, K) * A(I, K)
                        Next
                        For K = L - 1 To nNumRows - 1
                            A(J, K) = A(J, K) + s * RV1(K)
                        Next
                    Next
                    For K = L - 1 To nNumRows - 1
                        A(I, K) = Scale * A(I, K)
                    Next
                End If
            End If
            ' Anorm is the largest |W(I)| + |RV1(I)| of the bidiagonal form and is the scale for
            ' the negligibility tests in the diagonalisation.
            Anorm = Max(Anorm, Math.Abs(W(I)) + Math.Abs(RV1(I)))
        Next

        'Accumulate right-hand transformation
        For I = nNumRows - 1 To 0 Step -1
            If I < nNumRows - 1 Then
                If G <> 0 Then
                    For J = L To nNumRows - 1
                        'double division to avoid possible underflow
                        V(J, I) = (A(I, J) / A(I, L)) / G
                    Next
                    For J = L To nNumRows - 1
                        s = 0
                        For K = L To nNumRows - 1
                            s = s + A(I, K) * V(K, J)
                        Next
                        For K = L To nNumRows - 1
                            V(K, J) = V(K, J) + s * V(K, I)
                        Next
                    Next
                End If
                For J = L To nNumRows - 1
                    V(I, J) = 0
                    V(J, I) = 0
                Next
            End If
            V(I, I) = 1
            G = RV1(I)
            L = I
        Next

        'Accumulate left-hand transformation
        For I = IIf(nNumCols < nNumRows, nNumCols, nNumRows) - 1 To 0 Step -1
            L = I + 1
            G = W(I)
            For J = L To nNumRows - 1
                A(I, J) = 0
            Next
            If G <> 0 Then
                G = 1 / G
                For J = L To nNumRows - 1
                    s = 0
                    For K = L To nNumCols - 1
                        s = s + A(K, I) * A(K, J)
                    Next
                    F = (s / A(I, I)) * G
                    For K = I To nNumCols - 1
                        A(K, J) = A(K, J) + F * A(K, I)
                    Next
                Next
                For J = I To nNumCols - 1
                    A(J, I) = G * A(J, I)
                Next
            Else
                For J = I To nNumCols - 1
                    A(J, I) = 0
                Next
            End If
            A(I, I) = A(I, I) + 1
        Next

        'Diagonalise the bidiagonal form

        For K = nNumRows - 1 To 0 Step -1 'Loop over singular values
            ' At most 30 passes are made for each singular value; a value still unconverged at
            ' the 30th is reported as a failure.
            For Its = 1 To 30              'Loop over allowed iterations
                Flag = True
                For L = K To 0 Step -1     'Test for splitting
                    nm = L - 1             'Note that RV1(0) is always zero
                    ' x + Anorm = Anorm holds when x is below the rounding step of Anorm, so such
                    ' entries count as zero: with Anorm = 1, a value of 1E-17 passes. RV1(0) stays
                    ' zero, so the search always stops by L = 0 and W(nm) is never read with nm =
                    ' -1.
                    If (Math.Abs(RV1(L)) + Anorm = Anorm) Then
                        Flag = False
                        Exit For
                    End If
                    If (Math.Abs(W(nm)) + Anorm = Anorm) Then
                        Exit For
                    End If
                Next

                If Flag Then
                    ' This branch is reached when W(L-1) was negligible. The rotations, starting
                    ' from c = 0 and s = 1, zero RV1(L) and stop early once the carried element is
                    ' itself negligible.
                    c = 0           'Cancellation of RV1(L) if L > 0
                    s = 1
                    For I = L To K
                        F = s * RV1(I)
                        RV1(I) = c * RV1(I)
                        If (Math.Abs(F) + Anorm = Anorm) Then
                            Exit For
                        End If
                        G = W(I)
                        h = Pythag(F, G)
                        W(I) = h
                        h = 1 / h
                        c = G * h
                        s = -F * h
                        For J = 0 To nNumCols - 1
                            y = A(J, nm)
                            z = A(J, I)
                            A(J, nm) = y * c + z * s
                            A(J, I) = z * c - y * s
                        Next
                    Next
                End If

                z = W(K)
                If L = K Then                  'Convergence
                    ' Negating the matching column of V together with the value keeps U.W.VT
                    ' unchanged.
                    If z < 0 Then              'Singular value is made nonnegative
                        W(K) = -z
                        For J = 0 To nNumRows - 1
                            V(J, K) = -V(J, K)
                        Next
                    End If
                    Exit For
                End If

                If Its = 30 Then
                    ReportError("Failed to converge in " & Its & " IterCount", "SvdDecomp")
                    Exit Sub
                End If

                x = W(L)
                nm = K - 1
                y = W(nm)
                G = RV1(nm)
                h = RV1(K)
                ' The shift is taken from the trailing 2 x 2 block of the bidiagonal form and
                ' starts the next implicit QR sweep.
                F = ((y - z) * (y + z) + (G - h) * (G + h)) / (2 * h * y)
                G = Pythag(F, 1)
                F = ((x - z) * (x + z) + h * ((y / (F + Sign(G, F))) - h)) / x
                c = 1
                s = 1
                'Next QR transformation:
                For J = L To nm
                    I = J + 1
                    G = RV1(I)
                    y = W(I)
                    h = s * G
                    G = c * G
                    z = Pythag(F, h)
                    RV1(J) = z
                    c = F / z
                    s = h / z
                    F = x * c + G * s
                    G = G * c - x * s
                    h = y * s
                    y = y * c
                    For nm = 0 To nNumRows - 1
                        x = V(nm, J)
                        z = V(nm, I)
                        V(nm, J) = x * c + z * s
                        V(nm, I) = z * c - x * s
                    Next
                    z = Pythag(F, h)
                    W(J) = z
                    If z <> 0 Then
                        z = 1 / z
                        c = F * z
                        s = h * z
                    End If
                    F = c * G + s * y
                    x = c * y - s * G
                    For nm = 0 To nNumCols - 1
                        y = A(nm, J)
                        z = A(nm, I)
                        A(nm, J) = y * c + z * s
                        A(nm, I) = z * c - y * s
                    Next
                Next
                RV1(L) = 0
                RV1(K) = F
                W(K) = x
            Next
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' SvdBackSubst solves a set of equations Ax = b for a known singular
    ' value decomposition: w (a vector), u (matrix m x n) and v (matrix
    ' n x n).  Any components of w that are zero are treated as singular
    ' and skipped, which gives the pseudoinverse solution.
    ' ------------------------------------------------------------------------
    Public Shared Sub SvdBackSubst(ByRef U(,) As Double, ByRef W() As Double, ByRef V(,) As Double, ByRef BVect() As Double, ByRef Xvect() As Double, ByVal nNumRows As Integer, ByVal nNumCols As Integer)
        ' Computes X = V.diag(1/W).UT.B. Xvect is resized here, so the caller need not size it.
        Dim I As Integer, J As Integer, K As Integer
        Dim s As Double
        Dim TMat() As Double

        ReDim TMat(nNumRows - 1)
        ReDim Xvect(nNumRows - 1)

        For I = 0 To nNumRows - 1
            s = 0
            'Only non-zero singular values give a contribution
            If W(I) <> 0 Then
                For K = 0 To nNumCols - 1
                    s = s + U(K, I) * BVect(K)
                Next
                s = s / W(I)
            End If
            TMat(I) = s
        Next

        For J = 0 To nNumRows - 1
            s = 0
            For K = 0 To nNumRows - 1
                s = s + V(J, K) * TMat(K)
            Next
            Xvect(J) = s
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' Solve linear system with Singular Value Decomposition
    ' Warning: Note, this alters the A & B mats unlike their counterparts in
    ' the other decomposition modules (LU & QR).
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveSvd(ByRef A(,) As Double, ByRef BVect() As Double, ByRef Xvect() As Double, ByVal nCount As Integer)
        Dim Wvect() As Double
        Dim Vvect(,) As Double
        Dim nErrCount As Integer

        ReDim Wvect(nCount - 1)
        ReDim Vvect(nCount - 1, nCount - 1)

        nErrCount = GetErrorCount()
        ' A is overwritten by U, and Xvect is resized by SvdBackSubst.
        SvdDecomp(A, nCount, nCount, Wvect, Vvect)
        If GetErrorCount() > nErrCount Then Exit Sub
        SvdBackSubst(A, Wvect, Vvect, BVect, Xvect, nCount, nCount)
    End Sub


    ' ------------------------------------------------------------------------
    ' QR decomposition
    ' ------------------------------------------------------------------------
    Public Shared Sub QrDecomp(ByRef A(,) As Double, ByRef CVect() As Double, ByRef Dvect() As Double, ByVal nNumRows As Integer, ByRef bIsSingular As Boolean)
        Dim I As Integer, J As Integer, K As Integer
        Dim Scale As Double, Sigma As Double, Sigisqui As Double

        ' On return, R sits above the diagonal of A with its diagonal in Dvect. The Householder
        ' vectors fill the diagonal and below, with their scale factors in CVect. CVect and Dvect
        ' each need nNumRows elements.
        bIsSingular = False

        For K = 0 To nNumRows - 2
            Scale = 0
            For I = K To (nNumRows - 1)
                Scale = Max(Scale, Math.Abs(A(I, K)))
            Next
            ' A column that is zero from row K down flags the matrix as singular. The loop carries
            ' on with the other columns, but QrSolve must not run afterwards, since it divides by
            ' CVect(K).
            If (Scale = 0) Then
                bIsSingular = True
                CVect(K) = 0                    'bIsSingular flags this case
                Dvect(K) = 0
            Else
                ' Dividing by the largest magnitude keeps the sum of squares from overflowing or
                ' underflowing; Dvect puts the scale back.
                For I = K To nNumRows - 1
                    A(I, K) /= Scale
                Next
                Sigma = 0
                For I = K To nNumRows - 1
                    Sigma += Math.Pow(A(I, K), 2)
                Next
                ' Example column (3, 4): Scale = 4, scaled to (0.75, 1), Sigma = 1.5625, Sigisqui
                ' = 1.25. A(K,K) becomes 2, CVect(K) = 2.5 and Dvect(K) = -5, the diagonal of R,
                ' whose magnitude equals the column norm 5.
                Sigisqui = Sign(Math.Sqrt(Sigma), A(K, K))
                A(K, K) += Sigisqui
                CVect(K) = Sigisqui * A(K, K)
                Dvect(K) = -Scale * Sigisqui
                For J = K + 1 To nNumRows - 1
                    Sigma = 0
                    For I = K To nNumRows - 1
                        Sigma = Sigma + A(I, K) * A(I, J)
                    Next
                    Sigisqui = Sigma / CVect(K)
                    For I = K To nNumRows - 1
                        A(I, J) = A(I, J) - Sigisqui * A(I, K)
                    Next
                Next
            End If
        Next
        ' The last column needs no reflection, so its diagonal entry of R is read directly.
        Dvect(nNumRows - 1) = A(nNumRows - 1, nNumRows - 1)
        If (Dvect(nNumRows - 1) = 0) Then bIsSingular = True
    End Sub


    ' ------------------------------------------------------------------------
    ' Solve equation set using QR decomposition
    ' ------------------------------------------------------------------------
    Public Shared Sub QrSolve(ByRef A(,) As Double, ByRef CVect() As Double, ByRef Dvect() As Double, ByRef BVect() As Double, ByVal nNumRows As Integer)
        Dim I As Integer, J As Integer
        Dim Tau As Double, Sum As Double

        For J = 0 To nNumRows - 2
            Sum = 0
            For I = J To nNumRows - 1
                Sum += A(I, J) * BVect(I)
            Next
            ' Tau = (u.b) / CVect(J) applies the reflection I - u.uT / CVect(J) stored in column
            ' J. After all columns, BVect holds QT.b.
            Tau = Sum / CVect(J)
            For I = J To nNumRows - 1       'Apply Householder transformation to BVect
                BVect(I) -= Tau * A(I, J)
            Next
        Next
        RSolve(A, Dvect, BVect, nNumRows)       ' solve R(Xvect) = B
    End Sub


    ' ------------------------------------------------------------------------
    ' Solves set of equations Ax = b for an upper triangular matrix A.  The
    ' upper triangle of A holds R above the diagonal and d holds its diagonal
    ' elements; nNumRows is the size of both.
    ' ------------------------------------------------------------------------
    Public Shared Sub RSolve(ByRef A(,) As Double, ByRef d() As Double, ByRef B() As Double, ByVal nNumRows As Integer)
        Dim I As Integer, J As Integer
        Dim Sum As Double

        ' A zero in d gives infinity or NaN in Double arithmetic rather than an error, so
        ' singularity has to be caught beforehand, as QrDecomp does with bIsSingular.
        B(nNumRows - 1) = B(nNumRows - 1) / d(nNumRows - 1)
        For I = nNumRows - 2 To 0 Step -1
            Sum = 0
            For J = I + 1 To nNumRows - 1
                Sum = Sum + A(I, J) * B(J)
            Next
            B(I) = (B(I) - Sum) / d(I)
        Next
    End Sub


    ' ------------------------------------------------------------------------
    ' Used by QrUpdate to carry out Givens rotations.
    ' ------------------------------------------------------------------------
    Public Shared Sub Rotate(ByRef R(,) As Double, ByRef qt(,) As Double, ByVal I As Integer, ByVal A As Double, ByVal B As Double, ByVal nNumRows As Integer)
        Dim c As Double, s As Double, W As Double, Y As Double, t As Double
        Dim J As Integer

        ' With A = 0 the rotation is a signed swap: c = 0 and s = +1 or -1.
        If (A = 0) Then
            c = 0
            s = IIf(B >= 0, 1, -1)
        Else
            ' Dividing the smaller value by the larger keeps t within [-1, 1], so t^2 cannot
            ' overflow. Example A = 3, B = 4: t = 0.75, s = 0.8, c = 0.6.
            If Math.Abs(A) > Math.Abs(B) Then
                t = B / A
                c = Sign(1 / Math.Sqrt(1 + (t ^ 2)), A)
                s = t * c
            Else
                t = A / B
                s = Sign(1 / Math.Sqrt(1 + (t ^ 2)), B)
                c = t * s
            End If
        End If
        For J = I To nNumRows - 1
            Y = R(I, J)
            W = R(I + 1, J)
            R(I, J) = c * Y - s * W
            R(I + 1, J) = s * Y + c * W
        Next
        For J = 0 To nNumRows - 1
            Y = qt(I, J)
            W = qt(I + 1, J)
            qt(I, J) = c * Y - s * W
            qt(I + 1, J) = s * Y + c * W
        Next
    End Sub


    ' ------------------------------------------------------------------------
    '  Updates a QR decomposition.  R & qt are the components of the input
    '  QR decomposition; the matrix R + U x VT is decomposed with R & qt
    '  replaced by the components of the new decomposition.
    ' ------------------------------------------------------------------------
    Public Shared Sub QrUpdate(ByRef R(,) As Double, ByRef qt(,) As Double, ByRef U() As Double, ByRef V() As Double)
        Dim k As Integer, I As Integer
        Dim N As Integer

        ' R and qt must be N x N, with N the length of U. U is overwritten.
        N = UBound(U) + 1

        ' k ends at the last nonzero element of U, or at -1 when U is all zero, which is clamped
        ' to 0 below.
        For k = N - 1 To 0 Step -1
            If U(k) <> 0 Then
                Exit For
            End If
        Next
        If k < 0 Then k = 0
        For I = k - 1 To 0 Step -1
            ' Each rotation folds U(I+1) into U(I) and leaves R upper Hessenberg.
            Rotate(R, qt, I, U(I), -U(I + 1), N)
            If U(I) = 0 Then
                ' U(I) becomes the length of (U(I), U(I+1)), computed without squaring the larger
                ' value. Example: 3 and 4 give 5.
                U(I) = Math.Abs(U(I + 1))
            ElseIf Math.Abs(U(I)) > Math.Abs(U(I + 1)) Then
                U(I) = Math.Abs(U(I)) * Math.Sqrt(1 + Square(U(I + 1) / U(I)))
            Else
                U(I) = Math.Abs(U(I + 1)) * Math.Sqrt(1 + Square(U(I) / U(I + 1)))
            End If
        Next

        For I = 0 To N - 1
            ' U is now U(0) times the first unit vector, so the rank-one term changes only row 0.
            R(0, I) = R(0, I) + U(0) * V(I)
        Next
        For I = 0 To k - 1
            ' These rotations clear the subdiagonal left by the first pass and restore R to upper
            ' triangular form.
            Rotate(R, qt, I, R(I, I), -R(I + 1, I), N)
        Next
    End Sub

    ' ------------------------------------------------------------------------
    ' Solve linear set of equations with QR decomposition method
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveQr(ByRef A(,) As Double, ByRef B() As Double, ByVal nCount As Integer)
        Dim CVect() As Double, Dvect() As Double
        Dim errCount As Integer
        Dim bIsSingular As Boolean


        ReDim CVect(nCount)
        ReDim Dvect(nCount)

        errCount = GetErrorCount()

        bIsSingular = False

        QrDecomp(A, CVect, Dvect, nCount, bIsSingular)

        ' A singular matrix is reported only through bIsSingular, with no log entry. B then keeps
        ' the right-hand side unchanged, while A holds a partial decomposition.
        If GetErrorCount() > errCount Or bIsSingular Then Exit Sub

        QrSolve(A, CVect, Dvect, B, nCount)
    End Sub


    ' ------------------------------------------------------------------------
    ' Gauss-Jordan Elimination (full pivoting)
    ' A (nNumRows x nNumRows) is replaced by its inverse, and
    ' B (nNumRows x nNumCols) by the corresponding solution vectors.
    ' ------------------------------------------------------------------------
    Public Shared Sub GaussJordan(ByRef A(,) As Double, ByRef B(,) As Double, ByVal nNumRows As Integer, ByVal nNumCols As Integer)
        Dim Icol As Integer, Irow As Integer
        Dim I As Integer, J As Integer, k As Integer, l As Integer, ll As Integer
        Dim IndexRow() As Integer, IndexCol() As Integer
        Dim Piv() As Integer
        ' The local Max hides the class's Max function inside this routine.
        Dim Max As Double, TabX As Double, PvInv As Double

        On Error GoTo GaussJordanErrorHandler:
        ReDim IndexCol(nNumRows)
        ReDim IndexRow(nNumRows)
        ReDim Piv(nNumRows)

        For I = 0 To nNumRows - 1
            Piv(I) = 0
        Next

        For J = 0 To nNumRows - 1
            Max = 0
            For I = 0 To nNumRows - 1
                ' Piv marks columns already used as pivots. Each pivot row is moved to row Icol,
                ' so Piv also excludes rows already reduced, and the search covers the whole
                ' remaining block.
                If Piv(I) <> 1 Then
                    For k = 0 To nNumRows - 1
                        If Piv(k) = 0 Then
                            If Math.Abs(A(I, k)) >= Max Then
                                Max = Math.Abs(A(I, k))
                                Irow = I
                                Icol = k
                            End If
                        End If
                    Next
                End If
            Next

            Piv(Icol) = Piv(Icol) + 1
            ' Rows are swapped rather than columns, putting the pivot on the diagonal. The implied
            ' column exchange is recorded in IndexRow and IndexCol and undone at the end.
            If Irow <> Icol Then                ' Move the pivot onto the diagonal
                For l = 0 To nNumRows - 1
                    Swap(A(Irow, l), A(Icol, l))
                Next
                For l = 0 To nNumCols - 1
                    Swap(B(Irow, l), B(Icol, l))
                Next
            End If
            IndexRow(J) = Irow
            IndexCol(J) = Icol

            ' An exact zero pivot stops the routine with A and B partly reduced.
            If A(Icol, Icol) = 0 Then
                ReportError("Singular Matrix", "GaussJordan")
                Exit Sub
            End If
            PvInv = 1 / A(Icol, Icol)
            ' Setting the pivot to 1 before scaling leaves 1/pivot in that slot, so the inverse
            ' builds in A's own storage.
            A(Icol, Icol) = 1
            For l = 0 To nNumRows - 1
                A(Icol, l) = A(Icol, l) * PvInv
            Next
            For l = 0 To nNumCols - 1
                B(Icol, l) = B(Icol, l) * PvInv
            Next
            For ll = 0 To nNumRows - 1
                If ll <> Icol Then
                    TabX = A(ll, Icol)
                    ' Clearing this entry first lets the loop below write the inverse's value
                    ' -TabX / pivot into the pivot column.
                    A(ll, Icol) = 0
                    For l = 0 To nNumRows - 1
                        A(ll, l) = A(ll, l) - A(Icol, l) * TabX
                    Next
                    For l = 0 To nNumCols - 1
                        B(ll, l) = B(ll, l) - B(Icol, l) * TabX
                    Next
                End If
            Next
        Next
        ' Column exchanges are undone in reverse order. Only A needs this; the rows of B are
        ' already in order after the row swaps.
        For l = nNumRows - 1 To 0 Step -1
            If IndexRow(l) <> IndexCol(l) Then
                For k = 0 To nNumRows - 1
                    Swap(A(k, IndexRow(l)), A(k, IndexCol(l)))
                Next
            End If
        Next
GaussJordanExit:
        Exit Sub
GaussJordanErrorHandler:
        ReportError(Err.Description, "GaussJordan")
        Resume GaussJordanExit
    End Sub

    ' ------------------------------------------------------------------------
    ' Multiple linear regression with LU decomposition of the normal equations
    '
    'Input:  array values
    '           X(0...N, 0...nNumIndependentVars) = independent variable values
    '           Y(0...N) = list of dependent variable values Yi, i = 0, 1, ... N
    '        nNumIndependentVars = number of variables (must be at least 1)
    '
    'Output: array values
    '                B = list of regression coefficients
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveMultiRegLu(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef B() As Double)

        Dim nNumRows As Integer, nErrCount As Integer
        Dim A(,) As Double
        Dim Index() As Integer
        Dim Factor As Double
        Dim XTrans(,) As Double

        ' X must have nNumIndependentVars + 1 columns, which is the size of the system solved
        ' below. Example: two variables give X with 3 columns and a 3 x 3 XT.X.
        nNumRows = nNumIndependentVars + 1

        ReDim Index(nNumRows - 1)
        ReDim B(nNumRows - 1)

        Factor = 1

        'Record how many errors there are now to see if any new errors are added
        nErrCount = GetErrorCount()

        'XTrans = transpose of X
        MatTrans(X, XTrans)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'A = XT.X
        MatMultMat(XTrans, X, A)

        'B = XT.Y
        If GetErrorCount() > nErrCount Then Exit Sub
        ' MatMultVect resizes B to the nNumRows elements of XT.Y, which LuBackSubst turns into
        ' the coefficients.
        MatMultVect(XTrans, Y, B)

        'Replace A by its LU decomposed form and solve the normal equations
        If GetErrorCount() > nErrCount Then Exit Sub
        LuDecomp(A, nNumRows, Index, Factor)

        If GetErrorCount() > nErrCount Then Exit Sub
        LuBackSubst(A, nNumRows, Index, B)
    End Sub

    ' ------------------------------------------------------------------------
    ' Multiple linear regression with LU decomposition and iterative improvement
    ' [X][a] = [Y] is solved through the normal equations [XT][X][a] = [XT][Y]
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveMultiRegLu_Ex(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef B() As Double)
        Dim nNumRows As Integer, nErrCount As Integer
        Dim Lhs(,) As Double
        Dim Yt() As Double
        Dim ACopy(,) As Double
        Dim Index() As Integer
        Dim Factor As Double
        Dim XTrans(,) As Double

        nNumRows = nNumIndependentVars + 1

        ReDim Yt(1)
        ReDim Lhs(1, 1)
        ReDim ACopy(1, 1)
        ReDim Index(nNumRows)

        Yt(0) = 0
        Factor = 1

        'Record how many errors there are now to see if any new errors are added
        nErrCount = GetErrorCount()

        'XTrans = transpose of X
        MatTrans(X, XTrans)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Lhs = XT.X, keep a copy for the improvement step
        MatMultMat(XTrans, X, Lhs)
        ' LuDecomp overwrites Lhs, and LuImprove needs the original XT.X to form the residual, so
        ' it is copied here.
        DuplicateMat(Lhs, ACopy)

        'B = XT.Y
        If GetErrorCount() > nErrCount Then Exit Sub
        MatMultVect(XTrans, Y, B)

        DuplicateVector(B, Yt)

        'Replace Lhs by its LU decomposed form
        If GetErrorCount() > nErrCount Then Exit Sub
        LuDecomp(Lhs, nNumRows, Index, Factor)

        'Now solve it with iterative improvement
        If GetErrorCount() > nErrCount Then Exit Sub
        ' B holds XT.Y and serves as the starting guess, with Yt as the right-hand side. One
        ' improvement step from any starting x gives the solution of Lhs.a = XT.Y, which ends in
        ' B.
        LuImprove(ACopy, Lhs, Index, Yt, B, nNumRows)
    End Sub


    ' ------------------------------------------------------------------------
    ' Polynomial regression of degree nOrder with LU decomposition
    ' ------------------------------------------------------------------------
    Public Shared Sub SolvePolyRegLu(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef B() As Double)
        Dim I As Integer, J As Integer
        Dim A(,) As Double
        Dim Lhs(,) As Double
        Dim nNumCols As Integer
        Dim nErrCount As Integer
        Dim Factor As Double
        Dim Index() As Integer
        Dim XTrans(,) As Double

        nNumCols = nOrder + 1 'Includes the constant column: A0 + A1Xi + A2Xi^2 ...

        nErrCount = GetErrorCount()             'Record no of errors for future comparison
        Factor = 1

        ' A has one row per data point and nOrder + 1 columns.
        ReDim A(UBound(X), nNumCols - 1)
        ReDim Index(nNumCols - 1)

        'Fill A with the powers of X
        For I = 0 To UBound(X)
            ' Example: X(I) = 2 with nOrder = 2 gives the row (1, 2, 4); B(J) ends as the
            ' coefficient of X^J.
            For J = 0 To nNumCols - 1
                If J = 0 Then
                    A(I, J) = 1.0               'The first column is always ones
                ElseIf J = 1 Then
                    A(I, J) = X(I)
                Else
                    A(I, J) = X(I) ^ J
                End If
            Next
        Next

        'XTrans = transpose of A
        MatTrans(A, XTrans)
        If GetErrorCount() > nErrCount Then Exit Sub

        'Lhs = AT.A
        MatMultMat(XTrans, A, Lhs)
        If GetErrorCount() > nErrCount Then Exit Sub

        'B = AT.Y
        MatMultVect(XTrans, Y, B)
        If GetErrorCount() > nErrCount Then Exit Sub

        'Replace Lhs with its LU decomposed form and solve
        LuDecomp(Lhs, nNumCols, Index, Factor)
        If GetErrorCount() > nErrCount Then Exit Sub
        LuBackSubst(Lhs, nNumCols, Index, B)
    End Sub

    ' ------------------------------------------------------------------------
    ' Polynomial regression of degree nOrder with LU decomposition and
    ' iterative improvement
    '
    'Input:  array values
    '           X(0...N) = list of independent variable values Xi, i = 0, 1, ... N
    '           Y(0...N) = list of dependent variable values Yi, i = 0, 1, ... N
    '        nOrder = degree of the polynomial
    '
    'Output: array values
    '                B = list of polynomial coefficients
    ' ------------------------------------------------------------------------
    Public Shared Sub SolvePolyRegLu_Ex(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef B() As Double)
        Dim i As Integer, j As Integer
        Dim A(,) As Double
        Dim Lhs(,) As Double, ACopy(,) As Double
        Dim Yt() As Double
        Dim nNumCols As Integer, nErrCount As Integer
        Dim Factor As Double
        Dim Index() As Integer, XTrans(,) As Double

        nNumCols = nOrder + 1 'Includes the constant column: A0 + A1Xi + A2Xi^2 ...

        ReDim Yt(1)
        Yt(1) = 0
        nErrCount = GetErrorCount()             'Record no of errors for future comparison
        Factor = 1

        ReDim A(UBound(X), nNumCols - 1)
        ReDim Index(nNumCols - 1)

        'Fill A with the powers of X
        For i = 0 To UBound(X)
            For j = 0 To nNumCols - 1
                If j = 0 Then
                    A(i, j) = 1.0               'The first column is always ones
                ElseIf j = 1 Then
                    A(i, j) = X(i)
                Else
                    A(i, j) = X(i) ^ j
                End If
            Next
        Next

        'XTrans = transpose of A
        MatTrans(A, XTrans)
        If GetErrorCount() > nErrCount Then Exit Sub

        'Lhs = AT.A, keep a copy for the improvement step
        MatMultMat(XTrans, A, Lhs)
        ' Copied before LuDecomp overwrites Lhs, since the residual must use the undecomposed
        ' AT.A.
        DuplicateMat(Lhs, ACopy)
        If GetErrorCount() > nErrCount Then Exit Sub

        'B = AT.Y
        MatMultVect(XTrans, Y, B)
        DuplicateVector(B, Yt)
        If GetErrorCount() > nErrCount Then Exit Sub

        'Replace Lhs with its LU decomposed form and solve with iterative improvement
        LuDecomp(Lhs, nNumCols, Index, Factor)
        If GetErrorCount() > nErrCount Then Exit Sub
        ' As in SolveMultiRegLu_Ex, B (holding AT.Y) is the starting guess and Yt the
        ' right-hand side, so one step leaves the coefficients in B.
        LuImprove(ACopy, Lhs, Index, Yt, B, nNumCols)
    End Sub

    ' ------------------------------------------------------------------------
    ' Multiple linear regression with SVD of the normal equations
    ' [XT][X][a] = [XT][Y]
    '
    'Input:  array values
    '           X(0...N, 0...nNumIndependentVars) = independent variable values
    '           Y(0...N) = list of dependent variable values Yi, i = 0, 1, ... N
    '        nNumIndependentVars = number of variables (must be at least 1)
    '
    'Output: array values
    '                B = XT.Y
    '                Coeff = list of coefficients for final solution
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveMultiRegSvd(ByRef X(,) As Double, ByRef Y() As Double, _
        ByVal nNumIndependentVars As Integer, ByRef B() As Double, ByRef Coeff() As Double)

        Dim nNumRows As Integer, nErrCount As Integer
        Dim A(,) As Double
        Dim WVect() As Double
        Dim Vmat(,) As Double
        Dim XTrans(,) As Double


        nNumRows = nNumIndependentVars + 1

        ReDim WVect(nNumRows - 1)
        ReDim Vmat(nNumRows, nNumRows - 1)

        'Record how many errors there are now to see if any new errors are added
        nErrCount = GetErrorCount()

        'XTrans = transpose of X
        MatTrans(X, XTrans)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'A = XT.X
        MatMultMat(XTrans, X, A)

        'B = XT.Y
        If GetErrorCount() > nErrCount Then Exit Sub
        MatMultVect(XTrans, Y, B)

        'Replace A by its SVD decomposition A = UWVt
        If GetErrorCount() > nErrCount Then Exit Sub
        ' A is overwritten by U.
        SvdDecomp(A, nNumRows, nNumRows, WVect, Vmat)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Result returned in Coeff
        SvdBackSubst(A, WVect, Vmat, B, Coeff, nNumRows, nNumRows)
    End Sub

    ' ------------------------------------------------------------------------
    ' Polynomial regression of degree nOrder with SVD of the normal equations
    ' ------------------------------------------------------------------------
    Public Shared Sub SolvePolyRegSvd(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, _
           ByRef B() As Double, ByRef Coeff() As Double)
        Dim nCoeffCount As Integer
        Dim i As Integer, j As Integer, nErrCount As Integer
        Dim A(,) As Double
        Dim Lhs(,) As Double, WVect() As Double, Vmat(,) As Double
        Dim XTrans(,) As Double

        nCoeffCount = nOrder + 1         'Includes X(i,0) = 1.0

        ReDim WVect(nCoeffCount - 1)
        ReDim Vmat(nCoeffCount, nCoeffCount - 1)

        'Record how many errors there are now to see if any new errors are added
        nErrCount = GetErrorCount()

        ReDim A(UBound(X), nCoeffCount - 1)

        'Fill A with the powers of X
        For i = 0 To UBound(X)
            For j = 0 To nCoeffCount - 1
                If j = 0 Then
                    A(i, j) = 1.0 'The first column is always ones
                ElseIf j = 1 Then
                    A(i, j) = X(i)
                Else
                    A(i, j) = X(i) ^ j
                End If
            Next
        Next

        'XTrans = transpose of A
        MatTrans(A, XTrans)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Lhs = AT.A
        MatMultMat(XTrans, A, Lhs)

        'B = AT.Y
        If GetErrorCount() > nErrCount Then Exit Sub
        MatMultVect(XTrans, Y, B)

        'Replace Lhs by its SVD decomposition Lhs = UWVt
        If GetErrorCount() > nErrCount Then Exit Sub
        ' Lhs is overwritten by U.
        SvdDecomp(Lhs, nCoeffCount, nCoeffCount, WVect, Vmat)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Result returned in Coeff
        SvdBackSubst(Lhs, WVect, Vmat, B, Coeff, nCoeffCount, nCoeffCount)
    End Sub

    ' ------------------------------------------------------------------------
    ' Multiple linear regression with QR decomposition of the normal equations
    ' [XT][X][a] = [XT][Y]
    '
    'Input:  array values
    '           X(0...N, 0...nNumIndependentVars) = independent variable values
    '           Y(0...N) = list of dependent variable values Yi, i = 0, 1, ... N
    '        nNumIndependentVars = number of variables (must be at least 1)
    '
    'Output: array values
    '                Coeff = list of coefficients for final solution
    ' ------------------------------------------------------------------------
    Public Shared Sub SolveMultiRegQr(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef Coeff() As Double)
        Dim nNumRows As Integer, nErrCount As Integer
        Dim Lhs(,) As Double
        Dim CVect() As Double
        Dim Dvect() As Double
        Dim XTrans(,) As Double
        Dim bIsSingular As Boolean

        nNumRows = nNumIndependentVars + 1

        'Record how many errors there are now to see if any new errors are added
        nErrCount = GetErrorCount()
        bIsSingular = False

        ReDim CVect(nNumRows - 1)
        ReDim Dvect(nNumRows - 1)

        'XTrans = transpose of X
        MatTrans(X, XTrans)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Lhs = XT.X
        MatMultMat(XTrans, X, Lhs)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Coeff = XT.Y
        MatMultVect(XTrans, Y, Coeff)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Replace Lhs by its QR decomposition form
        QrDecomp(Lhs, CVect, Dvect, nNumRows, bIsSingular)
        ' QrDecomp logs nothing when it sets bIsSingular, so the flag is checked too. In that case
        ' Coeff is left holding XT.Y, not the coefficients, and GetErrorCount shows no change.
        If GetErrorCount() > nErrCount Or bIsSingular Then Exit Sub
        QrSolve(Lhs, CVect, Dvect, Coeff, nNumRows)
    End Sub

    ' ------------------------------------------------------------------------
    ' Polynomial regression of degree nOrder with QR decomposition
    ' Input:  array values
    '           X(0...N) = list of independent variable values Xi, i = 0, 1, ... N
    '           Y(0...N) = list of dependent variable values Yi, i = 0, 1, ... N
    ' Output:   Coeff = list of polynomial coefficients
    ' ------------------------------------------------------------------------
    Public Shared Sub SolvePolyRegQr(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef Coeff() As Double)
        Dim i As Integer, j As Integer
        Dim A(,) As Double
        Dim Lhs(,) As Double
        Dim nNumCols As Integer, nErrCount As Integer
        Dim CVect() As Double, Dvect() As Double
        Dim XTrans(,) As Double
        Dim bIsSingular As Boolean


        nNumCols = nOrder + 1

        'Record how many errors there are now to see if any new errors are added
        nErrCount = GetErrorCount()
        bIsSingular = False

        ReDim CVect(nNumCols - 1)
        ReDim Dvect(nNumCols - 1)
        ReDim A(UBound(X), nNumCols - 1)

        'Fill A with the powers of X
        For i = 0 To UBound(X)
            For j = 0 To nNumCols - 1
                If j = 0 Then
                    A(i, j) = 1.0 'The first column is always ones
                ElseIf j = 1 Then
                    A(i, j) = X(i)
                Else
                    A(i, j) = X(i) ^ j
                End If
            Next
        Next

        'XTrans = transpose of A
        MatTrans(A, XTrans)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Lhs = AT.A
        MatMultMat(XTrans, A, Lhs)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Coeff = AT.Y
        MatMultVect(XTrans, Y, Coeff)

        'If we got an error stop the process
        If GetErrorCount() > nErrCount Then Exit Sub

        'Replace Lhs with its QR decomposed form
        QrDecomp(Lhs, CVect, Dvect, nNumCols, bIsSingular)
        'If we got an error stop the process
        If GetErrorCount() > nErrCount Or bIsSingular Then Exit Sub

        QrSolve(Lhs, CVect, Dvect, Coeff, nNumCols)
    End Sub
    ' ------------------------------------------------------------------------
    ' Initialize the matrix library
    ' ------------------------------------------------------------------------
    Public Shared Sub Initialize()
        ' ResetErrors runs first so the log arrays exist before anything reports. InitShiftData
        ' fills the table that RShift and LShift depend on.
        ResetErrors()
        mfBadDataVal = DEF_BAD_VAL
        InitShiftData()
    End Sub

End Class
