Option Strict On
Option Explicit On

Imports System.Math

Module Module1

    Sub Main()
        '   Purpose:    Test the COptimNewton1 class
        Dim n As Integer
        Dim fX() As Double, fParam() As Double
        Dim fToler() As Double, fEpsFx As Double, nMaxIter As Integer
        Dim nIter As Integer, fOpt As Double, I As Integer
        Dim sAns As String, sErrMsg As String
        Dim cOpt As COptimNewton1
        Dim MyFx As MyFxDelegate, SayFx As SayFxDelegate

        '   Settings for Fx3
        n = 2
        ' Upper bound 1 gives two elements, matching n = 2; fX starts at (0, 0) unless the user
        ' enters values.
        ReDim fX(1), fParam(1), fToler(1)
        fToler(0) = 0.00001
        fToler(1) = 0.00001
        nIter = 0
        nMaxIter = 100
        fEpsFx = 0.0000001
        sErrMsg = ""

        ' MyFx and SayFx must be switched as a pair, e.g. Fx1 with SayFx1, or the printed formula
        ' won't match the function being minimized.
        MyFx = AddressOf Fx3 : SayFx = AddressOf SayFx3

        cOpt = New COptimNewton1()
        Console.WriteLine("Newton's Method for Optimization (basic version)")
        Console.WriteLine("Finding the minimum of function:")
        Console.WriteLine(SayFx())

        Console.Write("Use default input values? (Y/N) ")
        sAns = Console.ReadLine()
        ' ToUpper makes "y" count as yes; any other answer, including an empty line, leads to the
        ' prompts, where Enter keeps each default.
        If sAns.ToUpper() <> "Y" Then
            For I = 0 To n - 1
                ' Prompts number the variables from 1 while the arrays start at 0.
                fX(I) = GetIndexedDblInput("X", I + 1, fX(I))
                fToler(I) = GetIndexedDblInput("Tolerance", I + 1, fToler(I))
            Next
            fEpsFx = GetDblInput("Function tolerance", fEpsFx)
            nMaxIter = GetIntInput("Maxumum cycles", nMaxIter)
        Else
            For I = 0 To n - 1
                Console.WriteLine("X({0}) = {1}", I + 1, fX(I))
                Console.WriteLine("Tolerance({0}) = {1}", I + 1, fToler(I))
            Next
            Console.WriteLine("Function tolerance = {0}", fEpsFx)
            Console.WriteLine("Maxumum cycles = {0}", nMaxIter)
        End If

        Console.WriteLine("******** FINAL RESULTS *************")
        ' fX is updated in place and holds the final point afterwards, also when the iteration
        ' limit stops the search.
        fOpt = cOpt.CalcOptim(n, fX, fParam, fToler, fEpsFx, _
                        nMaxIter, nIter, sErrMsg, MyFx)
        ' CalcOptim sets sErrMsg only when the iteration limit is hit, so it must start empty; the
        ' point and value are printed either way.
        If sErrMsg.Length > 0 Then
            Console.WriteLine("** NOTE: {0} ***", sErrMsg)
        End If
        Console.WriteLine("Optimum at")
        For I = 0 To n - 1
            Console.WriteLine("X({0}) = {1}", I + 1, fX(I))
        Next
        Console.WriteLine("Function value = {0}", fOpt)
        Console.WriteLine("Number of iterations = {0}", nIter)

        '   Wait until user is ready before terminating program
        '   to allow the user to see the program results.
        Console.WriteLine()
        Console.Write("Press Enter to end the program ...")
        Console.ReadLine()
    End Sub

    Function GetDblInput(ByVal sPrompt As String, _
                         ByVal fDefInput As Double) As Double
        '   Purpose:    Get a double input from user
        '   Input:      sPrompt contains the prompting message
        '               fDefInput - default input, if input is empty
        '   Returns:    the user input cast into a double value
        Dim sResult As String

        Console.Write("{0}? ({1}): ", sPrompt, fDefInput)
        sResult = Console.ReadLine()
        If sResult.Trim.Length > 0 Then
            ' Whitespace-only input keeps the default; text Double.Parse rejects throws, and Main
            ' has no handler for it.
            GetDblInput = Double.Parse(sResult)
        Else
            GetDblInput = fDefInput
        End If
    End Function

    Function GetIntInput(ByVal sPrompt As String, _
                         ByVal nDefInput As Integer) As Integer
        '   Purpose:    Get an integer input from user
        '   Input:      sPrompt contains the prompting message
        '               nDefInput - default input, if input is empty
        '   Returns:    the user input cast into an integer value
        Dim sResult As String

        Console.Write("{0}? ({1}): ", sPrompt, nDefInput)
        sResult = Console.ReadLine()
        If sResult.Trim.Length > 0 Then
            GetIntInput = Integer.Parse(sResult)
        Else
            GetIntInput = nDefInput
        End If
    End Function

    Function GetIndexedDblInput(ByVal sPrompt As String, _
                         ByVal nIndex As Integer, _
                         ByVal fDefInput As Double) As Double
        '   Purpose:    Get a double input from user
        '   Input:      sPrompt contains the prompting message
        '               nIndex - index of vector/matrix element
        '               fDefInput - default input, if input is empty
        '   Returns:    the user input cast into a double value
        Dim sResult As String

        Console.Write("{0}({1})? ({2}): ", sPrompt, nIndex, fDefInput)
        sResult = Console.ReadLine()
        If sResult.Trim.Length > 0 Then
            GetIndexedDblInput = Double.Parse(sResult)
        Else
            GetIndexedDblInput = fDefInput
        End If
    End Function

    Function GetIndexedIntInput(ByVal sPrompt As String, _
                         ByVal nIndex As Integer, _
                         ByVal nDefInput As Integer) As Integer
        '   Purpose:    Get an integer input from user
        '   Input:      sPrompt contains the prompting message
        '               nIndex - index of vector/matric element
        '               nDefInput - default input, if input is empty
        '   Returns:    the user input cast into an integer value
        Dim sResult As String

        Console.Write("{0}({1})? ({2}): ", sPrompt, nIndex, nDefInput)
        sResult = Console.ReadLine()
        If sResult.Trim.Length > 0 Then
            GetIndexedIntInput = Integer.Parse(sResult)
        Else
            GetIndexedIntInput = nDefInput
        End If
    End Function


    '       Functions for Minimization:
    Function SayFx1() As String
        SayFx1 = "F(X) = 10 + (X(1) - 2) ^ 2 + (X(2) + 5) ^ 2"
    End Function
    ''' <summary>
    ''' Minimum at X = (2, -5) with F = 10. N and fParam are unused but keep the signature the
    ''' MyFxDelegate callers pass.
    ''' </summary>
    Function Fx1(ByVal N As Integer, ByRef X() As Double, _
                    ByRef fParam() As Double) As Double
        Fx1 = 10.0 + _
    Pow(X(0) - 2.0, 2) + Pow(X(1) + 5.0, 2)
    End Function

    Function SayFx2() As String
        SayFx2 = "F(X) = 100 * (X(1) - X(2) ^ 2) ^ 2 + (X(2) - 1) ^ 2"
    End Function
    ''' <summary>
    ''' Minimum at X = (1, 1) with F = 0, at the bottom of a curved valley.
    ''' </summary>
    Function Fx2(ByVal N As Integer, ByRef X() As Double, _
                    ByRef fParam() As Double) As Double
        Fx2 = 100.0 * Pow(X(0) - X(1) * X(1), 2) + Pow(X(1) - 1.0, 2)
    End Function

    Function SayFx3() As String
        SayFx3 = "F(X) = X(1) - X(2) + 2 * X(1) ^ 2 + 2 * X(1) * X(2) + X(2) ^ 2"
    End Function
    ''' <summary>
    ''' Fx3 is quadratic with constant Hessian [[4, 2], [2, 2]], so Newton reaches its minimum X =
    ''' (-1, 1.5), F = -1.25, in one step; central differences are exact for quadratics apart from
    ''' rounding.
    ''' </summary>
    Function Fx3(ByVal N As Integer, ByRef X() As Double, _
                    ByRef fParam() As Double) As Double
        Fx3 = X(0) - X(1) + 2.0 * X(0) * X(0) + _
            2.0 * X(0) * X(1) + X(1) * X(1)
    End Function

End Module
