' Stores an inclusive range of whole numbers held as strings, intersects two such ranges and
' measures a range's length.
Imports System

Friend Class CWordRange
    Public Const MAXVALUE As Integer = 999999

    Public m_sFirst As String = Nothing
    Public m_sLast As String = Nothing
    Public Sub New()

    End Sub

    Public Sub New(ByVal first As String, ByVal last As String)
        m_sFirst = first
        m_sLast = last

    End Sub


    Public Function IntersectionWith(ByVal r2 As CWordRange) As CWordRange
        Dim r As New CWordRange
        r.m_sFirst = CStr(CMath.Maximum(Convert.ToInt32(r2.m_sFirst), Convert.ToInt32(m_sFirst)))


        Dim nLast2 As Integer = Convert.ToInt32(r2.m_sLast)
        ' A negative last bound counts as unbounded (MAXVALUE), so intersecting 5..-1 with 3..10
        ' gives 5..10.
        If nLast2 < 0 Then nLast2 = MAXVALUE
        Dim nLast1 As Integer = Convert.ToInt32(m_sLast)
        If nLast1 < 0 Then nLast1 = MAXVALUE
        r.m_sLast = CStr(CMath.Minimum(nLast2, nLast1))

        ' Ranges with no overlap, such as 1..3 and 5..8, give Nothing.
        If Convert.ToInt32(r.m_sFirst) > Convert.ToInt32(r.m_sLast) Then
            Return (Nothing)
        End If
        Return (r)
    End Function


    Public Function Length() As Integer
        ' Both ends count, so 3..5 gives 3.
        Return Convert.ToInt32(m_sLast) - Convert.ToInt32(m_sFirst) + 1
    End Function

End Class
