' Stand-in for the code's hidden string table. The table's data is not part of these sources and
' is not to be rebuilt, so every entry reads as the empty string; the jobs that need a hidden
' string stop where it is used (see the README).

Namespace Resources

    Friend Class StringTable

        Friend Shared Function GetString(ByVal e As Integer) As String
            Return ""
        End Function

    End Class

End Namespace
