''' <summary>
''' Replaces six codes, each an acute accent followed by two characters, with the German umlauts;
''' all other RTF markup stays unchanged.
''' </summary>
Public Class Class_h_rtf


    Public Shared Function rtf_to_text(ByVal xtext As String) As String

        xtext = Replace(xtext, "´e4", "ä")
        xtext = Replace(xtext, "´f6", "ö")
        xtext = Replace(xtext, "´fc", "ü")
        xtext = Replace(xtext, "´d6", "Ö")
        xtext = Replace(xtext, "´c4", "Ä")
        xtext = Replace(xtext, "´dc", "Ü")
        Return xtext

    End Function

End Class
