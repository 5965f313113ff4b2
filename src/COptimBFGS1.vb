''' <summary>
''' Finds the minimum of a function of several variables with the Broyden-Fletcher-Goldfarb-Shanno
''' (BFGS) quasi-Newton method. The matrix and vector work goes through MatrixLibVb.
''' </summary>
Public Class COptimBFGS1

    ''' <summary>
    ''' Minimises MyFx from the start point in fX and returns MyFx at the optimum, which is left
    ''' in fX. nCycles gets the number of cycles done; sErrorMsg is set only when the cycles run
    ''' out before a tolerance is met.
    ''' </summary>
    Public Function CalcOptim(ByVal nNumVars As Integer, ByRef fX() As Double, ByRef fParam() As Double, _
                              ByRef fToler() As Double, ByVal fFxToler As Double, ByVal fGradToler As Double, _
                              ByVal nMaxCycles As Integer, ByRef nCycles As Integer, ByRef sErrorMsg As String, _
                              ByVal MyFx As MyFxDelegate) As Double
        Dim I As Integer
        Dim fH(,) As Double, fSSt(,) As Double, fHYSt(,) As Double, fSYtH(,) As Double
        Dim fGrad() As Double, fGradNew() As Double, fDir() As Double
        Dim fS() As Double, fY() As Double, fXNew() As Double
        Dim fFx As Double, fFxNew As Double, fLambda As Double
        Dim fSTY As Double, fYTHY As Double
        Dim bDone As Boolean

        MatrixLibVb.Initialize()

        ' The inverse-Hessian approximation starts as the identity.
        ReDim fH(nNumVars - 1, nNumVars - 1)
        MatrixLibVb.MatIdentity(fH)
        ReDim fGrad(nNumVars - 1)
        ReDim fGradNew(nNumVars - 1)

        fFx = MyFx(nNumVars, fX, fParam)
        CalcGrad(nNumVars, fX, fParam, fGrad, MyFx)

        nCycles = 0
        bDone = MatrixLibVb.VectNorm(fGrad) <= fGradToler
        Do While Not bDone
            If nCycles >= nMaxCycles Then
                sErrorMsg = "Reached the maximum number of cycles"
                Exit Do
            End If
            nCycles = nCycles + 1

            ' Search direction -H.g, and the step along it that minimises MyFx.
            MatrixLibVb.MatMultVect(fH, fGrad, fDir)
            MatrixLibVb.VectMultValInPlace(fDir, -1)
            fLambda = LineSearch(nNumVars, fX, fParam, fDir, fFx, MyFx)

            ' Move: s = lambda * d, fX = fX + s.
            MatrixLibVb.VectMultVal(fDir, fLambda, fS)
            MatrixLibVb.VectAddVect(fX, fS, fXNew)
            fX = fXNew
            fFxNew = MyFx(nNumVars, fX, fParam)
            CalcGrad(nNumVars, fX, fParam, fGradNew, MyFx)

            ' y = change of gradient.
            MatrixLibVb.VectAddScaledVect(fGradNew, -1, fGrad, fY)

            ' BFGS update of the inverse Hessian:
            ' H = H + (1 + yT.H.y / sT.y) s.sT / sT.y - (H.y.sT + s.yT.H) / sT.y
            fSTY = MatrixLibVb.OpMult_VectT_Vect(fS, fY)
            If fSTY > 0 Then
                fYTHY = MatrixLibVb.OpMult_VectT_Mat_SameVect(fY, fH)
                MatrixLibVb.OpMult_Vect_VectT(fS, fS, fSSt)
                MatrixLibVb.MatMultValInPlace(fSSt, (1 + fYTHY / fSTY) / fSTY)
                ' H * (y x sT) = H.y.sT; H is symmetric, so its transpose is s.yT.H.
                MatrixLibVb.OpMult_Vect_VectT_Mat(fY, fS, fH, fHYSt)
                MatrixLibVb.MatTrans(fHYSt, fSYtH)
                MatrixLibVb.MatAddMatInPlace(fHYSt, fSYtH)
                MatrixLibVb.MatMultValInPlace(fHYSt, 1 / fSTY)
                MatrixLibVb.MatAddMatInPlace(fH, fSSt)
                MatrixLibVb.MatSubMatInPlace(fH, fHYSt)
            End If

            ' Converged when the gradient, the function's change or every step is small enough.
            bDone = MatrixLibVb.VectNorm(fGradNew) <= fGradToler Or Math.Abs(fFxNew - fFx) <= fFxToler
            If Not bDone Then
                bDone = True
                For I = 0 To nNumVars - 1
                    If Math.Abs(fS(I)) > fToler(I) Then bDone = False
                Next
            End If

            fFx = fFxNew
            MatrixLibVb.DuplicateVector(fGradNew, fGrad)
        Loop

        CalcOptim = fFx
    End Function

    ' Gradient by central differences, with a step small against |fX(i)|.
    Private Sub CalcGrad(ByVal nNumVars As Integer, ByRef fX() As Double, ByRef fParam() As Double, _
                         ByRef fGrad() As Double, ByVal MyFx As MyFxDelegate)
        Dim I As Integer
        Dim fXi As Double, fH As Double, fFp As Double, fFm As Double

        For I = 0 To nNumVars - 1
            fXi = fX(I)
            fH = 0.000001 * (1 + Math.Abs(fXi))
            fX(I) = fXi + fH
            fFp = MyFx(nNumVars, fX, fParam)
            fX(I) = fXi - fH
            fFm = MyFx(nNumVars, fX, fParam)
            fX(I) = fXi
            fGrad(I) = (fFp - fFm) / (2 * fH)
        Next
    End Sub

    ' Returns the step along fDir that minimises MyFx: the minimum is bracketed between fA and fC,
    ' then the bracket is narrowed by golden section. A step of 0 means no descent was found.
    Private Function LineSearch(ByVal nNumVars As Integer, ByRef fX() As Double, ByRef fParam() As Double, _
                                ByRef fDir() As Double, ByVal fFx As Double, ByVal MyFx As MyFxDelegate) As Double
        Const GOLD As Double = 0.381966011250105
        Dim fA As Double, fB As Double, fC As Double
        Dim fFb As Double, fFc As Double, fU As Double, fFu As Double

        fA = 0
        fB = 1
        fFb = FxAlong(nNumVars, fX, fParam, fDir, fB, MyFx)
        If fFb >= fFx Then
            ' Shrink until the step goes downhill.
            Do
                fC = fB
                fB = fB / 2
                If fB < 0.000000000001 Then Return 0
                fFb = FxAlong(nNumVars, fX, fParam, fDir, fB, MyFx)
            Loop While fFb >= fFx
        Else
            ' Grow while the function keeps falling.
            fC = 2 * fB
            fFc = FxAlong(nNumVars, fX, fParam, fDir, fC, MyFx)
            Do While fFc < fFb
                fA = fB
                fB = fC
                fFb = fFc
                fC = 2 * fC
                fFc = FxAlong(nNumVars, fX, fParam, fDir, fC, MyFx)
            Loop
        End If

        ' Golden section: fB is the lowest point found so far, inside (fA, fC).
        Do While fC - fA > 0.00000001 * fC
            If fC - fB > fB - fA Then
                fU = fB + GOLD * (fC - fB)
            Else
                fU = fB - GOLD * (fB - fA)
            End If
            fFu = FxAlong(nNumVars, fX, fParam, fDir, fU, MyFx)
            If fFu < fFb Then
                If fU > fB Then fA = fB Else fC = fB
                fB = fU
                fFb = fFu
            Else
                If fU > fB Then fC = fU Else fA = fU
            End If
        Loop
        LineSearch = fB
    End Function

    ' MyFx at fX + fLambda * fDir.
    Private Function FxAlong(ByVal nNumVars As Integer, ByRef fX() As Double, ByRef fParam() As Double, _
                             ByRef fDir() As Double, ByVal fLambda As Double, ByVal MyFx As MyFxDelegate) As Double
        Dim fXt() As Double

        MatrixLibVb.VectAddScaledVect(fX, fLambda, fDir, fXt)
        FxAlong = MyFx(nNumVars, fXt, fParam)
    End Function

End Class
