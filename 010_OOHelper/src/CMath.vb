''' <summary>
''' Picks the smaller or larger of two late-bound values compared with &gt;.
''' </summary>
Friend Class CMath
    Shared Function Minimum(ByVal n1, ByVal n2)
        Return If(n1 > n2, n2, n1)
    End Function
    Shared Function Maximum(ByVal n1, ByVal n2)
        Return If(n1 > n2, n1, n2)
    End Function
End Class
