Public Class Class_Allgemein

    ''' <summary>
    ''' How often xsuche occurs in xtext, e.g. "\\server\share" holds "\" three times.
    ''' </summary>
    Public Function instr_count(ByVal xtext As String, ByVal xsuche As String) As Integer
        instr_count = 0
        If Len(xsuche) = 0 Then
            Exit Function
        End If
        Dim xpos As Integer = InStr(xtext, xsuche)
        Do While xpos > 0
            instr_count = instr_count + 1
            xpos = InStr(xpos + Len(xsuche), xtext, xsuche)
        Loop
    End Function

End Class
