' Exercises the plug-in start-up, the saving and loading of a job, the AutoCAD install lookup and
' the creation of the app folder, all through clsRun2Core. Test assemblies come from
' EmittedAssembly. The plug-in test adds its own folder to the shared LoadSharedDlls.ExtraFolders
' and takes it out again. The registry test deletes only the release keys it created.
Imports FENROTOR_Batch_Publish_0
Imports Microsoft.Win32
Imports ResourceStrings

Public Class BrimeBexTests

    Private Shared Function SaveAssembly(folder As String) As String
        Return EmittedAssembly.Save("Probe" & Guid.NewGuid().ToString("N"), folder)
    End Function

    <Fact>
    Public Sub LoadingThePlugInHooksTheResolverOnTheAppFolder()
        Dim extra = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim plugIn As Autodesk.AutoCAD.Runtime.IExtensionApplication = New StartUp_Class_0()
        ' After Initialize the hooked resolver must find assemblies saved in the per-user app
        ' folder.
        plugIn.Initialize()
        LoadSharedDlls.ExtraFolders.Add(extra)
        Dim inAppFolder = SaveAssembly(clsRun2Core.GetAppFolderPath())
        Assert.NotNull(Assembly.Load(inAppFolder))
        Assert.NotNull(Assembly.Load(SaveAssembly(extra)))
        plugIn.Terminate()
        LoadSharedDlls.ExtraFolders.Remove(extra)
        ' Terminate stops the search of the app folder, and the extra folder is gone too, so an
        ' assembly saved there now cannot be found.
        Dim afterTerminate = SaveAssembly(clsRun2Core.GetAppFolderPath())
        Assert.Throws(Of FileNotFoundException)(Function() Assembly.Load(afterTerminate))
        ' The per-user app folder outlives the test, so the files saved there are deleted.
        For Each name In {inAppFolder, afterTerminate}
            File.Delete(Path.Combine(clsRun2Core.GetAppFolderPath(), New AssemblyName(name).Name & StringTable.GetString46()))
        Next
    End Sub

    <Fact>
    Public Sub JobRoundTripsThroughFileAndText()
        Dim job As New clsRun2Core With {.drawingpath = "a.dwg", .PDFSHX = True, .sheets = New List(Of plotSheet)}
        For Each id In {1, 2}
            Dim sheet As New plotSheet With {.ID = id, .layoutname = "Layout" & id}
            sheet.logs.Add("plotted " & id)
            job.sheets.Add(sheet)
        Next
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "job.json")
        job.Save2File(file)
        Dim text = clsRun2Core.JasonSerialize_ToString(job, Nothing)
        Dim loaded As clsRun2Core = clsRun2Core.FromFile(file)
        Assert.Equal("plotted 2", loaded.sheets(1).logs(0))
        Assert.Equal(text, clsRun2Core.JasonSerialize_ToString(loaded, Nothing))
        ' Deserializing the text and serializing it again must give back the same string.
        Assert.Equal(text, clsRun2Core.JasonSerialize_ToString(clsRun2Core.JsonSerialize_New(GetType(clsRun2Core), FromString:=text), Nothing))
        ' Corrupt JSON makes FromFile throw an exception whose message starts with the asserted
        ' prefix.
        IO.File.WriteAllText(file, "{ broken")
        Assert.StartsWith("Can't deserialize from file", Assert.ThrowsAny(Of Exception)(Function() clsRun2Core.FromFile(file)).Message)
    End Sub

    <Fact>
    Public Sub AccoreconsoleComesFromTheNewestReleaseWithALocation()
        Dim root = Registry.LocalMachine.CreateSubKey("SOFTWARE\Autodesk\AutoCAD")
        ' ACAD-1 has no AcadLocation, so the lookup must pass over it. Plain string order would
        ' rank "R9" above "R24.0", so expecting "/new" shows that releases are compared as
        ' versions.
        root.CreateSubKey("R24.0\ACAD-1")
        root.CreateSubKey("R24.0\ACAD-2").SetValue("AcadLocation", "/new")
        root.CreateSubKey("R9\ACAD-1").SetValue("AcadLocation", "/ancient")
        Try
            Assert.Equal(Path.Combine("/new", "accoreconsole.exe"), clsRun2Core.accoreconsoleFilePath())
        Finally
            For Each release In {"R24.0", "R9"}
                root.DeleteSubKeyTree(release)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub AppFolderIsMadeInTheUserFolder()
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FENROTOR Apps", "FENROTOR Batch Publish")
        ' Only an empty folder is taken away, so that no user's files are lost.
        If Directory.Exists(folder) AndAlso Not Directory.EnumerateFileSystemEntries(folder).Any() Then Directory.Delete(folder)
        ' GetAppFolderPath must create the folder when it is missing and return its path.
        Assert.Equal(folder, clsRun2Core.GetAppFolderPath())
        Assert.True(Directory.Exists(folder))
    End Sub

End Class
