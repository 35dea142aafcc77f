''' <summary>
''' Start-up work that StartUp_Class_0 hands on: Init lets the assembly resolver hooked just before
''' also search the per-user app folder, and Terminate takes that folder out again.
''' </summary>
Public Class StartUp_Class_1

    Private Shared appFolder As String

    Public Shared Sub Init()
        ' GetAppFolderPath gives Nothing when the folder cannot be made, and then nothing is added.
        appFolder = clsRun2Core.GetAppFolderPath()
        If appFolder IsNot Nothing Then FENROTOR_Batch_Publish_0.LoadSharedDlls.ExtraFolders.Add(appFolder)
    End Sub

    Public Shared Sub Terminate()
        FENROTOR_Batch_Publish_0.LoadSharedDlls.ExtraFolders.Remove(appFolder)
    End Sub

End Class
