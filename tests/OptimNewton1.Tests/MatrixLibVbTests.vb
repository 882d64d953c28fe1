''' <summary>
''' MatrixLibVb keeps one error log and one bad data value for the whole process, so all of its
''' tests stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class MatrixLibVbTests
    Private Const BAD As Double = -1.1E+100

    Public Sub New()
        MatrixLibVb.Initialize()
    End Sub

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

    Private Shared Function LastError() As String
        Dim sMsg As String = "", sSrc As String = ""
        MatrixLibVb.GetRecentMessageAndSource(sMsg, sSrc, False)
        Return sMsg & " | " & sSrc
    End Function

    ' ---- Faults mended in MatrixLibVb ----

    <Fact>
    Public Sub SvdDecompRebuildsRankDeficientMatrix()
        Dim A0(,) As Double = {{1, 2, 3, 4}, {2, 4, 6, 8}, {0, 1, 0, 1}, {0, 2, 0, 2}}
        Dim U(,) As Double = CType(A0.Clone(), Double(,)), W(3) As Double, V(3, 3) As Double
        MatrixLibVb.SvdDecomp(U, 4, 4, W, V)
        Dim fSorted() As Double = CType(W.Clone(), Double())
        Array.Sort(fSorted) : Array.Reverse(fSorted)
        AssertVect({12.4963, 1.96017, 0, 0}, fSorted, 4)
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                Dim fSum As Double = 0.0
                For k As Integer = 0 To 3
                    fSum += U(i, k) * W(k) * V(j, k)
                Next
                Assert.Equal(A0(i, j), fSum, 11)
            Next
        Next
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
    End Sub

    <Fact>
    Public Sub MatInverseReplacesAWithInverseAndKeepsSingularA()
        Dim A(,) As Double = {{2, 1, 1}, {1, 3, 2}, {1, 0, 0}}
        MatrixLibVb.MatInverse(A, 3)
        AssertMat({{0, 0, 1}, {-2, 1, 3}, {3, -1, -5}}, A)
        Dim S(,) As Double = {{1, 2}, {0, 0}}
        MatrixLibVb.MatInverse(S, 2)
        AssertMat({{1, 2}, {0, 0}}, S)
        Assert.Equal("Error | MatInverse", LastError())
    End Sub

    <Fact>
    Public Sub VectNormAndMatNormUseAbsoluteValues()
        Assert.Equal(7.0, MatrixLibVb.VectNorm({-3.0, 4.0}, 1), 12)
        Assert.Equal(Math.Pow(9.0, 1.0 / 3.0), MatrixLibVb.VectNorm({-1.0, 2.0}, 3), 12)
        Assert.Equal(5.0, MatrixLibVb.VectNorm({3.0, -4.0}, 2), 12)
        Assert.Equal(10.0, MatrixLibVb.MatNorm({{-1.0, 2.0}, {-3.0, 4.0}}, 1), 12)
        Assert.Equal(5.0, MatrixLibVb.MatNorm({{1.0, 2.0}, {2.0, 4.0}}, 2), 12)
    End Sub

    <Fact>
    Public Sub MatMultMatInPlaceComparesColumnsOfAWithRowsOfB()
        Dim A(,) As Double = {{1, 2, 3}, {4, 5, 6}}, I3(2, 2) As Double
        MatrixLibVb.MatIdentity(I3)
        MatrixLibVb.MatMultMatInPlace(A, I3)
        AssertMat({{1, 2, 3}, {4, 5, 6}}, A)
        Dim B(,) As Double = {{1, 2}, {3, 4}}
        MatrixLibVb.MatMultMatInPlace(B, {{0, 1}, {1, 0}})
        AssertMat({{2, 1}, {4, 3}}, B)
        Assert.Equal(0, MatrixLibVb.GetErrorCount())
        MatrixLibVb.MatMultMatInPlace(B, I3)
        AssertMat({{2, 1}, {4, 3}}, B)
        Assert.Equal("Incompatible matrix dimensions | MatMultMat)", LastError())
    End Sub

    <Fact>
    Public Sub MatSwapRowsRejectsRowPastLastRow()
        Dim A(,) As Double = {{1, 2, 3}, {4, 5, 6}, {7, 8, 9}}
        MatrixLibVb.MatSwapRows(A, 0, 5)
        AssertMat({{1, 2, 3}, {4, 5, 6}, {7, 8, 9}}, A)
        Assert.Equal("Invalid row values | MatSwapRows", LastError())
    End Sub

    <Fact>
    Public Sub QuadraticFormFlagsNonSquareMatrix()
        Assert.Equal(-1.1E+30, MatrixLibVb.OpMult_VectT_Mat_SameVect({1.0, 1.0}, {{1, 2}, {3, 4}, {5, 6}}))
        Assert.Equal(-1.1E+30, MatrixLibVb.OpMult_VectT_Mat_SameVect({1.0, 1.0, 1.0}, {{1, 2, 3}, {4, 5, 6}}))
        Assert.Equal(5.0, MatrixLibVb.OpMult_VectT_Mat_SameVect({1.0, 1.0}, {{2, 0}, {0, 3}}))
    End Sub
End Class
