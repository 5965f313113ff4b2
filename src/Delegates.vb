''' <summary>
''' Signatures for the objective functions handed to the optimizer and for the functions that
''' describe them as text.
''' </summary>
Public Delegate Function MyFxDelegate(ByVal nNumVars As Integer, ByRef fX() As Double, ByRef fParam() As Double) As Double

Public Delegate Function SayFxDelegate() As String
