''' <summary>
''' The helpers that Extent uses.
''' </summary>
Module ExtentFunctions

    Public Function Minimum(ByVal values() As Double) As Double
        Return values.Min()
    End Function

    Public Function Maximum(ByVal values() As Double) As Double
        Return values.Max()
    End Function

    ''' <summary>
    ''' True when the point lies inside the extent or on its edge.
    ''' </summary>
    Public Function IsInsideExtent(ByVal x As Double, ByVal y As Double, ByVal minx As Double, ByVal miny As Double, ByVal maxx As Double, ByVal maxy As Double) As Boolean
        Return x >= minx AndAlso x <= maxx AndAlso y >= miny AndAlso y <= maxy
    End Function

End Module
