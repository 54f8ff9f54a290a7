Public Module SimulationMath
    ''' <summary>
    ''' Rounds away from zero at the given number of decimals: RoundUp(1.231, 2) is 1.24 and
    ''' RoundUp(-1.231, 2) is -1.24.
    ''' </summary>
    Public Function RoundUp(value As Decimal, decimals As Integer) As Decimal
        Dim factor As Decimal = CDec(Math.Pow(10, decimals))
        Return Math.Sign(value) * Math.Ceiling(Math.Abs(value) * factor) / factor
    End Function
End Module
