' Stands in for the run-time's Rename (Microsoft.VisualBasic.FileSystem.Rename) in clsImage's own
' calls: under Mono that Rename throws "File already exists" when the new name equals the old one,
' where Windows' does nothing. An unchanged name is left alone; every other call goes to the run-time.
Module modRename

    Public Sub Rename(ByVal OldPath As String, ByVal NewPath As String)

        If OldPath <> NewPath Then Microsoft.VisualBasic.FileSystem.Rename(OldPath, NewPath)

    End Sub

End Module
