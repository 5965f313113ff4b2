''' <summary>
''' Exercises the shared MatrixLibVb routines as xUnit facts and compares their results with values
''' worked out by hand. Most facts build small fixed arrays, call routines that write into ByRef
''' arrays, and check every element with AssertMat or AssertVect within an absolute tolerance. The
''' solver facts share the 3 x 3 system from SysA, SysB and SysX, and the regression facts share
''' RegX and RegY. Several facts read the library's error log and bad-data value, so each assertion
''' on the log depends on what earlier calls in the same fact recorded.
''' </summary>
Public Class MatrixLibTests

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so Initialize runs before every one of them.
    ''' </summary>
    Public Sub New()
        MatrixLibVb.Initialize()
    End Sub

    ''' <summary>
    ''' The upper bounds of both dimensions are compared first, so a result of the wrong shape fails
    ''' there rather than with an index out of range in the loops.
    ''' </summary>
    Private Shared Sub AssertMat(ByVal fExpected(,) As Double, ByVal fActual(,) As Double, Optional ByVal fTol As Double = 0.000000001)
        Dim I As Integer, J As Integer
        Assert.Equal(UBound(fExpected, 1), UBound(fActual, 1))
        Assert.Equal(UBound(fExpected, 2), UBound(fActual, 2))
        For I = 0 To UBound(fExpected, 1)
            For J = 0 To UBound(fExpected, 2)
                Assert.Equal(fExpected(I, J), fActual(I, J), fTol)
            Next
        Next
    End Sub

    Private Shared Sub AssertVect(ByVal fExpected() As Double, ByVal fActual() As Double, Optional ByVal fTol As Double = 0.000000001)
        Dim I As Integer
        Assert.Equal(UBound(fExpected), UBound(fActual))
        For I = 0 To UBound(fExpected)
            Assert.Equal(fExpected(I), fActual(I), fTol)
        Next
    End Sub

    ' A system A.x = b with x = (1, 2, 3) and determinant -1.
    Private Shared Function SysA() As Double(,)
        ' Worked check: 2*1 + 1*2 + 1*3 = 7, 1 + 6 + 6 = 13, and the last row gives x1 = 1.
        ' Expanding along that row gives 1 * (1*2 - 1*3) = -1.
        Return New Double(,) {{2, 1, 1}, {1, 3, 2}, {1, 0, 0}}
    End Function
    Private Shared Function SysB() As Double()
        Return New Double() {7, 13, 1}
    End Function
    ''' <summary>
    ''' SysA and SysB are functions so that each call returns new arrays the solvers may overwrite,
    ''' while SysX is only ever read and can be one shared array.
    ''' </summary>
    Private Shared ReadOnly SysX() As Double = {1, 2, 3}

    <Fact>
    Public Sub ErrorLogAndBadDataValue()
        Dim A(,) As Double = {{1, 2}, {3, 4}}, T(,) As Double = {{0}}
        Dim sMsgs() As String = Nothing, sSrcs() As String = Nothing, sMsg As String = "", sSrc As String = ""

        ' The log starts empty, and -1.1E+100 is the bad-data value before any SetBadDataVal call.
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
        Assert.Equal(-1.1E+100, MatrixLibVb.GetBadDataVal())
        MatrixLibVb.MatSwapRows(A, 0, 2)        ' the routine's own check
        MatrixLibVb.MatCopy(A, T)               ' a runtime error caught by its handler
        ' Both failures are logged, oldest first: index 0 holds MatSwapRows's own message, and
        ' index 1 holds the runtime error's text, which is only checked for being non-empty.
        Assert.Equal(2, MatrixLibVb.GetErrorCount())
        MatrixLibVb.GetErrorMessages(sMsgs)
        MatrixLibVb.GetErrorSources(sSrcs)
        Assert.Equal("Invalid row values", sMsgs(0))
        Assert.False(String.IsNullOrEmpty(sMsgs(1)))
        Assert.Equal(New String() {"MatSwapRows", "MatCopy"}, sSrcs)

        ' Popping stops at the oldest entry.
        Assert.True(MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, True))
        Assert.Equal("MatCopy", sSrc)
        Assert.True(MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, True))
        Assert.Equal("Invalid row values", sMsg)
        ' Two pops from two entries leave one entry, as the existing note on popping describes.
        Assert.Equal(1, MatrixLibVb.GetErrorCount())

        ' SetBadDataVal returns the value it replaces, and from then on row 5 of a 2 x 2 matrix
        ' makes MatRowSum return the new value, -7.
        Assert.Equal(-1.1E+100, MatrixLibVb.SetBadDataVal(-7))
        Assert.Equal(-7, MatrixLibVb.MatRowSum(A, 5))
        MatrixLibVb.ResetErrors()
        Assert.False(MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False))
        ' With the log emptied by ResetErrors, the call returns False and sets sMsg to an empty
        ' string instead of leaving the message popped earlier.
        Assert.Equal("", sMsg)
    End Sub

    <Fact>
    Public Sub ShiftsMoveBitsTheWayTheirNamesSay()
        ' Shifting by n divides or multiplies by 2^n, for example 8 / 4 = 2 and 4660 * 256 =
        ' 1192960, and a shift of 0 returns the input. The results are Long.
        Assert.Equal(2L, MatrixLibVb.RShift(8, 2))
        Assert.Equal(1L, MatrixLibVb.RShift(1024, 10))
        Assert.Equal(6L, MatrixLibVb.LShift(3, 1))
        Assert.Equal(1192960L, MatrixLibVb.LShift(4660, 8))
        Assert.Equal(5L, MatrixLibVb.LShift(5, 0))
    End Sub

    <Fact>
    Public Sub WholeMatrixComparisons()
        Dim A(,) As Double = {{1, 2}, {3, 4}}
        ' Each check holds only if every element passes it. A runs from 1 to 4, so >= 1 holds, > 1
        ' fails on A(0,0), <= 3 fails on A(1,1) and < 4 fails on 4.
        Assert.False(MatrixLibVb.isFullOfEqualTo(A, 1))
        Assert.True(MatrixLibVb.isFullOfEqualTo(New Double(,) {{2, 2}, {2, 2}}, 2))
        Assert.True(MatrixLibVb.isFullOfEqOrGreaterThan(A, 1))
        Assert.False(MatrixLibVb.isFullOfGreaterThan(A, 1))
        Assert.True(MatrixLibVb.isFullOfGreaterThan(A, 0.5))
        Assert.True(MatrixLibVb.isFullOfEqOrLessThan(A, 4))
        Assert.False(MatrixLibVb.isFullOfEqOrLessThan(A, 3))
        Assert.False(MatrixLibVb.isFullOfLess(A, 4))
        Assert.True(MatrixLibVb.isFullOfLess(A, 4.5))
    End Sub

    <Fact>
    Public Sub Copies()
        Dim S(,) As Double = {{1, 2, 3}, {4, 5, 6}}, T(,) As Double = Nothing, Big(,) As Double
        Dim V() As Double = Nothing, W() As Double

        ' T comes back with S's shape and all zeros. The vector V gets as many elements as S has
        ' rows, so its upper bound is 1.
        MatrixLibVb.MatchMatDim(S, T)
        AssertMat(New Double(,) {{0, 0, 0}, {0, 0, 0}}, T)
        MatrixLibVb.MatchVectDim(S, V)
        Assert.Equal(1, UBound(V))
        MatrixLibVb.DuplicateMat(S, T)
        AssertMat(S, T)
        MatrixLibVb.DuplicateVector(New Double() {7, 8}, V)
        AssertVect(New Double() {7, 8}, V)

        ReDim Big(2, 3)
        ' Copying into a larger target fills only the overlap, and the extra row and column of Big
        ' stay zero.
        MatrixLibVb.MatCopy(S, Big)
        AssertMat(New Double(,) {{1, 2, 3, 0}, {4, 5, 6, 0}, {0, 0, 0, 0}}, Big)
        ReDim T(1, 1)
        ' The result is columns 1 and 2 of both rows of S, placed from T(0,0).
        MatrixLibVb.MatPartialCopy(S, T, 0, 2, 1, 2, 0, 0)
        AssertMat(New Double(,) {{2, 3}, {5, 6}}, T)
        ReDim W(4)
        ' Two source elements, 2 and 3, land at W(2) and W(3), and the rest of W stays zero.
        MatrixLibVb.CopySomeVectElemnts(New Double() {1, 2, 3, 4}, W, 1, 2, 2)
        AssertVect(New Double() {0, 0, 2, 3, 0}, W)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub Searches()
        Dim V() As Double = {1, 2, 3, 2}
        Dim M(,) As Double = {{1, 2, 3}, {4, 2, 6}, {2, 8, 9}}
        Dim nRow As Integer, nCol As Integer

        ' The start index itself is searched: from 2 the next match is index 3, and the reverse
        ' search from 3 returns 3 itself. A miss returns -1.
        Assert.Equal(1, MatrixLibVb.VectorFindVal(V, 2, 0.1, 0))
        Assert.Equal(3, MatrixLibVb.VectorFindVal(V, 2, 0.1, 2))
        Assert.Equal(-1, MatrixLibVb.VectorFindVal(V, 9, 0.1, 0))
        Assert.Equal(3, MatrixLibVb.VectorFindValRev(V, 2, 0.1, 3))
        Assert.Equal(1, MatrixLibVb.VectorFindValRev(V, 2, 0.1, 2))

        ' After the start row, the rows below are scanned column by column.
        Assert.True(MatrixLibVb.MatFindValByRows(M, 2, 0, 2, nRow, nCol, 0.1))
        Assert.Equal((2, 0), (nRow, nCol))
        Assert.True(MatrixLibVb.MatFindValByRowsRev(M, 2, 1, 0, nRow, nCol, 0.1))
        Assert.Equal((0, 1), (nRow, nCol))
        Assert.True(MatrixLibVb.MatFindValByCols(M, 6, 2, 1, nRow, nCol, 0.1))
        Assert.Equal((1, 2), (nRow, nCol))
        Assert.True(MatrixLibVb.MatFindValByColsRev(M, 2, 0, 2, nRow, nCol, 0.1))
        Assert.Equal((2, 0), (nRow, nCol))
        Assert.False(MatrixLibVb.MatFindValByRows(M, 7, 0, 0, nRow, nCol, 0.1))
        ' A failed matrix search returns False and sets both indices to -1.
        Assert.Equal((-1, -1), (nRow, nCol))
    End Sub

    <Fact>
    Public Sub RowsAndColumns()
        Dim A(,) As Double = {{1, 4}, {2, 7}}, C(,) As Double = Nothing
        Dim N As Integer, fMean As Double, fSdev As Double, fMax As Double

        MatrixLibVb.DuplicateMat(A, C)
        MatrixLibVb.MatSwapRows(C, 0, 1)
        AssertMat(New Double(,) {{2, 7}, {1, 4}}, C)
        MatrixLibVb.MatSwapCols(C, 0, 1)
        AssertMat(New Double(,) {{7, 2}, {4, 1}}, C)

        ' Row 1 sums to 2 + 7 = 9, and column 1 sums to 4 + 7 = 11.
        Assert.Equal(9, MatrixLibVb.MatRowSum(A, 1))
        Assert.Equal(11, MatrixLibVb.MatColSum(A, 1))
        ' Column 0 holds 1, 2 and 3, so the mean is 2. The sdev of 1 is sqrt((1 + 0 + 1) / 2),
        ' which divides by N - 1.
        MatrixLibVb.MatColStats(New Double(,) {{1, 5}, {2, 5}, {3, 5}}, 0, N, fMean, fSdev)
        Assert.Equal(3, N)
        Assert.Equal(2, fMean, 0.000000001)
        Assert.Equal(1, fSdev, 0.000000001)
        ' 2^2 + 7^2 = 53 and 4^2 + 7^2 = 65.
        Assert.Equal(53, MatrixLibVb.MatRowSumSquared(A, 1))
        Assert.Equal(65, MatrixLibVb.MatColSumSquared(A, 1))
        ' 8 equals (4 - 1) + (7 - 2), and 34 equals 3^2 + 5^2.
        Assert.Equal(8, MatrixLibVb.MatSumDiffTwoCols(A, 0, 1))
        Assert.Equal(34, MatrixLibVb.MatSumDiffTwoColsSquared(A, 0, 1))
        ' The minimum is returned and the maximum comes back through fMax: row 1 gives 2 and 7,
        ' column 1 gives 4 and 7.
        Assert.Equal(2, MatrixLibVb.MatRowMinMax(A, 1, fMax))
        Assert.Equal(7, fMax)
        Assert.Equal(4, MatrixLibVb.MatColMinMax(A, 1, fMax))
        Assert.Equal(7, fMax)
        ' The diagonal of A gives 1 * 7. For the 2 x 3 matrix the diagonal stops at the smaller
        ' dimension, giving 2 * 3 = 6.
        Assert.Equal(7, MatrixLibVb.MatDiaglElemProduct(A))
        Assert.Equal(6, MatrixLibVb.MatDiaglElemProduct(New Double(,) {{2, 0, 0}, {0, 3, 0}}))
    End Sub

    <Fact>
    Public Sub Vectors()
        Dim V() As Double = {1, -2, 3, -4}, W() As Double = Nothing, M(,) As Double = Nothing

        MatrixLibVb.VectToColumnMat(New Double() {1, 2, 3}, M)
        AssertMat(New Double(,) {{1}, {2}, {3}}, M)
        MatrixLibVb.VectToRowMat(New Double() {1, 2, 3}, M)
        AssertMat(New Double(,) {{1, 2, 3}}, M)

        ' The default norm is Euclidean, sqrt(9 + 16) = 5, and norm 1 sums absolute values, 1 + 2
        ' + 3 + 4 = 10.
        Assert.Equal(5, MatrixLibVb.VectNorm(New Double() {3, 4}), 0.000000001)
        Assert.Equal(10, MatrixLibVb.VectNorm(V, 1), 0.000000001)
        ' Norm 1 of the matrix sums every absolute value, 1 + 2 + 2 + 4 = 9, and the default is
        ' sqrt(1 + 4 + 4 + 16) = 5.
        Assert.Equal(9, MatrixLibVb.MatNorm(New Double(,) {{1, -2}, {2, -4}}, 1), 0.000000001)
        Assert.Equal(5, MatrixLibVb.MatNorm(New Double(,) {{1, -2}, {2, -4}}), 0.000000001)

        Assert.Equal(-2, MatrixLibVb.VectSum(V))
        Assert.Equal(10, MatrixLibVb.VectSumAbsVal(V))
        ' The product is 1 * -2 * 3 * -4 = 24.
        Assert.Equal(24, MatrixLibVb.VectProd(V))
        ' (1+1)(2+1) = 6, (4-1)(4-2)(4-3) = 6 and (1-4)(2-4)(3-4) = -6.
        Assert.Equal(6, MatrixLibVb.VectProdOfSum(New Double() {1, 2}, 1))
        Assert.Equal(6, MatrixLibVb.VectProdOfXminusVect(New Double() {1, 2, 3}, 4))
        Assert.Equal(-6, MatrixLibVb.VectProdOfVectMinusX(New Double() {1, 2, 3}, 4))

        W = New Double() {3, 4}
        MatrixLibVb.NormalizeVect(W)
        AssertVect(New Double() {0.6, 0.8}, W)
        MatrixLibVb.VectAddVect(New Double() {1, 2}, New Double() {3, 4}, W)
        AssertVect(New Double() {4, 6}, W)
        ' The scale applies to the second vector: (1, 2) + 2 * (3, 4) = (7, 10).
        MatrixLibVb.VectAddScaledVect(New Double() {1, 2}, 2, New Double() {3, 4}, W)
        AssertVect(New Double() {7, 10}, W)
        Assert.Equal(11, MatrixLibVb.VectTransMultVect(New Double() {1, 2}, New Double() {3, 4}))
        MatrixLibVb.VectMultVal(New Double() {1, 2}, 3, W)
        AssertVect(New Double() {3, 6}, W)
        MatrixLibVb.VectMultValInPlace(W, -1)
        AssertVect(New Double() {-3, -6}, W)
    End Sub

    <Fact>
    Public Sub MatrixArithmetic()
        Dim A(,) As Double = {{1, 2}, {3, 4}}, B(,) As Double = {{5, 6}, {7, 8}}, C(,) As Double = Nothing
        Dim V() As Double = Nothing, fMean As Double, I As Integer, J As Integer

        MatrixLibVb.MatAddMat(A, B, C)
        AssertMat(New Double(,) {{6, 8}, {10, 12}}, C)
        MatrixLibVb.MatAddMatInPlace(C, A)
        AssertMat(New Double(,) {{7, 10}, {13, 16}}, C)
        ' MatSubVal subtracts the value from the matrix, giving A - 1, even though the value comes
        ' first.
        MatrixLibVb.MatSubVal(1, A, C)
        AssertMat(New Double(,) {{0, 1}, {2, 3}}, C)
        MatrixLibVb.MatSubValInPlace(1, C)
        AssertMat(New Double(,) {{-1, 0}, {1, 2}}, C)
        ' MatSubMat gives B - A, and MatSubMatInPlace subtracts its second argument from its
        ' first.
        MatrixLibVb.MatSubMat(B, A, C)
        AssertMat(New Double(,) {{4, 4}, {4, 4}}, C)
        MatrixLibVb.MatSubMatInPlace(C, A)
        AssertMat(New Double(,) {{3, 2}, {1, 0}}, C)
        MatrixLibVb.MatAddVal(A, 1, C)
        AssertMat(New Double(,) {{2, 3}, {4, 5}}, C)
        MatrixLibVb.MatAddValInPlace(C, 1)
        AssertMat(New Double(,) {{3, 4}, {5, 6}}, C)
        MatrixLibVb.MatMultVal(A, 2, C)
        AssertMat(New Double(,) {{2, 4}, {6, 8}}, C)
        MatrixLibVb.MatMultValInPlace(C, 2)
        AssertMat(New Double(,) {{4, 8}, {12, 16}}, C)
        MatrixLibVb.MatDivVal(A, 2, C)
        AssertMat(New Double(,) {{0.5, 1}, {1.5, 2}}, C)
        ' Dividing by 0.5 doubles C back to A.
        MatrixLibVb.MatDivValInPlace(C, 0.5)
        AssertMat(A, C)

        ' A(m x n) . b(n) gives m elements.
        MatrixLibVb.MatMultVect(New Double(,) {{1, 2, 3}, {4, 5, 6}}, New Double() {1, 1, 1}, V)
        AssertVect(New Double() {6, 15}, V)
        MatrixLibVb.MatMultVect(New Double(,) {{1, 2}, {3, 4}, {5, 6}}, New Double() {1, 1}, V)
        AssertVect(New Double() {3, 7, 11}, V)
        V = New Double() {1, 1}
        ' The in-place product replaces V with A.V = (3, 7). Multiplying by the 3 x 2 matrix then
        ' lengthens V to three elements.
        MatrixLibVb.MatMultVectInPlace(A, V)
        AssertVect(New Double() {3, 7}, V)
        MatrixLibVb.MatMultVectInPlace(New Double(,) {{1, 0}, {0, 1}, {1, 1}}, V)
        AssertVect(New Double() {3, 7, 10}, V)
        MatrixLibVb.MatMultMat(A, B, C)
        ' For example, 1*5 + 2*7 = 19 and 3*6 + 4*8 = 50.
        AssertMat(New Double(,) {{19, 22}, {43, 50}}, C)
        MatrixLibVb.MatMultMatInPlace(C, A)
        ' The in-place product is C.A, not A.C: 19*1 + 22*3 = 85.
        AssertMat(New Double(,) {{85, 126}, {193, 286}}, C)
        C = A
        ' Multiplying in place by a 2 x 3 matrix changes C from 2 x 2 to 2 x 3.
        MatrixLibVb.MatMultMatInPlace(C, New Double(,) {{1, 0, 1}, {0, 1, 1}})
        AssertMat(New Double(,) {{1, 2, 3}, {3, 4, 7}}, C)
        MatrixLibVb.MatTrans(New Double(,) {{1, 2, 3}, {4, 5, 6}}, C)
        AssertMat(New Double(,) {{1, 4}, {2, 5}, {3, 6}}, C)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())

        ReDim C(1, 2)
        MatrixLibVb.MatIdentity(C)
        ' On a non-square matrix, ones go only at (i, i) up to the smaller dimension.
        AssertMat(New Double(,) {{1, 0, 0}, {0, 1, 0}}, C)
        MatrixLibVb.MatFill(C, 4)
        Assert.True(MatrixLibVb.isFullOfEqualTo(C, 4))
        MatrixLibVb.MatZero(C)
        Assert.True(MatrixLibVb.isFullOfEqualTo(C, 0))
        ReDim C(99, 99)
        MatrixLibVb.MatRandom(C, 2, 3)
        ' Uniform values fall in [2, 3). The check that not every element equals C(0, 0) shows
        ' that they vary.
        Assert.True(MatrixLibVb.isFullOfEqOrGreaterThan(C, 2) And MatrixLibVb.isFullOfLess(C, 3))
        Assert.False(MatrixLibVb.isFullOfEqualTo(C, C(0, 0)))
        MatrixLibVb.MatRandomNormal(C, 5, 2)
        For I = 0 To 99
            For J = 0 To 99
                ' fMean starts at zero and sums each of the 10000 elements divided by 10000.
                fMean = fMean + C(I, J) / 10000
            Next
        Next
        Assert.Equal(5, fMean, 0.1)
        ' With sd 2, the sum of squared deviations is about 10000 * 4, so the Frobenius norm is
        ' about 200, and 200 / 100 = 2.
        Assert.Equal(2, MatrixLibVb.MatNorm(Centered(C, fMean)) / 100, 0.1)
    End Sub

    Private Shared Function Centered(ByVal A(,) As Double, ByVal fMean As Double) As Double(,)
        Dim C(,) As Double = Nothing
        ' The result goes into a new C, so the caller's matrix keeps its values.
        MatrixLibVb.MatAddVal(A, -fMean, C)
        Return C
    End Function

    <Fact>
    Public Sub OuterAndInnerProducts()
        Dim A() As Double = {1, 2}, B() As Double = {3, 4}, M(,) As Double = {{1, 2}, {3, 4}}, C(,) As Double = Nothing

        ' The outer product a.bT is {{3, 4}, {6, 8}}, and the inner product is 3 + 8 = 11.
        MatrixLibVb.OpMult_Vect_VectT(A, B, C)
        AssertMat(New Double(,) {{3, 4}, {6, 8}}, C)
        Assert.Equal(11, MatrixLibVb.OpMult_VectT_Vect(A, B))
        ' aT.M.a: M.a = (5, 11), and 1*5 + 2*11 = 27.
        Assert.Equal(27, MatrixLibVb.OpMult_VectT_Mat_SameVect(A, M))
        ' The result is M.a.bT, with M on the left: (5, 11) times (3, 4) gives {{15, 20}, {33,
        ' 44}}.
        MatrixLibVb.OpMult_Vect_VectT_Mat(A, B, M, C)
        AssertMat(New Double(,) {{15, 20}, {33, 44}}, C)
        ' C is set back to Nothing so that the second routine has to allocate its own result.
        C = Nothing
        MatrixLibVb.OpMult_Mat_Vect_VectT(A, B, M, C)
        AssertMat(New Double(,) {{15, 20}, {33, 44}}, C)
    End Sub

    <Fact>
    Public Sub LuSolvesInvertsAndDeterminants()
        Dim A(,) As Double, B() As Double, X() As Double, Inv(,) As Double = Nothing, P(,) As Double = Nothing
        Dim nIndex(2) As Integer, fFactor As Double, fSign As Integer, I As Integer

        A = SysA() : B = SysB()
        ' The solution is written over B.
        MatrixLibVb.SolveLU(A, B, 3)
        AssertVect(SysX, B)
        A = SysA() : B = SysB()
        MatrixLibVb.SolveLU_Ex(A, B, 3)
        AssertVect(SysX, B)

        A = SysA() : B = SysB()
        ' A is replaced by its factors and nIndex by the pivot record, which LuBackSubst then uses
        ' to solve in B.
        MatrixLibVb.LuDecomp(A, 3, nIndex, fFactor)
        MatrixLibVb.LuBackSubst(A, 3, nIndex, B)
        AssertVect(SysX, B)
        X = New Double() {1.1, 1.9, 3.2}
        ' Starting from a rough X, LuImprove uses the original matrix, the factored A and the
        ' right-hand side to refine X to the exact solution.
        MatrixLibVb.LuImprove(SysA(), A, nIndex, SysB(), X, 3)
        AssertVect(SysX, X)

        Assert.Equal(-1, MatrixLibVb.MatDeterminant(SysA(), 3), 0.000000001)
        A = SysA()
        ' The inverse replaces A in place, and multiplying it by a fresh SysA must give the
        ' identity.
        MatrixLibVb.MatInverse(A, 3)
        MatrixLibVb.MatMultMat(SysA(), A, P)
        AssertMat(New Double(,) {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}, P)

        A = SysA() : B = SysB()
        MatrixLibVb.MV_LUDecomp(A, nIndex, 3)
        MatrixLibVb.MV_LUBackSubst(A, nIndex, 3, B)
        AssertVect(SysX, B)
        ReDim Inv(2, 2)
        ' MV_LUInverse writes the inverse into the separate Inv and reuses the factors and nIndex
        ' from MV_LUDecomp.
        MatrixLibVb.MV_LUInverse(A, Inv, nIndex, 3)
        MatrixLibVb.MatMultMat(SysA(), Inv, P)
        AssertMat(New Double(,) {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}, P)
        fSign = 1
        For I = 0 To 2
            ' fSign flips once for each nIndex entry that differs from its position.
            ' MV_LUDeterminant needs this sign to give -1.
            If nIndex(I) <> I Then fSign = -fSign
        Next
        Assert.Equal(-1, MatrixLibVb.MV_LUDeterminant(A, 3, fSign), 0.000000001)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    ' U . diag(W) . VT
    Private Shared Function SvdProduct(ByVal U(,) As Double, ByVal W() As Double, ByVal V(,) As Double) As Double(,)
        Dim D(,) As Double, UD(,) As Double = Nothing, VT(,) As Double = Nothing, C(,) As Double = Nothing, I As Integer
        ' D is a square diagonal matrix with W on its diagonal, so U.D.VT rebuilds the decomposed
        ' matrix.
        ReDim D(UBound(W), UBound(W))
        For I = 0 To UBound(W)
            D(I, I) = W(I)
        Next
        MatrixLibVb.MatMultMat(U, D, UD)
        MatrixLibVb.MatTrans(V, VT)
        MatrixLibVb.MatMultMat(UD, VT, C)
        Return C
    End Function

    <Fact>
    Public Sub SvdDecomposesSingularMatricesAndSolves()
        Dim A(,) As Double, W(2) As Double, V(2, 2) As Double, X() As Double = Nothing, fSorted() As Double

        A = New Double(,) {{0, 1, 2}, {0, 3, 4}, {0, 5, 6}}
        ' After the call A holds U. The rebuilt product must match the input even though the zero
        ' column makes it singular.
        MatrixLibVb.SvdDecomp(A, 3, 3, W, V)
        AssertMat(New Double(,) {{0, 1, 2}, {0, 3, 4}, {0, 5, 6}}, SvdProduct(A, W, V), 0.000001)
        ' The order of W is not fixed, so it is sorted descending before it is compared. Rank 2
        ' leaves one singular value at 0.
        fSorted = W.OrderByDescending(Function(f) f).ToArray()
        AssertVect(New Double() {9.5255, 0.5143, 0}, fSorted, 0.0001)

        A = New Double(,) {{1, 0, 1}, {1, 0, 1}, {1, 3, 0}}
        MatrixLibVb.SvdDecomp(A, 3, 3, W, V)
        AssertMat(New Double(,) {{1, 0, 1}, {1, 0, 1}, {1, 3, 0}}, SvdProduct(A, W, V), 0.000001)
        ' Rows 0 and 1 are equal, so the smallest singular value is 0.
        Assert.Equal(0, W.Min(), 0.000001)

        A = SysA()
        MatrixLibVb.SvdDecomp(A, 3, 3, W, V)
        ' The factors left in A, W and V solve for X without changing the right-hand side.
        MatrixLibVb.SvdBackSubst(A, W, V, SysB(), X, 3, 3)
        AssertVect(SysX, X)
        A = SysA()
        MatrixLibVb.SolveSvd(A, SysB(), X, 3)
        AssertVect(SysX, X)
    End Sub

    <Fact>
    Public Sub QrSolvesAndUpdates()
        Dim A(,) As Double, B() As Double, C(2) As Double, D(2) As Double, bSingular As Boolean
        Dim R(,) As Double, QT(,) As Double, P(,) As Double = Nothing, QTT(,) As Double = Nothing

        A = SysA() : B = SysB()
        ' A is overwritten with the decomposition, and C and D receive its extra parts.
        MatrixLibVb.QrDecomp(A, C, D, 3, bSingular)
        Assert.False(bSingular)
        MatrixLibVb.QrSolve(A, C, D, B, 3)
        AssertVect(SysX, B)
        A = SysA() : B = SysB()
        MatrixLibVb.SolveQr(A, B, 3)
        AssertVect(SysX, B)

        ' R holds the part above the diagonal, D the diagonal.
        B = New Double() {7, 12, 12}
        ' Together they form {{2, 1, 1}, {0, 3, 2}, {0, 0, 4}}, which gives 2 + 2 + 3 = 7, 6 + 6 =
        ' 12 and 12 for SysX.
        MatrixLibVb.RSolve(New Double(,) {{0, 1, 1}, {0, 0, 2}, {0, 0, 0}}, New Double() {2, 3, 4}, B, 3)
        AssertVect(SysX, B)

        R = New Double(,) {{1, 0}, {0, 1}} : QT = New Double(,) {{1, 0}, {0, 1}}
        ' 3 and 4 give cos 3/5 = 0.6 and sin 4/5 = 0.8, which is the rotation seen in R.
        MatrixLibVb.Rotate(R, QT, 0, 3, 4, 2)
        AssertMat(New Double(,) {{0.6, -0.8}, {0.8, 0.6}}, R)

        ' QT^T . R stays equal to the updated matrix R + U x VT, and R upper triangular.
        R = New Double(,) {{2, 1}, {0, 3}} : QT = New Double(,) {{1, 0}, {0, 1}}
        MatrixLibVb.QrUpdate(R, QT, New Double() {1, 2}, New Double() {3, 4})
        Assert.Equal(0, R(1, 0), 0.000000001)
        MatrixLibVb.MatTrans(QT, QTT)
        MatrixLibVb.MatMultMat(QTT, R, P)
        ' R + u.vT = {{2, 1}, {0, 3}} + {{3, 4}, {6, 8}} = {{5, 5}, {6, 11}}.
        AssertMat(New Double(,) {{5, 5}, {6, 11}}, P)
    End Sub

    <Fact>
    Public Sub GaussJordanInvertsAndSolves()
        Dim A(,) As Double = SysA(), B(,) As Double = {{7, 1}, {13, 2}, {1, 0}}, P(,) As Double = Nothing
        ' A is replaced by its inverse and each column of B by its solution. The second column (1,
        ' 2, 0) solves to (0, 0, 1).
        MatrixLibVb.GaussJordan(A, B, 3, 2)
        AssertMat(New Double(,) {{1, 0}, {2, 0}, {3, 1}}, B)
        MatrixLibVb.MatMultMat(SysA(), A, P)
        AssertMat(New Double(,) {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}, P)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    ' y = 1 + 2 x1 + 3 x2 at six points; X's first column is the constant.
    Private Shared Function RegX() As Double(,)
        ' Each y fits exactly, for example 1 + 2*3 + 3*4 = 19.
        Return New Double(,) {{1, 0, 2}, {1, 1, 1}, {1, 2, 0}, {1, 3, 4}, {1, 4, 3}, {1, 5, 5}}
    End Function
    Private Shared ReadOnly RegY() As Double = {7, 6, 5, 19, 18, 26}

    <Fact>
    Public Sub MultipleRegressionGivesJustTheCoefficients()
        Dim B() As Double = Nothing, Coeff() As Double = Nothing
        Dim fCoeff() As Double = {1, 2, 3}

        MatrixLibVb.SolveMultiRegLu(RegX(), RegY, 2, B)
        AssertVect(fCoeff, B, 0.000001)
        MatrixLibVb.SolveMultiRegLu_Ex(RegX(), RegY, 2, B)
        AssertVect(fCoeff, B, 0.000001)
        MatrixLibVb.SolveMultiRegQr(RegX(), RegY, 2, Coeff)
        AssertVect(fCoeff, Coeff, 0.000001)
        MatrixLibVb.SolveMultiRegSvd(RegX(), RegY, 2, B, Coeff)
        ' B is XT.y: the sum of y is 81, the sum of x1*y is 275 and the sum of x2*y is 280.
        AssertVect(New Double() {81, 275, 280}, B, 0.000001)
        AssertVect(fCoeff, Coeff, 0.000001)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub PolynomialRegressionGivesJustTheCoefficients()
        ' y = 1 + 2x + 3x^2, for example 1 + 10 + 75 = 86 at x = 5.
        Dim X() As Double = {0, 1, 2, 3, 4, 5}, Y() As Double = {1, 6, 17, 34, 57, 86}
        Dim B() As Double = Nothing, Coeff() As Double = Nothing
        Dim fCoeff() As Double = {1, 2, 3}

        MatrixLibVb.SolvePolyRegLu(X, Y, 2, B)
        AssertVect(fCoeff, B, 0.000001)
        MatrixLibVb.SolvePolyRegLu_Ex(X, Y, 2, B)
        AssertVect(fCoeff, B, 0.000001)
        MatrixLibVb.SolvePolyRegQr(X, Y, 2, Coeff)
        AssertVect(fCoeff, Coeff, 0.000001)
        MatrixLibVb.SolvePolyRegSvd(X, Y, 2, B, Coeff)
        ' B holds the sums of y, x*y and x^2*y: 201, 800 and 3442.
        AssertVect(New Double() {201, 800, 3442}, B, 0.000001)
        AssertVect(fCoeff, Coeff, 0.000001)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub SingularMatricesAreReportedAndLeaveTheRightHandSide()
        Dim Z(,) As Double = {{1, 2}, {0, 0}}, A(,) As Double, B() As Double, G(,) As Double
        Dim nIndex(1) As Integer, fFactor As Double, sMsg As String = "", sSrc As String = ""

        A = CType(Z.Clone(), Double(,))
        MatrixLibVb.LuDecomp(A, 2, nIndex, fFactor)
        Assert.True(MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False))
        ' LuDecomp logs the singular matrix under its own name and leaves A as it was.
        Assert.Equal(("Singular matrix", "LuDecomp"), (sMsg, sSrc))
        AssertMat(Z, A)
        B = New Double() {1, 2}
        MatrixLibVb.SolveLU(A, B, 2)
        ' Solving with the unfactored singular A leaves B unchanged.
        AssertVect(New Double() {1, 2}, B)

        ' The determinant of a singular matrix is returned as the bad-data value.
        Assert.Equal(MatrixLibVb.GetBadDataVal(), MatrixLibVb.MatDeterminant(CType(Z.Clone(), Double(,)), 2))
        MatrixLibVb.ResetErrors()
        MatrixLibVb.MatInverse(A, 2)
        ' MatInverse on a singular matrix adds two log entries and leaves A unchanged.
        Assert.Equal(2, MatrixLibVb.GetErrorCount())
        AssertMat(Z, A)

        G = New Double(,) {{1, 2}, {2, 4}}
        MatrixLibVb.GaussJordan(G, New Double(,) {{1}, {2}}, 2, 1)
        MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False)
        ' GaussJordan's message is spelt with a capital M, and the comparison is exact.
        Assert.Equal(("Singular Matrix", "GaussJordan"), (sMsg, sSrc))

        ' QR flags a singular matrix without a log entry and leaves B unchanged.
        MatrixLibVb.ResetErrors()
        B = New Double() {1, 2}
        MatrixLibVb.SolveQr(New Double(,) {{0, 1}, {0, 2}}, B, 2)
        AssertVect(New Double() {1, 2}, B)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub MismatchedSizesAreReported()
        Dim A(,) As Double = {{1, 2, 3}, {4, 5, 6}}, C(,) As Double = Nothing, V() As Double = Nothing
        Dim fBad As Double = MatrixLibVb.GetBadDataVal(), sMsg As String = "", sSrc As String = ""

        MatrixLibVb.MatMultMat(A, A, C)
        MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False)
        Assert.Equal("Incompatible matrix dimensions", sMsg)
        ' 2 x 3 by 2 x 3 is incompatible, so C is filled with the bad-data value and takes A's 2 x
        ' 3 shape.
        AssertMat(New Double(,) {{fBad, fBad, fBad}, {fBad, fBad, fBad}}, C)

        MatrixLibVb.MatMultVect(A, New Double() {1, 2}, V)
        MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False)
        Assert.Equal(("Incompatible matrix dimensions", "MatMultVect"), (sMsg, sSrc))
        ' V gets one bad-data element for each of A's two rows.
        AssertVect(New Double() {fBad, fBad}, V)

        ' A smaller B makes the runtime error shape: 2 x 2 with the bad-data value at (1, 1).
        MatrixLibVb.MatSubMat(A, New Double(,) {{1}}, C)
        AssertMat(New Double(,) {{0, 0}, {0, fBad}}, C)
        ' One entry each comes from MatMultMat, MatMultVect and MatSubMat.
        Assert.Equal(3, MatrixLibVb.GetErrorCount())

        ' The outer and inner products mark a length mismatch with -1.1E+30 and log nothing.
        MatrixLibVb.OpMult_Vect_VectT(New Double() {1, 2}, New Double() {1}, C)
        AssertMat(New Double(,) {{-1.1E+30}}, C)
        Assert.Equal(-1.1E+30, MatrixLibVb.OpMult_VectT_Vect(New Double() {1, 2}, New Double() {1}))
        Assert.Equal(3, MatrixLibVb.GetErrorCount())
    End Sub

End Class
