Imports System.IO

''' <summary>
''' Runs the whole program on scripted console input and reads its printed result. Also calls
''' CalcOptim directly.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Swaps console input and output for in-memory streams and runs the assembly's entry point.
    ''' The original streams are restored in Finally even if the program throws.
    ''' </summary>
    Private Shared Function RunProgram(ByVal sInput As String) As String
        Dim oldIn = Console.In, oldOut = Console.Out
        Dim sw As New StringWriter()
        Console.SetIn(New StringReader(sInput)) : Console.SetOut(sw)
        Try
            GetType(COptimNewton1).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Finally
            Console.SetIn(oldIn) : Console.SetOut(oldOut)
        End Try
        Return sw.ToString()
    End Function

    Private Shared Function ReadX(ByVal sOut As String, ByVal nIndex As Integer) As Double
        ' The search starts at "Optimum at" so that X values echoed earlier are not read. Each
        ' value runs to the next line feed.
        Dim sTail = sOut.Substring(sOut.IndexOf("Optimum at"))
        Dim sKey = "X(" & nIndex & ") = "
        Dim nStart = sTail.IndexOf(sKey) + sKey.Length
        Return Double.Parse(sTail.Substring(nStart, sTail.IndexOf(vbLf, nStart) - nStart).Trim())
    End Function

    Private Shared Sub AssertFx3Minimum(ByVal sOut As String)
        ' Setting the gradient to zero gives 1+4x₁+2x₂ = 0 and −1+2x₁+2x₂ = 0, so x = (−1, 1.5)
        ' and F = −1 − 1.5 + 2 − 3 + 2.25 = −1.25.
        Assert.Equal(-1.0, ReadX(sOut, 1), 6)
        Assert.Equal(1.5, ReadX(sOut, 2), 6)
        Assert.Contains("Function value = -1.25", sOut)
        Assert.DoesNotContain("NOTE", sOut)
    End Sub

    <Fact>
    Public Sub DefaultInputFindsMinimumOfFx3()
        Dim sOut = RunProgram("Y" & vbLf & vbLf)
        Assert.Contains("F(X) = X(1) - X(2) + 2 * X(1) ^ 2 + 2 * X(1) * X(2) + X(2) ^ 2", sOut)
        Assert.Contains("Maxumum cycles = 100", sOut)
        AssertFx3Minimum(sOut)
        Assert.Contains("Number of iterations = ", sOut)
    End Sub

    <Fact>
    Public Sub EnteredInputFindsMinimumAndKeepsDefaultsOnEnter()
        Dim sOut = RunProgram(String.Join(vbLf, {"N", "3", "", "-2", "", "", "", ""}))
        Assert.Contains("X(1)? (0): Tolerance(1)? (1E-05): ", sOut)
        AssertFx3Minimum(sOut)
    End Sub

    <Fact>
    Public Sub CycleLimitTooSmallPrintsNoteAndLastPoint()
        ' A cycle limit of 1 stops the search before it moves, so the note appears and the
        ' starting point (3, −2) is printed.
        Dim sOut = RunProgram(String.Join(vbLf, {"N", "3", "", "-2", "", "", "1", ""}))
        Assert.Contains("** NOTE: Reached maximum iterations limit ***", sOut)
        Assert.Equal(3.0, ReadX(sOut, 1), 10)
        Assert.Equal(-2.0, ReadX(sOut, 2), 10)
    End Sub

    <Fact>
    Public Sub CalcOptimMinimizesAnotherFunction()
        Dim fX() As Double = {0.0, 0.0}, fParam(1) As Double, fToler() As Double = {0.00001, 0.00001}
        Dim nIter As Integer, sErrMsg As String = ""
        ' The call reports a minimum of 10 at (2, −5) and leaves the error message empty.
        Dim fOpt = New COptimNewton1().CalcOptim(2, fX, fParam, fToler, 0.0000001, 100, nIter, sErrMsg, AddressOf Module1.Fx1)
        Assert.Equal(10.0, fOpt, 8)
        Assert.Equal(2.0, fX(0), 6)
        Assert.Equal(-5.0, fX(1), 6)
        Assert.Equal("", sErrMsg)
    End Sub
End Class
