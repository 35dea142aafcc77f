' Tests that the resolver hooked by AssemblyLoader.RegisterResolver searches the shared
' LoadSharedDlls.ExtraFolders in list order, finds a name given without a version, and lets
' unknown names fail. The folders are added before the hook and removed in Finally.
Imports AssemblyResolution
Imports FENROTOR_Batch_Publish_0

Public Class AssemblyLoaderTests

    <Fact>
    Public Sub FirstListedExtraFolderWinsAndUnknownNamesFail()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim first = Path.Combine(root, "first"), second = Path.Combine(root, "second")
        ' The same probe is saved in both folders, so only list order decides that the copy in the
        ' first folder loads.
        Dim fullName = EmittedAssembly.Save("Probe" & Guid.NewGuid().ToString("N"), first, second)
        LoadSharedDlls.ExtraFolders.Add(first)
        LoadSharedDlls.ExtraFolders.Add(second)
        Try
            AssemblyLoader.RegisterResolver()
            Dim loaded = Assembly.Load(fullName)
            Assert.Equal(first, Path.GetDirectoryName(loaded.Location))
            Dim simpleName = New AssemblyName(EmittedAssembly.Save("Simple" & Guid.NewGuid().ToString("N"), second)).Name
            Assert.Equal(second, Path.GetDirectoryName(Assembly.Load(simpleName).Location))
            Assert.Throws(Of FileNotFoundException)(Function() Assembly.Load(New AssemblyName("Missing" & Guid.NewGuid().ToString("N")) With {.Version = New Version(1, 0)}))
        Finally
            ' The list is shared and static, so any folders left in it would be searched by later
            ' tests.
            LoadSharedDlls.ExtraFolders.Remove(first)
            LoadSharedDlls.ExtraFolders.Remove(second)
        End Try
    End Sub

End Class
