Option Strict On
Option Explicit On

Imports System.Math


Public Class COptimNewton1
    ''' <summary>
    ''' Set by CalcOptim; the derivative helpers need it assigned before they run.
    ''' </summary>
    Private m_MyFx As MyFxDelegate

    ''' <summary>
    ''' Evaluates at fX + fLambda * fDeltaX in a temporary array, leaving fX unchanged; e.g. fX =
    ''' (1, 2), fDeltaX = (2, -2), fLambda = 0.5 gives (2, 1).
    ''' </summary>
    Protected Function MyFxEx(ByVal nNumVars As Integer, ByRef fX() As Double, _
                    ByRef fParam() As Double, ByRef fDeltaX() As Double, _
                    ByVal fLambda As Double) As Double
        '   Purpose:    Evaluate expression with input parameter
        '                   fX + fLambda * fDeltaX
        '   Input:      fX() - current values of all variables
        '               fParam() - pre-assigned parameter values
        '               fDeltaX() - delta(X) vector used in search
        '               fLambda - cofactor to be multiplied with deltaX
        '   Returns:    Fx value
        Dim nIdx As Integer
        Dim fTemp() As Double

        ReDim fTemp(nNumVars - 1)
        nIdx = 0
        Do While nIdx < nNumVars
            fTemp(nIdx) = fX(nIdx) + fLambda * fDeltaX(nIdx)
            nIdx += 1
        Loop
        MyFxEx = m_MyFx(nNumVars, fTemp, fParam)
    End Function

    Protected Function FirstDeriv(ByVal nNumVars As Integer, _
                             ByRef fX() As Double, ByRef fParam() As Double, _
                             ByVal nIdxI As Integer) As Double
        '   Purpose:    Compute the gradient of function Fx with respect
        '               to the I-th parameter X(I). It uses the function
        '               m_MyFx() to evaluate the function
        '               value f(X1, ..., XI, ..., Xn). It returns the value
        '               FX(I) = [f(X1, ..., XI+h, ..., Xn)
        '                       - f(X1, ..., XI-h, ..., Xn)] / (2 * h).
        '   Inputs:     nNumVars - number of variables
        '               fX() - current values of all variables
        '               fParam() - pre-assigned parameter values
        '               nIdxI - index I of the gradient vector
        '   Output:     value of the ith gradient element
        '   Dependents: m_MyFx() - user-defined function for Fx()
        Dim fStep As Double, fLast As Double, fNext As Double, fPrev As Double

        fLast = fX(nIdxI)
        ' Step grows with |X(I)|: X = 0 gives h = 0.01, X = 100 gives h = 1.01, so the
        ' perturbation stays well above rounding for large values.
        fStep = 0.01 * (1.0 + Abs(fLast))
        ' fX is perturbed in place and restored at the end, so the callback sees the shifted array
        ' and fX is unchanged on return.
        fX(nIdxI) = fLast + fStep
        fNext = m_MyFx(nNumVars, fX, fParam)
        fX(nIdxI) = fLast - fStep
        fPrev = m_MyFx(nNumVars, fX, fParam)
        fX(nIdxI) = fLast

        ' Central difference; exact for quadratics apart from rounding.
        FirstDeriv = (fNext - fPrev) / 2 / fStep
    End Function

    Protected Function SecondDeriv(ByVal nNumVars As Integer, _
                         ByRef fX() As Double, ByRef fParam() As Double, _
                         ByVal nIdxI As Integer, ByVal nIdxJ As Integer) As Double
        '   Purpose:    Compute the Hessian matrix element of 2nd derivatives of Fx() with
        '               respect to pairs of arguments X(nIdxI, nIdxJ) from inputs
        '   Inputs:     nNumVars - number of variables
        '               fX() - current values of all variables X(0) to X(N-1)
        '               nIdxI, nIdxJ - index I and J of X
        '   Output:     the Hessian matrix value of F(X(I),X(J))
        '   Assumption: None
        '   Dependents: m_MyFx() - user-defined function for Fx()
        Dim Fx_0 As Double, fLastI As Double, fLastJ As Double, hI As Double, hJ As Double
        Dim Fx_PP As Double, Fx_PM As Double, Fx_MP As Double, Fx_MM As Double
        Dim FxRet As Double

        If nIdxI = nIdxJ Then
            '    The case with nIdxI = nIdxJ:
            '                        f(X1,..,XI+hI,...) -
            '       2 * f(X1,...,Xi,...Xn) + f(X1,..,XI-hI,...)
            '    H = -------------------------------------------
            '                    hI * hI
            '    hI = 0.01*(1 + Abs(fX(I)))
            Fx_0 = m_MyFx(nNumVars, fX, fParam)

            fLastI = fX(nIdxI)
            ' Same step rule as FirstDeriv; e.g. X(I) = 1 gives hI = 0.02.
            hI = 0.01 * (1.0 + Abs(fLastI))

            fX(nIdxI) = fLastI + hI
            Fx_PP = m_MyFx(nNumVars, fX, fParam)
            fX(nIdxI) = fLastI - hI
            Fx_MM = m_MyFx(nNumVars, fX, fParam)
            fX(nIdxI) = fLastI

            FxRet = (Fx_PP - 2 * Fx_0 + Fx_MM) / (hI ^ 2)
        Else
            '    Compute the case with nIdxI <> nIdxJ:
            '                    f(X1,..,Xi+hI,..Xj+hJ...) -
            '                    f(X1,..,Xi+hI,..Xj-hJ...) -
            '                    f(X1,..,Xi-hI,..Xj+hJ...) +
            '                    f(X1,..,Xi-hI,..Xj-hJ...)
            '    H(I,J) = -------------------------------------------
            '                               4 * hI * hJ
            '    hI = 0.01*(1 + Abs(fX(I)))
            '    hJ = 0.01*(1 + Abs(fX(J)))
            fLastI = fX(nIdxI)
            fLastJ = fX(nIdxJ)
            hI = 0.01 * (1.0 + Abs(fLastI))
            hJ = 0.01 * (1.0 + Abs(fLastJ))

            fX(nIdxI) = fLastI + hI
            fX(nIdxJ) = fLastJ + hJ
            Fx_PP = m_MyFx(nNumVars, fX, fParam)

            fX(nIdxI) = fLastI - hI
            fX(nIdxJ) = fLastJ - hJ
            Fx_MM = m_MyFx(nNumVars, fX, fParam)

            fX(nIdxI) = fLastI + hI
            fX(nIdxJ) = fLastJ - hJ
            Fx_PM = m_MyFx(nNumVars, fX, fParam)

            fX(nIdxI) = fLastI - hI
            fX(nIdxJ) = fLastJ + hJ
            Fx_MP = m_MyFx(nNumVars, fX, fParam)

            ' Both entries must be restored, since the caller's fX is the current iterate.
            fX(nIdxI) = fLastI
            fX(nIdxJ) = fLastJ

            ' f(++) - f(-+) - f(+-) + f(--) as in the formula above.
            FxRet = (Fx_PP - Fx_MP - Fx_PM + Fx_MM) / (4.0 * hI * hJ)
        End If
        SecondDeriv = FxRet
    End Function

    Protected Sub GetFirstDerives(ByVal nNumVars As Integer, _
                        ByRef fX() As Double, ByRef fParam() As Double, _
                        ByRef fFirstDerivX() As Double)
        '   Purpose:    Compute the first derivatives of Fx() with
        '               respect to arguments X(i) from inputs
        '   Inputs:     nNumVars - number of variables
        '               fX() - current values of all variables X(0) to X(N-1)
        '   Output:     fFirstDerivX() - the first derivatives of F(X) with
        '               respect to X(I) for all 0 <= I <= nNumVars - 1.
        '   Assumption: None
        '   Dependents: FirstDeriv()
        Dim I As Integer

        For I = 0 To nNumVars - 1
            fFirstDerivX(I) = FirstDeriv(nNumVars, fX, fParam, I)
        Next
    End Sub

    Protected Sub GetSecondDerives(ByVal nNumVars As Integer, _
                        ByRef fX() As Double, ByRef fParam() As Double, _
                        ByRef fSecondDerivX(,) As Double)
        '   Purpose:    Compute the Hessian matrix of 2nd derivatives of Fx() with
        '               respect to pairs of arguments X(I, J) from inputs
        '   Inputs:     nNumVars - number of variables
        '               fX() - current values of all variables X(0) to X(N-1)
        '   Output:     the Hessian matrix values of F(X(I),X(J)) for all
        '               0 <= I, J <= nNumVars - 1.
        '   Assumption: None
        '   Dependents: SecondDeriv() - determine the 2nd derivative
        Dim I As Integer, J As Integer

        ' Fills the full matrix, computing (I, J) and (J, I) separately: 3 evaluations per
        ' diagonal and 4 per off-diagonal element, 14 in all for two variables.
        I = 0 : J = 0
        Do While I < nNumVars
            J = 0
            Do While J < nNumVars
                fSecondDerivX(I, J) = SecondDeriv(nNumVars, fX, fParam, I, J)
                J += 1
            Loop
            I += 1
        Loop
    End Sub

    Public Function CalcOptim(ByVal nNumVars As Integer, _
                        ByRef fX() As Double, ByRef fParam() As Double, _
                        ByRef fToler() As Double, _
                        ByVal fEpsFx As Double, ByVal nMaxIter As Integer, _
                        ByRef nIter As Integer, ByRef sErrorMsg As String, _
                        ByVal MyFx As MyFxDelegate) As Double
        '   Purpose:    Use the Newton's method to minimize a function
        '               of many variables.
        '               X(k + 1) = X(k) - INV(H(fX(k))) * fG(X(k))
        '   Inputs:     MyFx - the user-defined function to be minimized
        '               nNumVars - number of variables
        '               fX() - column vector [Fx1, ..., Fxn]
        '               fToler() - tolerances for XValue
        '               fEpsFx - tolerance for function value
        '               nIter - the current interation number
        '               nMaxIter - the maximum iteration allowed
        '   Output:     the found minimizing vector if successful
        '               nIter - the number of iterations performed
        '               sErrorMsg - any error encountered during calculations
        '                           empty string, if no error
        '   Algorithm:  Newton's method for minimization
        '               fX(k + 1) = fX(k) - invH(fX(K)) * fGrad(fX(k))
        '   Reference:  Practical Optimization, P.E. Gill, etc., pp.104-105
        '   Calls:      GetFirstDerives() - compute column vector of 1st derivatives
        '               GetSecondDerives() - compute the Hessian matrix of the Fx()
        '               MV_LUDecomp(), MV_LUBackSubst() - solve the linear system
        Dim I As Integer, fDeltaX() As Double
        Dim bCont As Boolean
        Dim fFxNorm As Double
        Dim fGradFx() As Double, fHessian(,) As Double, nIdx() As Integer

        ' Upper bound nNumVars gives each array one spare element; the loops use only 0 ..
        ' nNumVars - 1.
        ReDim fGradFx(nNumVars), nIdx(nNumVars), fDeltaX(nNumVars), fHessian(nNumVars, nNumVars)
        ' Must be set before any derivative call, since FirstDeriv and SecondDeriv evaluate
        ' through m_MyFx.
        m_MyFx = MyFx
        ' nIter starts at 1 and is raised before the limit check, so the first pass runs with
        ' nIter = 2 and at most nMaxIter - 1 steps are taken, 99 for nMaxIter = 100. With nMaxIter
        ' <= 1 no step is taken and f at the start point is returned.
        nIter = 1
        Do
            nIter = nIter + 1
            If nIter > nMaxIter Then
                ' The only place sErrorMsg is set; it is never cleared here, so callers pass an
                ' empty string. fX keeps the last point reached.
                sErrorMsg = "Reached maximum iterations limit"
                Exit Do
            End If

            GetFirstDerives(nNumVars, fX, fParam, fGradFx)

            '   Test if fGx is near 0
            fFxNorm = MatrixLibVb.VectNorm(fGradFx, 2)
            ' Tested before any step, so a start where the gradient norm is already below fEpsFx
            ' returns with fX unchanged. Each step heads for a stationary point of the local
            ' quadratic, which is a minimum only where the Hessian is positive definite.
            If fFxNorm < fEpsFx Then Exit Do

            '   Compute H(fX(k)) - Hessian of current vector X(nIter)
            GetSecondDerives(nNumVars, fX, fParam, fHessian)

            '   Solve the paired column equations:
            '       H * fDeltaX = fGradFx
            MatrixLibVb.MV_LUDecomp(fHessian, nIdx, nNumVars)
            ' From here on fGradFx is used as the solution of H * deltaX = g; the gradient itself
            ' is recomputed at the top of the next pass.
            MatrixLibVb.MV_LUBackSubst(fHessian, nIdx, nNumVars, fGradFx)
            For I = 0 To nNumVars - 1
                fDeltaX(I) = fGradFx(I)
                ' Newton update X - H^-1 * g. Example, Fx3 from (0, 0): g = (1, -1), H = [[4, 2],
                ' [2, 2]], solution (1, -1.5), new X = (-1, 1.5).
                fX(I) -= fDeltaX(I)
            Next

            '   Test if fDeltaX element is < nToler:
            bCont = True
            ' The step is already applied, so the returned point includes it; the loop ends only
            ' when every |deltaX(I)| <= fToler(I).
            For I = 0 To nNumVars - 1
                If Abs(fDeltaX(I)) > fToler(I) Then
                    '   Keep searching if delta(X[I]) > tolerance
                    bCont = False : Exit For
                End If
            Next
        Loop While Not bCont

        '   Return the minimum value MyFx() at X[I]s found
        CalcOptim = MyFx(nNumVars, fX, fParam)
    End Function
End Class

Public Delegate Function MyFxDelegate(ByVal N As Integer, ByRef X() As Double, _
                    ByRef fParam() As Double) As Double
Public Delegate Function SayFxDelegate() As String
