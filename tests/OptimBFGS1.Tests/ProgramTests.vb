' MatrixLibVb keeps its error log in shared state and Main uses the console, so no test runs in
' parallel with another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProgramTests

    Private ReadOnly OptimClass As New COptimBFGS1

    ' Runs Module1.Main with the typed lines and returns all that it printed.
    Private Shared Function RunMain(ByVal sInput As String) As String
        Dim oldIn As TextReader = Console.In, oldOut As TextWriter = Console.Out
        Dim sOut As New StringWriter()
        Console.SetIn(New StringReader(sInput))
        Console.SetOut(sOut)
        Try
            Module1.Main()
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
        End Try
        Return sOut.ToString()
    End Function

    ' The number printed after "sLabel = " in the final results.
    Private Shared Function Result(ByVal sOut As String, ByVal sLabel As String) As Double
        Dim sFinal As String = sOut.Substring(sOut.IndexOf("Optimum at"))
        Return Double.Parse(Regex.Match(sFinal, Regex.Escape(sLabel) & " = (\S+)").Groups(1).Value)
    End Function

    <Fact>
    Public Sub DefaultInputsFindTheMinimumOfFx3()
        Dim sOut As String = RunMain("Y" & vbLf & vbLf)
        Assert.Contains("X(1) = 0.5", sOut)
        Assert.Contains("Maxumum cycles = 100", sOut)
        Assert.DoesNotContain("NOTE", sOut)
        Assert.Equal(-1, Result(sOut, "X(1)"), 0.001)
        Assert.Equal(1.5, Result(sOut, "X(2)"), 0.001)
        Assert.Equal(-1.25, Result(sOut, "Function value"), 0.000001)
        Assert.True(Result(sOut, "Number of iterations") >= 1)
    End Sub

    <Fact>
    Public Sub TypedInputsTakeEffectAndBlanksKeepDefaults()
        ' Start (-3, 4), tolerances blank and whitespace, function tolerance 10, cycles blank:
        ' the function falls by less than 10 in the first cycle, so the run stops there, at the
        ' line-search minimum along the steepest descent (3, -1) from the typed start.
        Dim sOut As String = RunMain("N" & vbLf & "-3" & vbLf & vbLf & "4" & vbLf & "  " & vbLf & "10" & vbLf & vbLf & vbLf)
        Assert.Contains("X(1)? (0.5): ", sOut)
        Assert.Contains("Tolerance(2)? (1E-05): ", sOut)
        Assert.Contains("Function tolerance? (1E-07): ", sOut)
        Assert.Contains("Maxumum cycles? (100): ", sOut)
        Assert.DoesNotContain("NOTE", sOut)
        Assert.Equal(1, Result(sOut, "Number of iterations"))
        Assert.Equal(9, Result(sOut, "X(1)") + 3 * Result(sOut, "X(2)"), 0.000001)
        Assert.Equal(-24 / 13, Result(sOut, "X(1)"), 0.0001)
    End Sub

    <Fact>
    Public Sub CycleLimitPrintsTheNote()
        Dim sOut As String = RunMain("N" & vbLf & vbLf & vbLf & vbLf & vbLf & vbLf & "1" & vbLf & vbLf)
        Assert.Contains("** NOTE: Reached the maximum number of cycles ***", sOut)
        Assert.Equal(1, Result(sOut, "Number of iterations"))
    End Sub

    <Fact>
    Public Sub CalcOptimMinimisesRosenbrockAndACallersFunction()
        Dim fX() As Double = {-1.2, 1}, fParam() As Double = {0, 0}, fTol() As Double = {0.0000001, 0.0000001}
        Dim nCycles As Integer, sMsg As String = ""
        Dim fResult As Double = OptimClass.CalcOptim(2, fX, fParam, fTol, 0.0000000001, 0.0000001, 1000, nCycles, sMsg, AddressOf Module1.Fx2)
        Assert.Equal(1, fX(0), 0.001)
        Assert.Equal(1, fX(1), 0.001)
        Assert.Equal(0, fResult, 0.000001)
        Assert.Equal("", sMsg)
        Assert.InRange(nCycles, 2, 1000)

        ' A 3-variable function whose minimum 7 lies at (P(0), P(1) - P(0), P(2)).
        Dim fX3() As Double = {0, 0, 0}, fParam3() As Double = {1, -2, 3}, fTol3() As Double = {0.00001, 0.00001, 0.00001}
        fResult = OptimClass.CalcOptim(3, fX3, fParam3, fTol3, 0.0000001, 0.0000001, 100, nCycles, sMsg, AddressOf Fx3Vars)
        Assert.Equal(1, fX3(0), 0.001)
        Assert.Equal(-3, fX3(1), 0.001)
        Assert.Equal(3, fX3(2), 0.001)
        Assert.Equal(7, fResult, 0.000001)
    End Sub

    Private Shared Function Fx3Vars(ByVal N As Integer, ByRef X() As Double, ByRef fParam() As Double) As Double
        Return 7 + (X(0) - fParam(0)) ^ 2 + (X(0) + X(1) - fParam(1)) ^ 2 + 3 * (X(2) - fParam(2)) ^ 2
    End Function

    <Fact>
    Public Sub CalcOptimStoppingRules()
        Dim fTol() As Double = {0.00001, 0.00001}, fParam() As Double = {0, 0}
        Dim nCycles As Integer, sMsg As String

        ' A start already at the minimum takes no cycle and sets no note.
        Dim fX() As Double = {2, -5}
        sMsg = ""
        Assert.Equal(10, OptimClass.CalcOptim(2, fX, fParam, fTol, 0.0000001, 0.0000001, 100, nCycles, sMsg, AddressOf Module1.Fx1), 0.000001)
        Assert.Equal(0, nCycles)
        Assert.Equal("", sMsg)
        Assert.Equal(New Double() {2, -5}, fX)

        ' Running out of cycles stops at the limit with the note.
        fX = New Double() {-1.2, 1}
        OptimClass.CalcOptim(2, fX, fParam, fTol, 0.0000001, 0.0000001, 3, nCycles, sMsg, AddressOf Module1.Fx2)
        Assert.Equal(3, nCycles)
        Assert.Equal("Reached the maximum number of cycles", sMsg)

        ' Steps within the tolerances stop the run, with no note.
        fX = New Double() {-1.2, 1}
        sMsg = ""
        Dim fWideTol() As Double = {10, 10}
        OptimClass.CalcOptim(2, fX, fParam, fWideTol, 0.0000001, 0.0000001, 100, nCycles, sMsg, AddressOf Module1.Fx2)
        Assert.Equal(1, nCycles)
        Assert.Equal("", sMsg)

        ' From elsewhere, Fx1's minimum (2, -5) and 10.
        fX = New Double() {0.5, 0.5}
        Assert.Equal(10, OptimClass.CalcOptim(2, fX, fParam, fTol, 0.0000001, 0.0000001, 100, nCycles, sMsg, AddressOf Module1.Fx1), 0.000001)
        Assert.Equal(2, fX(0), 0.001)
        Assert.Equal(-5, fX(1), 0.001)
    End Sub

End Class
