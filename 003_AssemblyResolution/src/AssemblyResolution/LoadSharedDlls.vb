Namespace FENROTOR_Batch_Publish_0

    ''' <summary>
    ''' Folders that AssemblyLoader.ResolveAssembly searches last, in list order. Empty until a
    ''' caller adds to it.
    ''' </summary>
    Public Class LoadSharedDlls
        Public Shared ReadOnly ExtraFolders As New List(Of String)
    End Class

End Namespace
