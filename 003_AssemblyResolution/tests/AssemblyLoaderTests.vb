Imports System.Reflection.Emit
Imports AssemblyResolution
Imports FENROTOR_Batch_Publish_0
Imports ResourceStrings

Public Class AssemblyLoaderTests

    ''' <summary>Saves an empty assembly of that name in each folder, as the resolver names its file.</summary>
    Friend Shared Function SaveAssembly(name As String, ParamArray folders As String()) As String
        Dim fullName As String = Nothing
        For Each folder In folders
            Directory.CreateDirectory(folder)
            Dim builder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(name), AssemblyBuilderAccess.Save, folder)
            Dim fileName = name & StringTable.GetString46()
            builder.DefineDynamicModule(name, fileName)
            builder.Save(fileName)
            fullName = builder.FullName
        Next
        Return fullName
    End Function

    <Fact>
    Public Sub FirstListedExtraFolderWinsAndUnknownNamesFail()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim first = Path.Combine(root, "first"), second = Path.Combine(root, "second")
        Dim fullName = SaveAssembly("Probe" & Guid.NewGuid().ToString("N"), first, second)
        LoadSharedDlls.ExtraFolders.Add(first)
        LoadSharedDlls.ExtraFolders.Add(second)
        Try
            AssemblyLoader.RegisterResolver()
            Dim loaded = Assembly.Load(fullName)
            Assert.Equal(first, Path.GetDirectoryName(loaded.Location))
            Assert.Throws(Of FileNotFoundException)(Function() Assembly.Load(New AssemblyName("Missing" & Guid.NewGuid().ToString("N")) With {.Version = New Version(1, 0)}))
        Finally
            LoadSharedDlls.ExtraFolders.Remove(first)
            LoadSharedDlls.ExtraFolders.Remove(second)
        End Try
    End Sub

End Class
