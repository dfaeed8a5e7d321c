''' <summary>
''' Turns page-range text such as "1-3;5,all" into a list of first/last string pairs. Add(String)
''' changes semicolons to commas and then walks the comma-separated parts. "all" in any letter case
''' becomes ("0","-1"), a part without a dash gives its text twice, and a dash splits the part at
''' its first dash. Values stay as text and are never checked as numbers. GeItem gives index-checked
''' access.
''' </summary>
Class CWordRange
    Public sFirst, sLast As String
End Class
Class CWordRangesCollection
    Protected m_RangesList As New Generic.List(Of CWordRange)

    Public Function GetItemsQuantity() As Integer
        Return m_RangesList.Count
    End Function

    Public Function GeItem(ByVal i As Integer) As CWordRange

        ' Throws for any index outside 0 to count minus 1.
        If i < 0 Or i >= GetItemsQuantity() Then
            Throw New ApplicationException()
        End If

        Return m_RangesList(i)
    End Function

    Public Sub Clear()
        m_RangesList.Clear()
    End Sub

    Public Sub Add(ByVal sFirst As String, ByVal sLast As String)
        Dim Range As New CWordRange
        Range.sFirst = sFirst
        Range.sLast = sLast
        m_RangesList.Add(Range)
    End Sub

    ''' <summary>
    ''' Returns 0 both when ch is missing and when it is the first character. Add tells the two
    ''' apart by the first character: missing means the rest of the text, first an empty part.
    ''' </summary>
    Public Function GetSeparatorPosition(ByRef s As String, ByVal ch As Char) As Integer
        Dim i As Integer = s.IndexOf(ch)
        If i < 0 Then
            Return 0
        Else
            Return i
        End If
    End Function

    Public Sub Add(ByVal sRange As String)
        Dim Ofset As Integer = 0
        Dim Pos As Integer
        Dim sSinglePageInsert As String

        sRange = sRange.Replace(";", ",")

        Do While Ofset < sRange.Length

            sSinglePageInsert = sRange.Substring(Ofset)
            Pos = GetSeparatorPosition(sSinglePageInsert, ","c)
            ' Here 0 means there is no comma, so the part runs to the end of the remaining text.
            If Pos = 0 And Not sSinglePageInsert.StartsWith(",") Then Pos = sSinglePageInsert.Length

            sSinglePageInsert = sSinglePageInsert.Substring(0, Pos)
            sSinglePageInsert = sSinglePageInsert.ToLower
            If sSinglePageInsert = "all" Then
                Add("0", "-1")
            ElseIf Pos > 0 Then ' an empty part adds nothing

                Dim nDashPos As Integer = sSinglePageInsert.IndexOf("-")
                If nDashPos < 0 Then
                    Add(sSinglePageInsert, sSinglePageInsert)
                Else
                    Dim sFirst, sLast As String
                    sFirst = sSinglePageInsert.Substring(0, nDashPos)
                    ' A missing side stays an empty string, so "5-" gives ("5","").
                    sLast = sSinglePageInsert.Substring(nDashPos + 1, sSinglePageInsert.Length - nDashPos - 1)
                    Add(sFirst, sLast)
                End If
            End If

            ' Steps past the part and its comma. For example, "1-3,5" gives ("1","3") with Ofset
            ' 4, then ("5","5") with Ofset 6, which ends the loop.
            Ofset = Ofset + Pos + 1
        Loop

    End Sub

End Class
