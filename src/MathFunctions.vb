Public Module MathFunctions

#Region "NUMBERS AND PARITY FUNCTIONS"
    '-number bigger than zero
    Public Function PositiveNumber(ByVal x As Double) As Boolean
        ' Zero and NaN return the default False.
        If x > 0 Then PositiveNumber = True
    End Function
    '-check if integer is odd
    Public Function IntegerIsOdd(ByVal x As Integer) As Boolean
        ' For -3: -1.5 differs from Int(-1.5) = -2, so the number is odd.
        If x / 2 <> Int(x / 2) Then IntegerIsOdd = True
    End Function
    '-check if integer is even
    Public Function IntegerIsEven(ByVal x As Integer) As Boolean
        If x / 2 = Int(x / 2) Then IntegerIsEven = True
    End Function
    '-smaller of two numbers
    Public Function Minimum(ByVal x As Double, ByVal y As Double) As Double
        If x < y Then Minimum = x Else Minimum = y
    End Function
    '-larger of two numbers
    Public Function Maximum(ByVal x As Double, ByVal y As Double) As Double
        If x > y Then Maximum = x Else Maximum = y
    End Function

#End Region

End Module
