Friend Class CMath
    ''' <summary>
    ''' Late-bound compare of any two comparable values. On a tie the first argument is returned.
    ''' </summary>
    Public Shared Function Minimum(ByVal n1 As Object, ByVal n2 As Object) As Object
        ' Вычисляем минимальное из чисел
        If n1 > n2 Then
            Minimum = n2
        Else
            Minimum = n1
        End If
    End Function    'Minimum

    Public Shared Function Maximum(ByVal n1 As Object, ByVal n2 As Object) As Object
        ' Вычисляем максимальное из чисел
        If n1 > n2 Then
            Maximum = n1
        Else
            Maximum = n2
        End If
    End Function    'Maximum
End Class
