Imports System
Imports System.Collections.Generic
Friend Class CWordRangesCollection
    Protected m_RangesList As New Collections.Generic.List(Of CWordRange)


    Public Sub New()
        MyBase.New()
    End Sub


    Public Function GetItemsQuantity() As Integer
        Return m_RangesList.Count
    End Function


    Public Function GeItem(ByVal i As Integer) As CWordRange
        ' Out-of-range indexes throw rather than returning Nothing.
        If i < 0 Or i >= GetItemsQuantity() Then
            Throw New ApplicationException
        End If
        Return m_RangesList(i)
    End Function


    Public Sub Clear()
        m_RangesList.Clear()
    End Sub


    Public Sub Add(ByVal sFirst As String, ByVal sLast As String)
        m_RangesList.Add(New CWordRange(sFirst, sLast))
    End Sub


    ''' <summary>
    ''' Returns 0 when ch is absent, the same value as for a separator at the start; Add tells the
    ''' two apart by the first character.
    ''' </summary>
    Public Function GetSeparatorPosition(ByRef s As String, ByVal ch As Char) As Integer
        Dim pos As Integer = s.IndexOf(ch)
        If pos < 0 Then
            Return (0)
        Else
            Return (pos)
        End If
    End Function


    ''' <summary>
    ''' Semicolons count as commas, so "1-5;8" adds 1-5 and 8-8. "all" in any case adds 0 to -1,
    ''' an open upper end.
    ''' </summary>
    Public Sub Add(ByVal sRange As String)
        Dim sSection As String
        Dim startPos As Integer = 0
        sRange = sRange.Replace(";", ",")
        While startPos < sRange.Length
            sSection = sRange.Substring(startPos)
            Dim sectionLength As Integer = GetSeparatorPosition(sSection, ","c)
            ' With no separator found, the section runs to the end of the string; a separator at
            ' the start leaves an empty section, which adds nothing.
            If sectionLength = 0 And Not sSection.StartsWith(",") Then
                sectionLength = sSection.Length
            End If
            sSection = sSection.Substring(0, sectionLength).ToLower()
            If sSection = "all" Then
                Add("0", "-1")
            ElseIf sectionLength > 0 Then
                Dim dash As Integer = sSection.IndexOf("-")
                If dash < 0 Then
                    Add(sSection, sSection)
                Else
                    Dim sFirst As String = sSection.Substring(0, dash)
                    Dim sLast As String = sSection.Substring(dash + 1, sSection.Length - dash - 1)
                    Add(sFirst, sLast)
                End If
            End If
            ' The extra 1 steps past the comma.
            startPos += sectionLength + 1
        End While
    End Sub

End Class
