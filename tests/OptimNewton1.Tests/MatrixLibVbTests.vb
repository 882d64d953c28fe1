''' <summary>
''' MatrixLibVb keeps one error log and one bad data value for the whole process, so all of its
''' tests stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class MatrixLibVbTests
    ''' <summary>
    ''' The library's bad data value after Initialize. SetBadDataVal in ErrorLogAndBadDataValue
    ''' returns it as the previous value, and out-of-range and mismatched calls fill their results
    ''' with it.
    ''' </summary>
    Private Const BAD As Double = -1.1E+100

    ''' <summary>
    ''' xunit builds a new instance for every test, so this constructor resets the shared error log
    ''' and bad data value before each one. That keeps the count checks and the -7 set in
    ''' ErrorLogAndBadDataValue from reaching other tests.
    ''' </summary>
    Public Sub New()
        MatrixLibVb.Initialize()
    End Sub

    ''' <summary>
    ''' Checks that both dimensions have the same upper bounds, then compares each element to
    ''' nDigits decimal places. A shape mismatch fails before any element is read.
    ''' </summary>
    Private Shared Sub AssertMat(ByVal fExpected(,) As Double, ByVal fActual(,) As Double, Optional ByVal nDigits As Integer = 9)
        Assert.Equal(fExpected.GetUpperBound(0), fActual.GetUpperBound(0))
        Assert.Equal(fExpected.GetUpperBound(1), fActual.GetUpperBound(1))
        For i As Integer = 0 To fExpected.GetUpperBound(0)
            For j As Integer = 0 To fExpected.GetUpperBound(1)
                Assert.Equal(fExpected(i, j), fActual(i, j), nDigits)
            Next
        Next
    End Sub

    Private Shared Sub AssertVect(ByVal fExpected() As Double, ByVal fActual() As Double, Optional ByVal nDigits As Integer = 9)
        Assert.Equal(fExpected.Length, fActual.Length)
        For i As Integer = 0 To fExpected.Length - 1
            Assert.Equal(fExpected(i), fActual(i), nDigits)
        Next
    End Sub

    Private Shared Function M9() As Double(,)
        Return {{1, 2, 3}, {4, 5, 6}, {7, 8, 9}}
    End Function

    ''' <summary>
    ''' Passing False reads the newest entry without removing it, so several tests can inspect the
    ''' log in a row. The result has the form "message | source".
    ''' </summary>
    Private Shared Function LastError() As String
        Dim sMsg As String = "", sSrc As String = ""
        MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False)
        Return sMsg & " | " & sSrc
    End Function

    ' ---- One test a group of calls ----

    <Fact>
    Public Sub ErrorLogAndBadDataValue()
        ' Both strings start as "x", so the assertions show that an empty log returns False and
        ' clears the message to "".
        Dim sMsg As String = "x", sSrc As String = "x", sMsgs() As String = Nothing, sSrcs() As String = Nothing
        Assert.False(MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False))
        Assert.Equal("", sMsg)
        ' The second row of A is zero, so SolveLU leaves B as it was and logs "Singular matrix"
        ' from LuDecomp.
        Dim A(,) As Double = {{1, 2}, {0, 0}}, B() As Double = {3, 4}, C(,) As Double = Nothing
        MatrixLibVb.SolveLU(A, B, 2)
        AssertVect({3, 4}, B)
        ' A 2x2 matrix times a 3x3 matrix has mismatched inner sizes. C still gets the outer
        ' shape, 2 rows by 3 columns, filled with the bad data value.
        MatrixLibVb.MatMultMat({{1, 2}, {3, 4}}, M9(), C)
        AssertMat({{BAD, BAD, BAD}, {BAD, BAD, BAD}}, C)
        Assert.Equal(2, MatrixLibVb.GetErrorCount())
        MatrixLibVb.GetErrorMessages(sMsgs) : MatrixLibVb.GetErrorSources(sSrcs)
        ' Both arrays hold one slot more than GetErrorCount reports, and the last slot is Nothing.
        ' Entries run oldest first.
        Assert.Equal({"Singular matrix", "Incompatible matrix dimensions", Nothing}, sMsgs)
        Assert.Equal({"LuDecomp", "MatMultMat)", Nothing}, sSrcs)
        ' Passing True removes the newest entry as it is read. The count drops from 2 to 1, and
        ' the older singular-matrix entry becomes the most recent.
        Assert.True(MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, True))
        Assert.Equal("Incompatible matrix dimensions | MatMultMat)", sMsg & " | " & sSrc)
        Assert.Equal(1, MatrixLibVb.GetErrorCount())
        Assert.Equal("Singular matrix | LuDecomp", LastError())
        ' SetBadDataVal returns the value it replaces. From then on, failing calls such as the
        ' out-of-range row 3 below return -7.
        Assert.Equal(BAD, MatrixLibVb.SetBadDataVal(-7.0))
        Assert.Equal(-7.0, MatrixLibVb.GetBadDataVal())
        Assert.Equal(-7.0, MatrixLibVb.MatRowSum(M9(), 3))
        MatrixLibVb.ResetErrors()
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub BitShifts()
        ' The expected values show RShift multiplying by 2^n (3·4 = 12) and LShift dividing by it
        ' (12/4 = 3). Results are Long, so 2^31 fits. A shift of 32 gives 0.
        MatrixLibVb.InitShiftData()
        Assert.Equal(12L, MatrixLibVb.RShift(3, 2))
        Assert.Equal(3L, MatrixLibVb.LShift(12, 2))
        Assert.Equal(2147483648L, MatrixLibVb.RShift(1073741824, 1))
        Assert.Equal(1073741824L, MatrixLibVb.LShift(2147483648L, 1))
        Assert.Equal(0L, MatrixLibVb.RShift(3, 32))
    End Sub

    <Fact>
    Public Sub WholeMatrixTests()
        ' Each threshold sits on the edge of 1..9. The Less and GreaterThan forms are strict (1 >
        ' 1 fails, 9 < 9 fails). The EqOr forms admit the boundary but fail at 1.5 or 8.5, where
        ' one element lies on the wrong side.
        Dim A = M9(), F(,) As Double = {{5, 5}, {5, 5}}
        Assert.True(MatrixLibVb.isFullOfEqualTo(F, 5)) : Assert.False(MatrixLibVb.isFullOfEqualTo(A, 1))
        Assert.True(MatrixLibVb.isFullOfEqOrGreaterThan(A, 1)) : Assert.False(MatrixLibVb.isFullOfEqOrGreaterThan(A, 1.5))
        Assert.True(MatrixLibVb.isFullOfGreaterThan(A, 0.5)) : Assert.False(MatrixLibVb.isFullOfGreaterThan(A, 1))
        Assert.True(MatrixLibVb.isFullOfEqOrLessThan(A, 9)) : Assert.False(MatrixLibVb.isFullOfEqOrLessThan(A, 8.5))
        Assert.True(MatrixLibVb.isFullOfLess(A, 9.5)) : Assert.False(MatrixLibVb.isFullOfLess(A, 9))
    End Sub

    <Fact>
    Public Sub CopyingAndShaping()
        Dim A = M9(), T(,) As Double = Nothing, V() As Double = Nothing
        ' MatchMatDim and MatchVectDim only size the target to the source's shape. The expected
        ' zeros show no values are copied.
        MatrixLibVb.MatchMatDim(A, T)
        AssertMat(New Double(2, 2) {}, T)
        MatrixLibVb.MatchVectDim({1.0, 2.0}, V)
        AssertVect({0, 0}, V)
        ' Changing A after DuplicateMat leaves T equal to the old M9, so T owns separate storage.
        MatrixLibVb.DuplicateMat(A, T)
        A(0, 0) = 99
        AssertMat(M9(), T)
        MatrixLibVb.DuplicateVector({1.0, 2.0}, V)
        AssertVect({1, 2}, V)
        Dim Z(2, 2) As Double
        MatrixLibVb.MatCopy(M9(), Z)
        AssertMat(M9(), Z)
        MatrixLibVb.MatZero(Z)
        ' Rows 1–2, columns 0–1 of M9 ({4,5},{7,8}) land in rows 0–1, columns 1–2 of Z. The rest
        ' of Z stays zero from MatZero.
        MatrixLibVb.MatPartialCopy(M9(), Z, 1, 2, 0, 2, 0, 1)
        AssertMat({{0, 4, 5}, {0, 7, 8}, {0, 0, 0}}, Z)
        Dim W(4) As Double
        ' Three elements starting at source index 2 (3, 4, 5) go to W from index 0. The last two
        ' slots of W stay zero.
        MatrixLibVb.CopySomeVectElemnts({1.0, 2.0, 3.0, 4.0, 5.0}, W, 2, 3, 0)
        AssertVect({3, 4, 5, 0, 0}, W)
        ' T is reshaped on each call: 2x1 for the column form, then 1x2 for the row form.
        MatrixLibVb.VectToColumnMat({1.0, 2.0}, T)
        AssertMat({{1}, {2}}, T)
        MatrixLibVb.VectToRowMat({1.0, 2.0}, T)
        AssertMat({{1, 2}}, T)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub PartialCopiesRejectInvalidIndices()
        Dim Z(2, 2) As Double, W(4) As Double
        ' Both calls are rejected with "Invalid indices", and the final assertions show Z and W
        ' left untouched.
        MatrixLibVb.MatPartialCopy(M9(), Z, 0, 0, 0, 2, 0, 0)
        Assert.Equal("Invalid indices | MatPartialCopy", LastError())
        MatrixLibVb.CopySomeVectElemnts({1.0, 2.0}, W, -1, 2, 0)
        Assert.Equal("Invalid indices | CopySomeVectElemnts", LastError())
        AssertMat(New Double(2, 2) {}, Z) : AssertVect(New Double(4) {}, W)
    End Sub

    <Fact>
    Public Sub Searching()
        Dim A = M9(), nRow As Integer, nCol As Integer
        ' The search runs forward from index 0 and reports the first match, index 1. The reverse
        ' search below starts at 9, past the end, and still reports the last match, index 3.
        Assert.Equal(1, MatrixLibVb.VectorFindVal({1.0, 2.0, 3.0, 2.0}, 2, 0.001, 0))
        Assert.Equal(3, MatrixLibVb.VectorFindValRev({1.0, 2.0, 3.0, 2.0}, 2, 0.001, 9))
        ' With a tolerance of 0.0, even the exact 2.0 is not reported. A match therefore needs a
        ' positive tolerance.
        Assert.Equal(-1, MatrixLibVb.VectorFindVal({1.0, 2.0}, 2, 0.0, 0))
        ' The row-wise scan from (0,0) meets 8 at row 2, column 1. The reverse scans start at
        ' (2,2) and move backward, so they stop at the last occurrence in their order.
        Assert.True(MatrixLibVb.MatFindValByRows(A, 8, 0, 0, nRow, nCol, 0.001))
        Assert.Equal({2, 1}, {nRow, nCol})
        Assert.True(MatrixLibVb.MatFindValByRowsRev(A, 2, 2, 2, nRow, nCol, 0.001))
        Assert.Equal({0, 1}, {nRow, nCol})
        Assert.True(MatrixLibVb.MatFindValByCols(A, 6, 0, 0, nRow, nCol, 0.001))
        Assert.Equal({1, 2}, {nRow, nCol})
        Assert.True(MatrixLibVb.MatFindValByColsRev(A, 4, 2, 2, nRow, nCol, 0.001))
        Assert.Equal({1, 0}, {nRow, nCol})
        ' A failed search returns False and sets both indices to -1.
        Assert.False(MatrixLibVb.MatFindValByRows(A, 10, 0, 0, nRow, nCol, 0.001))
        Assert.Equal({-1, -1}, {nRow, nCol})
    End Sub

    <Fact>
    Public Sub SwappingAndRowPastLastRow()
        Dim A = M9()
        ' Swapping rows 0 and 2 gives {{7,8,9},{4,5,6},{1,2,3}}. Swapping columns 0 and 1 then
        ' gives the expected matrix.
        MatrixLibVb.MatSwapRows(A, 0, 2)
        MatrixLibVb.MatSwapCols(A, 0, 1)
        AssertMat({{8, 7, 9}, {5, 4, 6}, {2, 1, 3}}, A)
        ' Row 5 is past the last row, so the matrix is unchanged and "Invalid row values" is
        ' logged.
        MatrixLibVb.MatSwapRows(A, 0, 5)
        AssertMat({{8, 7, 9}, {5, 4, 6}, {2, 1, 3}}, A)
        Assert.Equal("Invalid row values | MatSwapRows", LastError())
    End Sub

    <Fact>
    Public Sub RowAndColumnFigures()
        Dim A(,) As Double = {{1, 4}, {2, 7}}, C(,) As Double = {{2}, {4}, {6}}
        Dim n As Integer, fMean As Double, fSdev As Double, fMax As Double
        ' For the column (2, 4, 6), the mean is 4. The squared deviations 4+0+4 = 8 are divided by
        ' n−1 = 2, giving a standard deviation of √4 = 2. Dividing by 3 would give about 1.63.
        MatrixLibVb.MatColStats(C, 0, n, fMean, fSdev)
        Assert.Equal(3, n) : Assert.Equal(4.0, fMean, 12) : Assert.Equal(2.0, fSdev, 12)
        Assert.Equal(5.0, MatrixLibVb.MatRowSum(A, 0))
        Assert.Equal(11.0, MatrixLibVb.MatColSum(A, 1))
        ' Row 1 is (2, 7), so 2² + 7² = 53. Column 0 is (1, 2), so 1 + 4 = 5.
        Assert.Equal(53.0, MatrixLibVb.MatRowSumSquared(A, 1))
        Assert.Equal(5.0, MatrixLibVb.MatColSumSquared(A, 0))
        ' The column differences are 4−1 = 3 and 7−2 = 5. Their sum is 8 and their sum of squares
        ' is 34.
        Assert.Equal(8.0, MatrixLibVb.MatSumDiffTwoCols(A, 0, 1))
        Assert.Equal(34.0, MatrixLibVb.MatSumDiffTwoColsSquared(A, 0, 1))
        ' The minimum is returned and the maximum comes back through fMax. Row 1 (2, 7) gives 2
        ' and 7; column 1 (4, 7) gives 4 and 7.
        Assert.Equal(2.0, MatrixLibVb.MatRowMinMax(A, 1, fMax)) : Assert.Equal(7.0, fMax)
        Assert.Equal(4.0, MatrixLibVb.MatColMinMax(A, 1, fMax)) : Assert.Equal(7.0, fMax)
        Assert.Equal(7.0, MatrixLibVb.MatDiaglElemProduct(A))
        ' For the 2x3 matrix, the product covers only the two diagonal elements that exist, 2·3 =
        ' 6.
        Assert.Equal(6.0, MatrixLibVb.MatDiaglElemProduct({{2, 0, 0}, {0, 3, 0}}))
    End Sub

    <Fact>
    Public Sub RowAndColumnFiguresOutOfRangeGiveBadDataValue()
        Dim A(,) As Double = {{1, 4}, {2, 7}}, n As Integer, fMean As Double, fSdev As Double, fMax As Double
        ' Indices past the last row or column, or negative ones, make each figure return the bad
        ' data value. The min/max calls also set fMax to it, and MatColStats sets n to -1.
        Assert.Equal(BAD, MatrixLibVb.MatRowSum(A, 2))
        Assert.Equal(BAD, MatrixLibVb.MatColSum(A, -1))
        Assert.Equal(BAD, MatrixLibVb.MatRowSumSquared(A, 2))
        Assert.Equal(BAD, MatrixLibVb.MatColSumSquared(A, 2))
        Assert.Equal(BAD, MatrixLibVb.MatSumDiffTwoCols(A, 0, 2))
        Assert.Equal(BAD, MatrixLibVb.MatSumDiffTwoColsSquared(A, 2, 0))
        Assert.Equal(BAD, MatrixLibVb.MatRowMinMax(A, 2, fMax)) : Assert.Equal(BAD, fMax)
        Assert.Equal(BAD, MatrixLibVb.MatColMinMax(A, 2, fMax)) : Assert.Equal(BAD, fMax)
        MatrixLibVb.MatColStats(A, 2, n, fMean, fSdev)
        Assert.Equal(-1, n) : Assert.Equal(BAD, fMean) : Assert.Equal(BAD, fSdev)
    End Sub

    <Fact>
    Public Sub VectorReductionsAndNorms()
        ' The norm order p uses absolute values: p=1 gives 3+4 = 7, and p=3 gives (1+8)^(1/3).
        Assert.Equal(7.0, MatrixLibVb.VectNorm({-3.0, 4.0}, 1), 12)
        Assert.Equal(Math.Pow(9.0, 1.0 / 3.0), MatrixLibVb.VectNorm({-1.0, 2.0}, 3), 12)
        Assert.Equal(5.0, MatrixLibVb.VectNorm({3.0, -4.0}, 2), 12)
        ' The matrix norms are entrywise. p=1 sums |a| to 10, not a column maximum of 6. p=2 gives
        ' √(1+4+4+16) = 5.
        Assert.Equal(10.0, MatrixLibVb.MatNorm({{-1.0, 2.0}, {-3.0, 4.0}}, 1), 12)
        Assert.Equal(5.0, MatrixLibVb.MatNorm({{1.0, 2.0}, {2.0, 4.0}}, 2), 12)
        Assert.Equal(2.0, MatrixLibVb.VectSum({1.0, -2.0, 3.0}))
        Assert.Equal(6.0, MatrixLibVb.VectSumAbsVal({1.0, -2.0, 3.0}))
        Assert.Equal(-6.0, MatrixLibVb.VectProd({1.0, -2.0, 3.0}))
        ' (1+3)(2+3) = 20, (3−1)(3−2) = 2, and (1−4)(2−4)(3−4) = −6.
        Assert.Equal(20.0, MatrixLibVb.VectProdOfSum({1.0, 2.0}, 3))
        Assert.Equal(2.0, MatrixLibVb.VectProdOfXminusVect({1.0, 2.0}, 3))
        Assert.Equal(-6.0, MatrixLibVb.VectProdOfVectMinusX({1.0, 2.0, 3.0}, 4))
        Dim V() As Double = {3.0, 4.0}
        ' Each element is divided by the 2-norm 5, giving (0.6, 0.8).
        MatrixLibVb.NormalizeVect(V)
        AssertVect({0.6, 0.8}, V, 12)
    End Sub

    <Fact>
    Public Sub ElementWiseArithmetic()
        Dim A(,) As Double = {{1, 2}, {3, 4}}, B(,) As Double = {{5, 6}, {7, 8}}, C(,) As Double = Nothing
        MatrixLibVb.MatAddMat(A, B, C) : AssertMat({{6, 8}, {10, 12}}, C)
        ' The scalar comes first here, but the expected result is A minus 1 element by element. In
        ' the same way, MatSubMat(B, A) gives B − A.
        MatrixLibVb.MatSubVal(1, A, C) : AssertMat({{0, 1}, {2, 3}}, C)
        MatrixLibVb.MatSubMat(B, A, C) : AssertMat({{4, 4}, {4, 4}}, C)
        MatrixLibVb.MatAddVal(A, 1, C) : AssertMat({{2, 3}, {4, 5}}, C)
        MatrixLibVb.MatMultVal(A, 2, C) : AssertMat({{2, 4}, {6, 8}}, C)
        MatrixLibVb.MatDivVal(A, 2, C) : AssertMat({{0.5, 1}, {1.5, 2}}, C)
        ' The in-place forms change their matrix argument. Each expected value builds on the last:
        ' C = A/2, then C + A, then C − 0.5, and so on.
        MatrixLibVb.MatAddMatInPlace(C, A) : AssertMat({{1.5, 3}, {4.5, 6}}, C)
        MatrixLibVb.MatSubValInPlace(0.5, C) : AssertMat({{1, 2.5}, {4, 5.5}}, C)
        MatrixLibVb.MatSubMatInPlace(C, A) : AssertMat({{0, 0.5}, {1, 1.5}}, C)
        MatrixLibVb.MatAddValInPlace(C, 1) : AssertMat({{1, 1.5}, {2, 2.5}}, C)
        MatrixLibVb.MatMultValInPlace(C, 2) : AssertMat({{2, 3}, {4, 5}}, C)
        MatrixLibVb.MatDivValInPlace(C, 4) : AssertMat({{0.5, 0.75}, {1, 1.25}}, C)
        Dim V() As Double = Nothing
        MatrixLibVb.VectAddVect({1.0, 2.0}, {3.0, 5.0}, V) : AssertVect({4, 7}, V)
        ' The vector forms produce A + 0.5·(4, 6) = (3, 5). The dot product below is 3 + 8 = 11.
        MatrixLibVb.VectAddScaledVect({1.0, 2.0}, 0.5, {4.0, 6.0}, V) : AssertVect({3, 5}, V)
        MatrixLibVb.VectMultVal({1.0, 2.0}, 3, V) : AssertVect({3, 6}, V)
        MatrixLibVb.VectMultValInPlace(V, 2) : AssertVect({6, 12}, V)
        Assert.Equal(11.0, MatrixLibVb.VectTransMultVect({1.0, 2.0}, {3.0, 4.0}))
        ' Mismatched shapes leave C as a 1x1 matrix holding the bad data value. Only the source
        ' part of the log entry is checked.
        MatrixLibVb.MatSubMat(A, {{1}}, C)
        AssertMat({{BAD}}, C)
        Assert.Equal("MatSubMat", LastError().Split(" | ").Last())
    End Sub

    <Fact>
    Public Sub ProductsAndTranspose()
        Dim A(,) As Double = {{1, 2, 3}, {4, 5, 6}}, C(,) As Double = Nothing, V() As Double = Nothing
        ' Row (1,2,3) times columns (1,0,1) and (0,1,1) gives 4 and 5. Row (4,5,6) gives 10 and
        ' 11.
        MatrixLibVb.MatMultMat(A, {{1, 0}, {0, 1}, {1, 1}}, C)
        AssertMat({{4, 5}, {10, 11}}, C)
        MatrixLibVb.MatTrans(A, C)
        AssertMat({{1, 4}, {2, 5}, {3, 6}}, C)
        MatrixLibVb.MatMultVect(A, {1.0, 1.0, 1.0}, V)
        AssertVect({6, 15}, V)
        Dim B() As Double = {1.0, 1.0}
        ' B is replaced by the product: (1+2, 3+4) = (3, 7).
        MatrixLibVb.MatMultVectInPlace({{1, 2}, {3, 4}}, B)
        AssertVect({3, 7}, B)
        Dim I3(2, 2) As Double
        MatrixLibVb.MatIdentity(I3)
        ' A 2x3 matrix times the 3x3 identity keeps its shape and values. Below, multiplying by
        ' the exchange matrix swaps D's columns.
        MatrixLibVb.MatMultMatInPlace(A, I3)
        AssertMat({{1, 2, 3}, {4, 5, 6}}, A)
        Dim D(,) As Double = {{1, 2}, {3, 4}}
        MatrixLibVb.MatMultMatInPlace(D, {{0, 1}, {1, 0}})
        AssertMat({{2, 1}, {4, 3}}, D)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub ProductsRejectMismatchedDimensions()
        Dim C(,) As Double = Nothing, V() As Double = Nothing, D(,) As Double = {{2, 1}, {4, 3}}, I3(2, 2) As Double
        ' The inner sizes 2 and 1 differ, so C takes the 2x2 outer shape filled with the bad data
        ' value. The vector case fills a result as long as the matrix has rows.
        MatrixLibVb.MatMultMat({{1, 2}, {3, 4}}, {{1, 2}}, C)
        AssertMat({{BAD, BAD}, {BAD, BAD}}, C)
        Assert.Equal("Incompatible matrix dimensions | MatMultMat)", LastError())
        MatrixLibVb.MatMultVect({{1, 2}, {3, 4}}, {1.0}, V)
        AssertVect({BAD, BAD}, V)
        Assert.Equal("Incompatible matrix dimensions | MatMultVect", LastError())
        MatrixLibVb.MatIdentity(I3)
        ' A 2x2 matrix cannot take a 3x3 right factor, so D keeps its values. The count of 3 shows
        ' each failing call logged one entry.
        MatrixLibVb.MatMultMatInPlace(D, I3)
        AssertMat({{2, 1}, {4, 3}}, D)
        Assert.Equal(3, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub Filling()
        Dim A(1, 2) As Double
        MatrixLibVb.MatFill(A, 3.5) : Assert.True(MatrixLibVb.isFullOfEqualTo(A, 3.5))
        MatrixLibVb.MatZero(A) : Assert.True(MatrixLibVb.isFullOfEqualTo(A, 0))
        ' On the 2x3 matrix, MatIdentity sets ones on the leading diagonal and zeros everywhere
        ' else.
        MatrixLibVb.MatIdentity(A) : AssertMat({{1, 0, 0}, {0, 1, 0}}, A)
        Dim R(49, 49) As Double
        ' All 2500 values must lie in [-2, 3), and they must not all be equal.
        MatrixLibVb.MatRandom(R, -2, 3)
        Assert.True(MatrixLibVb.isFullOfEqOrGreaterThan(R, -2) AndAlso MatrixLibVb.isFullOfLess(R, 3))
        Assert.False(MatrixLibVb.isFullOfEqualTo(R, R(0, 0)))
        Dim N(3999, 0) As Double, nCount As Integer, fMean As Double, fSdev As Double
        ' With 4000 draws of standard deviation 2, the standard error of the mean is about 2/√4000
        ' ≈ 0.032. The ±0.2 band is therefore over six standard errors wide.
        MatrixLibVb.MatRandomNormal(N, 5, 2)
        MatrixLibVb.MatColStats(N, 0, nCount, fMean, fSdev)
        Assert.InRange(fMean, 4.8, 5.2)
        Assert.InRange(fSdev, 1.8, 2.2)
    End Sub

    <Fact>
    Public Sub VectorOperators()
        Dim C(,) As Double = Nothing
        ' The outer product u·vᵀ gives {{3,4},{6,8}}. With v = (1,1), vᵀ·M·v sums the diagonal 2+3
        ' = 5.
        MatrixLibVb.OpMult_Vect_VectT({1.0, 2.0}, {3.0, 4.0}, C)
        AssertMat({{3, 4}, {6, 8}}, C)
        Assert.Equal(11.0, MatrixLibVb.OpMult_VectT_Vect({1.0, 2.0}, {3.0, 4.0}))
        Assert.Equal(5.0, MatrixLibVb.OpMult_VectT_Mat_SameVect({1.0, 1.0}, {{2, 0}, {0, 3}}))
        ' Both operators give M·(u·vᵀ). Its first row is (3+6, 4+8) = (9, 12) and its second is
        ' (6, 8). The product (u·vᵀ)·M would give {{3,7},{6,14}} instead.
        MatrixLibVb.OpMult_Vect_VectT_Mat({1.0, 2.0}, {3.0, 4.0}, {{1, 1}, {0, 1}}, C)
        AssertMat({{9, 12}, {6, 8}}, C)
        MatrixLibVb.OpMult_Mat_Vect_VectT({1.0, 2.0}, {3.0, 4.0}, {{1, 1}, {0, 1}}, C)
        AssertMat({{9, 12}, {6, 8}}, C)
    End Sub

    <Fact>
    Public Sub VectorOperatorsFlagMismatchedLengths()
        Dim C(,) As Double = Nothing
        MatrixLibVb.OpMult_Vect_VectT({1.0, 2.0}, {3.0}, C)
        ' Mismatched lengths or shapes make these operators return -1.1E+30, as a 1x1 matrix or as
        ' a scalar. This differs from the library's bad data value.
        AssertMat({{-1.1E+30}}, C)
        Assert.Equal(-1.1E+30, MatrixLibVb.OpMult_VectT_Vect({1.0, 2.0}, {3.0}))
        MatrixLibVb.OpMult_Vect_VectT_Mat({1.0, 2.0}, {3.0, 4.0}, {{1, 2, 3}, {4, 5, 6}}, C)
        AssertMat({{-1.1E+30}}, C)
        ' A 3x2 matrix is rejected even with a 2-vector, and a 3-vector is rejected against a 2x3
        ' matrix.
        Assert.Equal(-1.1E+30, MatrixLibVb.OpMult_VectT_Mat_SameVect({1.0, 1.0}, {{1, 2}, {3, 4}, {5, 6}}))
        Assert.Equal(-1.1E+30, MatrixLibVb.OpMult_VectT_Mat_SameVect({1.0, 1.0, 1.0}, {{1, 2, 3}, {4, 5, 6}}))
    End Sub

    ''' <summary>
    ''' The determinant is −1, found by expanding along row 3: 1·(1·2 − 1·3). Several tests expect
    ''' the integer inverse {{0,0,1},{-2,1,3},{3,-1,-5}}, which maps (4,5,6) to (6, 15, −23).
    ''' </summary>
    Private Shared Function A3() As Double(,)
        Return {{2, 1, 1}, {1, 3, 2}, {1, 0, 0}}
    End Function

    <Fact>
    Public Sub LuSolvesInvertsAndTakesDeterminants()
        Dim A = A3(), B() As Double = {4, 5, 6}
        MatrixLibVb.SolveLU(A, B, 3) : AssertVect({6, 15, -23}, B)
        A = A3() : B = {4, 5, 6}
        MatrixLibVb.SolveLU_Ex(A, B, 3) : AssertVect({6, 15, -23}, B)
        Dim nIdx(2) As Integer, fFactor As Double, InvA(2, 2) As Double
        A = A3() : B = {4, 5, 6}
        ' LuDecomp overwrites A with its factors, fills nIdx with the pivot rows, and sets fFactor
        ' to the pivot sign. fFactor times the diagonal product of A then gives the determinant,
        ' −1.
        MatrixLibVb.LuDecomp(A, 3, nIdx, fFactor)
        MatrixLibVb.LuBackSubst(A, 3, nIdx, B) : AssertVect({6, 15, -23}, B)
        Assert.Equal(-1.0, fFactor * MatrixLibVb.MatDiaglElemProduct(A), 12)
        A = A3() : B = {4, 5, 6}
        MatrixLibVb.MV_LUDecomp(A, nIdx, 3)
        MatrixLibVb.MV_LUBackSubst(A, nIdx, 3, B) : AssertVect({6, 15, -23}, B)
        ' The test derives the sign by flipping it once for each nIdx(i) that differs from i, then
        ' passes it to MV_LUDeterminant.
        Dim nSign As Integer = 1
        For i As Integer = 0 To 2
            If nIdx(i) <> i Then nSign = -nSign
        Next
        Assert.Equal(-1.0, MatrixLibVb.MV_LUDeterminant(A, 3, nSign), 12)
        MatrixLibVb.MV_LUInverse(A, InvA, nIdx, 3)
        AssertMat({{0, 0, 1}, {-2, 1, 3}, {3, -1, -5}}, InvA)
        Assert.Equal(-1.0, MatrixLibVb.MatDeterminant(A3(), 3), 12)
        A = A3()
        ' MatInverse replaces A with its inverse. MV_LUInverse above writes to a separate InvA and
        ' needs the factored A and nIdx.
        MatrixLibVb.MatInverse(A, 3)
        AssertMat({{0, 0, 1}, {-2, 1, 3}, {3, -1, -5}}, A)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub LuRoutinesOnSingularMatrix()
        Dim S(,) As Double = {{1, 2}, {0, 0}}, B() As Double = {3, 4}
        ' SolveLU_Ex leaves B unchanged on the singular matrix and logs from LuDecomp.
        ' MatDeterminant instead returns the bad data value, logging from MV_LUDecomp.
        MatrixLibVb.SolveLU_Ex(S, B, 2)
        AssertVect({3, 4}, B)
        Assert.Equal("Singular matrix | LuDecomp", LastError())
        Assert.Equal(BAD, MatrixLibVb.MatDeterminant({{1, 2}, {0, 0}}, 2))
        Assert.Equal("Calculations error | MV_LUDecomp", LastError())
        ' S keeps its values, and the log shows "Error" from MatInverse.
        MatrixLibVb.MatInverse(S, 2)
        AssertMat({{1, 2}, {0, 0}}, S)
        Assert.Equal("Error | MatInverse", LastError())
    End Sub

    <Fact>
    Public Sub SvdSolvesAndRebuildsRankDeficientMatrix()
        ' Row 1 checks the solution: 4·1 + (−2)(−2) + 1·3 = 11.
        Dim S(,) As Double = {{4, -2, 1}, {-2, 4, -2}, {1, -2, 4}}, X() As Double = Nothing
        MatrixLibVb.SolveSvd(S, {11.0, -16.0, 17.0}, X, 3)
        AssertVect({1, -2, 3}, X)
        ' Row 2 is twice row 1 and row 4 is twice row 3, so A0 has rank 2. Two singular values are
        ' expected to be near zero.
        Dim A0(,) As Double = {{1, 2, 3, 4}, {2, 4, 6, 8}, {0, 1, 0, 1}, {0, 2, 0, 2}}
        Dim U(,) As Double = CType(A0.Clone(), Double(,)), W(3) As Double, V(3, 3) As Double
        ' U is overwritten with the left factor, W receives the singular values, and V the right
        ' factor. W's order is not assumed, so it is sorted before comparison.
        MatrixLibVb.SvdDecomp(U, 4, 4, W, V)
        Dim fSorted() As Double = CType(W.Clone(), Double())
        Array.Sort(fSorted) : Array.Reverse(fSorted)
        AssertVect({12.4963, 1.96017, 0, 0}, fSorted, 4)
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                Dim fSum As Double = 0.0
                For k As Integer = 0 To 3
                    ' V(j, k) is indexed so that V's columns are the right singular vectors,
                    ' giving A0 = U·diag(W)·Vᵀ.
                    fSum += U(i, k) * W(k) * V(j, k)
                Next
                Assert.Equal(A0(i, j), fSum, 11)
            Next
        Next
        ' With the negligible singular values set to 0, SvdBackSubst skips them and still meets a
        ' right-hand side in the column space: (10, 20, 2, 4) = A0 * (1, 1, 1, 1).
        For k As Integer = 0 To 3
            If W(k) < 0.000000001 Then W(k) = 0.0
        Next
        MatrixLibVb.SvdBackSubst(U, W, V, {10.0, 20.0, 2.0, 4.0}, X, 4, 4)
        ' A0 is rank-deficient, so X is not unique. The check therefore multiplies back through
        ' A0, reusing W as the output.
        MatrixLibVb.MatMultVect(A0, X, W)
        AssertVect({10, 20, 2, 4}, W)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub QrDecomposesSolvesAndUpdates()
        ' bSingular starts True to show that QrDecomp clears it for a regular matrix.
        Dim A(,) As Double = {{3, 1}, {4, 2}}, C(1) As Double, D(1) As Double, bSingular As Boolean = True
        MatrixLibVb.QrDecomp(A, C, D, 2, bSingular)
        Assert.False(bSingular)
        ' D holds R's diagonal. |D(0)| = 5 is the length of column (3, 4), and |(−5)(0.4)| = 2
        ' equals |det A|.
        Assert.Equal(2.5, C(0), 12) : AssertVect({-5, 0.4}, D)
        Dim B() As Double = {5, 8}
        MatrixLibVb.QrSolve(A, C, D, B, 2) : AssertVect({1, 2}, B)
        A = {{3, 1}, {4, 2}} : B = {5, 8}
        MatrixLibVb.SolveQr(A, B, 2) : AssertVect({1, 2}, B)
        B = {5, 8}
        ' With the diagonal taken from D: x(1) = 8/4 = 2, and x(0) = (5 − 1·2)/2 = 1.5.
        MatrixLibVb.RSolve({{2, 1}, {0, 4}}, {2.0, 4.0}, B, 2) : AssertVect({1.5, 2}, B)
        Dim R(,) As Double = {{2, 1, 1}, {0, 3, 2}, {0, 0, 4}}, Qt(2, 2) As Double, Qr(,) As Double = Nothing
        Dim Expected(,) As Double = Nothing
        MatrixLibVb.OpMult_Vect_VectT({1.0, 2.0, 3.0}, {1.0, 0.0, 1.0}, Expected)
        MatrixLibVb.MatAddMatInPlace(Expected, R)
        MatrixLibVb.MatIdentity(Qt)
        ' Qt starts as the identity, so after the rank-one update Qtᵀ·R must equal R + u·vᵀ. R
        ' must also stay upper triangular.
        MatrixLibVb.QrUpdate(R, Qt, {1.0, 2.0, 3.0}, {1.0, 0.0, 1.0})
        Assert.Equal(0.0, R(1, 0), 12) : Assert.Equal(0.0, R(2, 0), 12) : Assert.Equal(0.0, R(2, 1), 12)
        MatrixLibVb.MatTrans(Qt, Qr)
        MatrixLibVb.MatMultMatInPlace(Qr, R)
        AssertMat(Expected, Qr, 12)
    End Sub

    <Fact>
    Public Sub QrFlagsSingularSystem()
        ' The first column is zero, so the system is flagged singular. SolveQr then leaves B as it
        ' was.
        Dim A(,) As Double = {{0, 1}, {0, 2}}, C(1) As Double, D(1) As Double, bSingular As Boolean
        MatrixLibVb.QrDecomp(A, C, D, 2, bSingular)
        Assert.True(bSingular)
        Dim B() As Double = {5, 8}
        MatrixLibVb.SolveQr({{0, 1}, {0, 2}}, B, 2)
        AssertVect({5, 8}, B)
    End Sub

    <Fact>
    Public Sub GaussJordanInvertsAndSolves()
        Dim A = A3(), B(,) As Double = {{4}, {5}, {6}}
        ' A is inverted in place and each column of B is replaced by its solution. These are the
        ' same values as in the LU test.
        MatrixLibVb.GaussJordan(A, B, 3, 1)
        AssertMat({{0, 0, 1}, {-2, 1, 3}, {3, -1, -5}}, A)
        AssertMat({{6}, {15}, {-23}}, B)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
        ' The second row is twice the first, so "Singular Matrix" is logged.
        MatrixLibVb.GaussJordan({{1, 2}, {2, 4}}, {{1}, {2}}, 2, 1)
        Assert.Equal("Singular Matrix | GaussJordan", LastError())
    End Sub

    <Fact>
    Public Sub LeastSquaresFits()
        ' Y is exactly 1 + 2x + 3x², and YM is exactly 2 − XM1 + 0.5·XM2. Every fit must recover
        ' these coefficients. The column i² mod 5 = (0,1,4,4,1) keeps the design matrix from being
        ' collinear.
        Dim X() As Double = {0, 1, 2, 3, 4}, Y(4) As Double, XM(4, 2) As Double, YM(4) As Double
        For i As Integer = 0 To 4
            Y(i) = 1 + 2 * X(i) + 3 * X(i) * X(i)
            XM(i, 0) = 1 : XM(i, 1) = i : XM(i, 2) = (i * i) Mod 5
            YM(i) = 2 - XM(i, 1) + 0.5 * XM(i, 2)
        Next
        Dim B() As Double = Nothing, Coeff() As Double = Nothing
        MatrixLibVb.SolvePolyRegLu(X, Y, 2, B) : AssertVect({1, 2, 3}, B)
        MatrixLibVb.SolvePolyRegLu_Ex(X, Y, 2, B) : AssertVect({1, 2, 3}, B)
        ' The SVD and QR forms return the coefficients in Coeff, constant term first, like B in
        ' the LU forms.
        MatrixLibVb.SolvePolyRegSvd(X, Y, 2, B, Coeff) : AssertVect({1, 2, 3}, Coeff)
        MatrixLibVb.SolvePolyRegQr(X, Y, 2, Coeff) : AssertVect({1, 2, 3}, Coeff)
        MatrixLibVb.SolveMultiRegLu(XM, YM, 2, B) : AssertVect({2, -1, 0.5}, B)
        MatrixLibVb.SolveMultiRegLu_Ex(XM, YM, 2, B) : AssertVect({2, -1, 0.5}, B)
        MatrixLibVb.SolveMultiRegSvd(XM, YM, 2, B, Coeff) : AssertVect({2, -1, 0.5}, Coeff)
        MatrixLibVb.SolveMultiRegQr(XM, YM, 2, Coeff) : AssertVect({2, -1, 0.5}, Coeff)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub
End Class
