Imports System.IO
Imports System.Windows.Forms
Imports Newtonsoft.Json


Public Class clsRun2Core

    ''' <summary>
    ''' Shared fields are not written by Save2File, because Json.NET skips static members, so these
    ''' names stay the same for every instance and never travel in the saved JSON.
    ''' </summary>
    Public Shared externalappname = "FENROTOR Batch Publish 0 EXE.Core.exe"
    Public Shared inputjsonfilepath = "input.json"
    Public Shared inputjson_all_filepath = "backgroundprocess.json"
    Public Shared outputjson_all_filepath = "results.json"
    Public PageSetupDrawing As String
    Public PageSetup As String
    Public AltPlotter As String
    Public AltPlotStyle As String
    Public AltPaperSize As String
    Public errMsg_PageSetup As String
    Public drawingpath As String
    Public lispfilepath As String
    ''' <summary>
    ''' Stays Nothing until something assigns it, and is then written as null, so code that reads a
    ''' loaded job must handle a missing list.
    ''' </summary>
    Public sheets As List(Of plotSheet)
    Public accoreconsole As String
    Public PDFSHX As Boolean
    Public PlotStamp As Boolean
    Public errMsg As String
    Public done As Boolean
    Public textwindows_logfilepath As String
    Public textwindows_logs As String

    ''' <summary>
    ''' Gives the per-user folder and creates it on first use, so callers can write into it straight
    ''' away.
    ''' </summary>
    Public Shared Function GetAppFolderPath() As String
        ' Use CommonApplicationData for machine-wide access or LocalApplicationData for per-user
        Dim folderPath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "FENROTOR Apps", "FENROTOR Batch Publish")

        Try
            If Not Directory.Exists(folderPath) Then
                Directory.CreateDirectory(folderPath)
            End If
            ' On failure the error is shown in a message box and Nothing is returned, so callers
            ' must check for Nothing before calling Path.Combine.
            Return folderPath
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Permission denied creating folder: " & folderPath & " — " & ex.Message)
        Catch ex As IO.IOException
            MessageBox.Show("IO error creating folder: " & folderPath & " — " & ex.Message)
        Catch ex As Exception
            MessageBox.Show("Unexpected error creating folder: " & folderPath & " — " & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Shared Function accoreconsoleFilePath() As String

        Dim HKLM As Microsoft.Win32.RegistryKey
        HKLM = Microsoft.Win32.Registry.LocalMachine
        ' Each R##* key below this one holds products, and a product key holds an AcadLocation
        ' value.
        HKLM = HKLM.OpenSubKey("SOFTWARE\Autodesk\AutoCAD")

        ' Keys are tried from the end of the returned list, so with R23.1 then R24.0 listed, R24.0
        ' is checked first. Like "R##*" needs R and two digits, so R9 is skipped.
        ' Each opened key is closed when its Using block is left, also by Return.
        Using HKLM
            For Each strSubKey As String In HKLM.GetSubKeyNames.Reverse
                If UCase(strSubKey) Like "R##*" Then
                    Using regkey As Microsoft.Win32.RegistryKey = HKLM.OpenSubKey(strSubKey)
                        For Each acadversion As String In regkey.GetSubKeyNames()
                            ' The first ACAD* product whose AcadLocation is set wins, even if a later key
                            ' also has one.
                            If UCase(acadversion).StartsWith("ACAD") Then
                                Dim AcadLocation As String
                                Using productKey As Microsoft.Win32.RegistryKey = regkey.OpenSubKey(acadversion)
                                    AcadLocation = productKey.GetValue("AcadLocation")
                                End Using
                                ' A missing value comes back as Nothing, which VB compares equal to "", so
                                ' products without a location are skipped.
                                If AcadLocation <> "" Then
                                    ' The file name is appended without checking that the file exists.
                                    AcadLocation = Path.Combine(AcadLocation, "accoreconsole.exe")
                                    Return AcadLocation
                                End If
                            End If
                        Next
                    End Using
                End If
            Next
        End Using
        Return Nothing
    End Function

    Public Shared Sub JasonSerialize_ToFile(ByVal _Object As Object, ByVal T As Type, ByVal datapath As String, Optional formatting As Formatting = Formatting.Indented)

        Dim streamWriter As StreamWriter
        Dim jsonSerializer As JsonSerializer

        ' With no type given, the object's runtime type is used.
        If T Is Nothing Then T = _Object.GetType

        Try
            ' Create the directory if it doesn't exist
            Dim directoryPath As String = System.IO.Path.GetDirectoryName(datapath)
            If Not System.IO.Directory.Exists(directoryPath) Then
                System.IO.Directory.CreateDirectory(directoryPath)
            End If
            ' False overwrites any existing file instead of appending.
            streamWriter = New StreamWriter(datapath, False)

            jsonSerializer = New JsonSerializer()

            Using streamWriter
                jsonSerializer.Formatting = formatting
                jsonSerializer.Serialize(streamWriter, _Object, T)
            End Using
        Catch ex As Exception
            ' Any failure, including creating the folder, is rethrown as a plain Exception that
            ' keeps only the message text.
            Throw New Exception("Can't serialize object to file: " & ex.Message)
        End Try

    End Sub

    Public Shared Function JasonSerialize_ToString(ByVal _Object As Object, ByVal T As Type, Optional formatting As Formatting = Formatting.Indented) As String
        Dim streamWriter As StringWriter
        Dim jsonSerializer As JsonSerializer

        If T Is Nothing Then T = _Object.GetType

        Try
            streamWriter = New StringWriter
            jsonSerializer = New JsonSerializer()
            jsonSerializer.Formatting = formatting

            Using streamWriter
                jsonSerializer.Serialize(streamWriter, _Object, T)
            End Using

            ' StringWriter keeps its text after Using closes it, so ToString still returns the
            ' JSON.
            Return streamWriter.ToString()

        Catch ex As Exception
            Throw New Exception("Can't serialize object to string: " & ex.Message)
        End Try

    End Function

    Public Shared Function JsonSerialize_New(ByVal T As Type, Optional ByVal datapath As String = Nothing, Optional ByVal FromString As String = Nothing) As Object

        Dim _returning As Object
        Dim serializer As New JsonSerializer

        ' datapath wins when both sources are given, and with neither the result is Nothing.
        If datapath IsNot Nothing Then
            ' The reader is opened before Try, so a missing or locked file throws its own
            ' exception rather than the wrapped one.
            Dim sr As New IO.StreamReader(datapath)
            Try
                Using sr
                    _returning = serializer.Deserialize(sr, T)
                End Using
                Return _returning
            Catch ex As Exception
                Throw New Exception("Can't deserialize from file: " & ex.Message)
            End Try
        ElseIf FromString IsNot Nothing Then
            Dim sr As New IO.StringReader(FromString)
            Try
                Using sr
                    _returning = serializer.Deserialize(sr, T)
                End Using
                Return _returning
            Catch ex As Exception
                Throw New Exception("Can't deserialize from text: " & ex.Message)
            End Try
        End If
        Return Nothing
    End Function

    Public Sub Save2File(filepath As String)
        ' Writes every public instance field, including sheets and its nested plotSheet entries,
        ' which FromFile reads back.
        JasonSerialize_ToFile(Me, GetType(clsRun2Core), filepath, Formatting.Indented)
    End Sub
    Public Shared Function FromFile(filepath As String) As Object
        ' The Object returned by JsonSerialize_New is converted here, so a file holding other JSON
        ' fails here or yields empty fields.
        Dim clsRun2 As clsRun2Core = JsonSerialize_New(GetType(clsRun2Core), filepath)
        Return clsRun2
    End Function

End Class

''' <summary>
''' One layout to publish, held in clsRun2Core.sheets and saved with it.
''' </summary>
Public Class plotSheet
    Public ID As Integer
    Public layoutname As String
    Public layoutnamehandle As String
    Public titleblockhandle As String
    Public outputfilename As String
    Public outputfolder As String
    Public subfolders As String
    Public pdfDestination As String
    Public outputresult As String
    ''' <summary>
    ''' Set to an empty list, so a new sheet can add log lines without a null check.
    ''' </summary>
    Public logs As New List(Of String)
    Public errMsg As String

End Class

Public Class StartUp_Class_0
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication
    ''' <summary>
    ''' Called by AutoCAD when the assembly loads. RegisterResolver runs before StartUp_Class_1.Init
    ''' in that order.
    ''' </summary>
    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize 'Called on netload
        AssemblyResolution.AssemblyLoader.RegisterResolver(Nothing, Nothing)
        Call StartUp_Class_1.Init()
    End Sub

    ' Here’s the rub: Terminate won’t be called if your application
    ' is abruptly unloaded (e.g., power outage, clicking X). So
    ' perhaps it would also be a good idea to prevent a) unbalanced
    ' transactions and b) disruptions in critical initialization/
    ' termination tasks.
    '
    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
        ' All shutdown work is handed to StartUp_Class_1, so this runs only on a normal unload.
        Call StartUp_Class_1.Terminate()
    End Sub
End Class
