''' <summary>
''' Reads "-name value" pairs; args(0) is the program. A value may itself start with "-", and names
''' are matched without regard to case.
''' </summary>
Public Class CCmdLineParser
    Private m_aArgs As String()
    Private m_Features As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub New(ByVal args As String())
        Me.m_aArgs = args
        Dim i As Integer = 1
        While i < args.Length
            If args(i).StartsWith("-") Then
                Me.m_Features(args(i)) = If(i + 1 < args.Length, args(i + 1), "")
                i += 2
            Else
                i += 1
            End If
        End While
    End Sub

    Public Function GetFeatureValue(ByVal sName As String, ByVal sDefault As String) As String
        Dim sValue As String = Nothing
        If Me.m_Features.TryGetValue(sName, sValue) Then Return sValue
        Return sDefault
    End Function

    Public Function GetIntegerFeatureValue(ByVal sName As String, ByVal nDefault As Integer) As Integer
        Dim nValue As Integer
        If Integer.TryParse(Me.GetFeatureValue(sName, ""), nValue) Then Return nValue
        Return nDefault
    End Function

    ''' <summary>
    ''' "1" or "true" is True, "0" or "false" is False; anything else gives the default.
    ''' </summary>
    Public Function GetBooleanFeatureValue(ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        Select Case Me.GetFeatureValue(sName, "").ToLower
            Case "1", "true"
                Return True
            Case "0", "false"
                Return False
        End Select
        Return bDefault
    End Function

    Public Function GetCommandLine() As String
        Return String.Join(" ", Me.m_aArgs)
    End Function

    Public Function GetFeaturesList() As String
        Dim aList As New List(Of String)
        For Each oPair As KeyValuePair(Of String, String) In Me.m_Features
            aList.Add(oPair.Key & "='" & oPair.Value & "'")
        Next
        Return String.Join("; ", aList)
    End Function
End Class
