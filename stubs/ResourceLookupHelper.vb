' Stand-in for the program's hidden string table, which is not in the project. It decodes
' nothing and holds no text: every id gives a placeholder that names it.
Namespace BoxingHelper
    Public NotInheritable Class ResourceLookupHelper
        Public Shared Function GetString(ByVal id As Integer) As String
            Return "{" & id & "}"
        End Function
    End Class
End Namespace
