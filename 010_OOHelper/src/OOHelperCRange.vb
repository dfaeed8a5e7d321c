''' <summary>
''' CRange holds an inclusive integer span where a negative last means open-ended. CRangesCollection
''' parses text such as "1-3,5,last" into such spans and tests numbers against them. "last" becomes
''' -1 and "last-2" becomes -3, which IntersectionWith counts back from the other range's end.
''' </summary>
Public Class CRange
    ''' <summary>
    ''' Equals 32767; IntersectionWith uses it in place of an open end of r2.
    ''' </summary>
    Public Const MAXVALUE As Integer = Int16.MaxValue
    Public Const nLAST As Integer = -1
    Public Const sLAST As String = "last"
    Public Const sALL As String = "all"
    Public m_nFirst, m_nLast As Integer

    Public Sub New()

    End Sub
    Public Sub New(ByVal first As Integer, ByVal last As Integer)
        Me.m_nFirst = first
        Me.m_nLast = last
    End Sub

    ''' <summary>
    ''' Any negative last counts as open: (3, -1) contains 10 but not 2.
    ''' </summary>
    Function IsItemInRange(ByVal nItemNum As Integer) As Boolean
        If Me.m_nLast < 0 Then Return nItemNum >= Me.m_nFirst 'infinite range

        Return (nItemNum >= Me.m_nFirst) And (nItemNum <= Me.m_nLast)
    End Function
    Public Function IntersectionWith(ByVal r2 As CRange) As CRange
        Dim rIntersection As New CRange
        rIntersection.m_nFirst = CMath.Maximum(r2.m_nFirst, Me.m_nFirst)
        ' An open end of r2 has no bound, so it stands as MAXVALUE.
        Dim nLast2 As Integer = r2.m_nLast : If nLast2 < 0 Then nLast2 = CRange.MAXVALUE
        ' A negative own end counts back from nLast2: -1 gives nLast2 and -3 gives nLast2 - 2, so
        ' (5, -3) with (0, 9) gives last 7 and the intersection (5, 7).
        Dim nLast1 As Integer = Me.m_nLast : If nLast1 < 0 Then nLast1 = (nLast2 - (-1 - nLast1))
        rIntersection.m_nLast = CMath.Minimum(nLast2, nLast1)
        ' Disjoint ranges give Nothing, so callers must check before use.
        If rIntersection.m_nFirst > rIntersection.m_nLast Then Return Nothing 'the intersection of ranges is empty
        Return rIntersection
    End Function
    Public Function Length() As Integer
        ' (2, 5) gives 4; for an open range the negative last is used as it is, so (0, -1) gives
        ' 0.
        Return Me.m_nLast - Me.m_nFirst + 1
    End Function
End Class

Public Class CRangesCollection
    Protected m_RangesList As List(Of CRange)

    Sub New()
        Me.m_RangesList = New List(Of CRange)
    End Sub
    Function GetItemsQuantity() As Integer
        Return Me.m_RangesList.Count
    End Function
    Function GeItem(ByVal i As Integer) As CRange
        If i < 0 Or i >= Me.GetItemsQuantity Then Throw New ApplicationException
        Return Me.m_RangesList(i)
    End Function
    Sub Clear()
        Me.m_RangesList.Clear()
    End Sub
#Region "Add ranges"
    Sub Add(ByVal nFirst As Integer, ByVal nLast As Integer)
        Dim range As New CRange(nFirst, nLast)
        Me.m_RangesList.Add(range)
    End Sub
    ''' <summary>
    ''' Returns 0 when ch is absent; the caller reads 0 as "take the rest" unless ch is the first
    ''' character.
    ''' </summary>
    Function GetSeparatorPosition(ByRef s As String, ByVal ch As Char) As Integer
        Dim sep As Integer = s.IndexOf(ch)
        If sep < 0 Then Return 0
        Return sep
    End Function
    ''' <summary>
    ''' Brackets and parentheses are trimmed from both ends, so "[3]" reads as 3; "last" maps to -1,
    ''' and an inner "-" yields left minus right, so "last-2" gives -1 - 2 = -3.
    ''' </summary>
    Function Str2Int(ByVal s As String) As Integer
        Dim aTrimCharacters As Char() = {"[", "]", "(", ")"}
        s = s.Trim(aTrimCharacters)
        Dim sepPos As Integer
        sepPos = s.IndexOf("-")
        If sepPos < 0 Then
            If CRange.sLAST = s Then
                Return CRange.nLAST
            End If
            Return Convert.ToInt32(s)
        End If

        Dim sS As String = s.Substring(0, sepPos)
        Dim sE As String = s.Substring(sepPos + 1, s.Length - sepPos - 1)
        Return Str2Int(sS) - Str2Int(sE)
    End Function


    Sub Add(ByVal sRange As String)
        Dim nPos As Integer = 0
        ' Each pass takes the text up to the next comma, or the rest when none is left: "1-3;5"
        ' adds (1, 3) then (5, 5). An item is split at its first "-", so "2-last-1" adds (2, -2).
        sRange = sRange.Replace(";", ",")
        Dim nRangeLen As Integer
        While nPos < sRange.Length()
            Dim sRangeItem As String = sRange.Substring(nPos)
            nRangeLen = Me.GetSeparatorPosition(sRangeItem, ",")
            If (nRangeLen = 0) And Not sRangeItem.StartsWith(",") Then nRangeLen = sRangeItem.Length()
            ' Lowercasing lets "ALL" and "LAST" match as well.
            sRangeItem = sRangeItem.Substring(0, nRangeLen).ToLower()
            If sRangeItem = CRange.sALL Then
                Me.Add(0, CRange.nLAST)
            ElseIf nRangeLen > 0 Then ' an empty item (",," or a leading ",") adds nothing
                Dim nSepPos As Integer
                nSepPos = sRangeItem.IndexOf("-")
                If nSepPos < 0 Then
                    Dim n As Integer = Str2Int(sRangeItem)
                    Me.Add(n, n)
                Else
                    Dim sS As String = sRangeItem.Substring(0, nSepPos)
                    Dim sE As String = sRangeItem.Substring(nSepPos + 1, sRangeItem.Length - nSepPos - 1)
                    Dim nS, nE As Integer
                    nS = Me.Str2Int(sS)
                    nE = Me.Str2Int(sE)
                    Me.Add(nS, nE)
                End If
            End If
            ' Skips past the item and its comma; an empty item moves on by one.
            nPos += (nRangeLen + 1)
        End While
    End Sub
#End Region
    Function IsItemInCollection(ByVal nItemNum As Integer) As Boolean
        ' True as soon as any range holds the number; an empty collection gives False.
        For Each rArea As CRange In Me.m_RangesList
            If rArea.IsItemInRange(nItemNum) Then Return True
        Next
        Return False
    End Function

End Class
