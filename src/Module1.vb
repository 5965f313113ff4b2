''' <summary>
''' Console driver that minimizes a fixed two-variable function with COptimBFGS1. Main sets the
''' starting point, per-variable tolerances and cycle limit, and optionally lets the user replace
''' them through the prompt helpers. It then passes the arrays and the Fx3 delegate to CalcOptim and
''' prints the point, value, cycle count and any note. Each FxN is paired with a SayFxN that returns
''' its formula as text, where the displayed indices start at 1 and the code's indices start at 0.
''' </summary>
Module Module1

    Sub Main()
        Dim i As Integer, nNumVars As Integer = 2
        Dim fVars() As Double, fTol() As Double
        Dim fResult As Double, fParam() As Double
        Dim fTolFx As Double, fTolGrad As Double
        Dim nMaxCycles As Integer, nCycles As Integer
        Dim fxFx As MyFxDelegate
        Dim SayFx As SayFxDelegate, sMsg As String
        Dim sYorN As String, bUseDefault As Boolean

        ' ReDim with upper bound nNumVars - 1 gives nNumVars elements, so with 2 the arrays hold
        ' indices 0 and 1, matching the X(0) and X(1) that Fx3 reads.
        ReDim fVars(nNumVars - 1)
        fVars(0) = 0.5 : fVars(1) = 0.5

        ' Fx3 never reads fParam; it is filled only so that a sized array can be passed through
        ' the delegate.
        ReDim fParam(nNumVars - 1)
        fParam(0) = 0.0 : fParam(1) = 0.0

        ReDim fTol(nNumVars - 1)
        fTol(0) = 0.00001 : fTol(1) = 0.00001

        nCycles = 0
        nMaxCycles = 100
        fTolFx = 0.0000001
        ' fTolGrad is not offered for editing below, so both input paths pass 1E-07.
        fTolGrad = 0.0000001

        sMsg = "" '<-- initialize to nul string - no error messages

        'Set the function address and the message function address
        fxFx = AddressOf Fx3

        ' SayFx must be switched together with fxFx, otherwise the printed formula no longer
        ' describes the function being minimized.
        SayFx = AddressOf SayFx3

        Dim OptimClass As New COptimBFGS1

        Console.WriteLine("Broyden-Fletcher-Goldfarb-Shanno Method (BFGS) Optimization")
        Console.WriteLine("Finding the minimum of function:")
        Console.WriteLine(SayFx())

        Console.Write("Use default input values? (Y/N) ")
        sYorN = Console.ReadLine()

        ' Only an exact y or Y counts; any other reply, including one with surrounding spaces,
        ' leads to the prompts.
        bUseDefault = (sYorN.ToUpper = "Y")

        If bUseDefault = True Then
            For i = 0 To nNumVars - 1
                Console.WriteLine("X({0}) = {1}", i + 1, fVars(i))
                Console.WriteLine("Tolerance({0}) = {1}", i + 1, fTol(i))
            Next i
            Console.WriteLine("Function tolerance = {0}", fTolFx)
            Console.WriteLine("Maxumum cycles = {0}", nMaxCycles)
        Else
            For i = 0 To nNumVars - 1
                fVars(i) = GetIndexedDblInput("X", i + 1, fVars(i))
                fTol(i) = GetIndexedDblInput("Tolerance", i + 1, fTol(i))
            Next i
            fTolFx = GetDblInput("Function tolerance", fTolFx)
            ' CInt rounds ties to the nearest even number, so entering 100.5 gives 100 cycles and
            ' 101.5 gives 102.
            nMaxCycles = CInt(GetDblInput("Maxumum cycles", nMaxCycles))
        End If

        Console.WriteLine("******** FINAL RESULTS *************")

        ' fVars, nCycles and sMsg are printed after this call, so the output relies on CalcOptim
        ' writing the optimum point, cycle count and any note back into them; the return value is
        ' shown as the function value.
        fResult = OptimClass.CalcOptim(nNumVars, fVars, fParam, _
                                      fTol, fTolFx, fTolGrad, _
                                      nMaxCycles, nCycles, sMsg, _
                                      fxFx)
        If sMsg.Length > 0 Then Console.WriteLine("** NOTE: {0} ***", sMsg)

        'Display the results
        Console.WriteLine("Optimum at")
        For i = 0 To nNumVars - 1
            Console.WriteLine("X({0}) = {1}", i + 1, fVars(i))
        Next i
        Console.WriteLine("Function value = {0}", fResult)
        Console.WriteLine("Number of iterations = {0}", nCycles)
        Console.WriteLine()

        Console.Write("Press Enter to end the program ...")
        Console.ReadLine()

    End Sub

    ''' <summary>
    ''' Empty or whitespace-only input keeps fDefInput. Any other text goes to Double.Parse, which
    ''' uses the current culture and throws on text that is not a number.
    ''' </summary>
    Public Function GetDblInput(ByVal sPrompt As String, _
                            ByVal fDefInput As Double) As Double
        Dim strInput As String
        Console.Write("{0}? ({1}): ", sPrompt, fDefInput)
        strInput = Console.ReadLine()
        If strInput.Trim.Length > 0 Then
            GetDblInput = Double.Parse(strInput)
        Else
            GetDblInput = fDefInput
        End If
    End Function

    Public Function GetIntInput(ByVal sPrompt As String, _
                            ByVal nDefInput As Integer) As Integer
        Dim strInput As String
        Console.Write("{0}? ({1}): ", sPrompt, nDefInput)
        strInput = Console.ReadLine()
        If strInput.Trim.Length > 0 Then
            ' Parsing as Double first accepts input such as 7.6, which CInt then rounds to 8.
            GetIntInput = CInt(Double.Parse(strInput))
        Else
            GetIntInput = nDefInput
        End If
    End Function


    ''' <summary>
    ''' Works like GetDblInput, but the prompt shows a 1-based index, for example X(1)? (0.5): .
    ''' </summary>
    Public Function GetIndexedDblInput(ByVal sPrompt As String, _
                            ByVal nIndex As Integer, _
                            ByVal fDefInput As Double) As Double
        Dim strInput As String
        Console.Write("{0}({1})? ({2}): ", sPrompt, nIndex, fDefInput)
        strInput = Console.ReadLine()
        If strInput.Trim.Length > 0 Then
            GetIndexedDblInput = Double.Parse(strInput)
        Else
            GetIndexedDblInput = fDefInput
        End If
    End Function

    Public Function GetIndexedIntInput(ByVal sPrompt As String, _
                            ByVal nIndex As Integer, _
                            ByVal nDefInput As Integer) As Integer
        Dim strInput As String
        Console.Write("{0}({1})? ({2}): ", sPrompt, nIndex, nDefInput)
        strInput = Console.ReadLine()
        If strInput.Trim.Length > 0 Then
            GetIndexedIntInput = CInt(Double.Parse(strInput))
        Else
            GetIndexedIntInput = nDefInput
        End If
    End Function

    Public Function SayFx1() As String
        Return "F(X) = 10 + (X(1) - 2) ^ 2 + (X(2) + 5) ^ 2"
    End Function

    ''' <summary>
    ''' N and fParam are unused; they are present only so the function fits MyFxDelegate. The
    ''' minimum is 10 at X = (2, -5).
    ''' </summary>
    Public Function Fx1(ByVal N As Integer, ByRef X() As Double, ByRef fParam() As Double) As Double
        Return 10 + (X(0) - 2) ^ 2 + (X(1) + 5) ^ 2
    End Function

    'Test the Rosenbrock's test function.
    Public Function SayFx2() As String
        Return "F(X) = 100 * (X(1) - X(2) ^ 2) ^ 2 + (X(2) - 1) ^ 2"
    End Function

    ''' <summary>
    ''' The minimum is 0 at X = (1, 1), where both squared terms vanish.
    ''' </summary>
    Public Function Fx2(ByVal N As Integer, ByRef X() As Double, ByRef fParam() As Double) As Double
        Return 100 * (X(0) - X(1) ^ 2) ^ 2 + (X(1) - 1) ^ 2
    End Function


    Public Function SayFx3() As String
        Return "F(X) = X(1) - X(2) + 2 * X(1) ^ 2 + 2 * X(1) * X(2) + X(2) ^ 2"
    End Function

    ''' <summary>
    ''' Setting both partial derivatives, 1 + 4X(0) + 2X(1) and -1 + 2X(0) + 2X(1), to zero gives
    ''' the minimum -1.25 at (-1, 1.5). The default start (0.5, 0.5) gives 1.25.
    ''' </summary>
    Public Function Fx3(ByVal N As Integer, ByRef X() As Double, ByRef fParam() As Double) As Double
        Return X(0) - X(1) + 2 * X(0) ^ 2 + 2 * X(0) * X(1) + X(1) ^ 2
    End Function

End Module
