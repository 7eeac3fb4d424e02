Namespace FWintern

    ''' <summary>The data directories offered by the settings form.</summary>
    Module DataDirectory

        Public gszDirNames As New List(Of String)
        Public gszDirPaths As New List(Of String)

        Public Sub AddDir(ByVal szName As String, ByVal szPath As String)
            gszDirNames.Add(szName)
            gszDirPaths.Add(szPath)
        End Sub

    End Module

End Namespace
