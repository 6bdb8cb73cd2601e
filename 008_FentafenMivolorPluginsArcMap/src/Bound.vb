''' <summary>
''' Stores eight corner coordinates as public fields that start as NaN, so an unset corner can be
''' told apart from zero; SetValues overwrites all eight in one call and only then sets Initialized,
''' which nothing else in the class changes.
''' </summary>
Public Class Bound

    Public ULx As Double = Double.NaN
    Public ULy As Double = Double.NaN
    Public URx As Double = Double.NaN
    Public URy As Double = Double.NaN
    Public LRx As Double = Double.NaN
    Public LRy As Double = Double.NaN
    Public LLx As Double = Double.NaN
    Public LLy As Double = Double.NaN
    Public Initialized As Boolean = False

    Public Sub SetValues(ByVal dULx As Double, ByVal dULy As Double, ByVal dURx As Double, ByVal dURy As Double, ByVal dLRx As Double, ByVal dLRy As Double, ByVal dLLx As Double, ByVal dLLy As Double)
        ULx = dULx
        ULy = dULy
        URx = dURx
        URy = dURy
        LRx = dLRx
        LRy = dLRy
        LLx = dLLx
        LLy = dLLy
        Initialized = True
    End Sub

End Class
