Imports System.IO
Imports System.Reflection
Imports ResourceStrings

Namespace AssemblyResolution

    Module AssemblyLoader

        Private _targetAssembly As Assembly
        Private _resolverHooked As Boolean

        ''' <summary>
        ''' Attaches ResolveAssembly to the AssemblyResolve event of the given AppDomain. If no
        ''' domain is given it uses the current domain. The runtime raises that event only after its
        ''' own probing fails, so the handler sees only names it could not find.
        ''' </summary>
        Public Sub RegisterResolver(Optional domain As AppDomain = Nothing, Optional sourceAssembly As Assembly = Nothing)
            If domain Is Nothing Then
                domain = AppDomain.CurrentDomain
            End If
            If sourceAssembly Is Nothing Then
                sourceAssembly = Assembly.GetExecutingAssembly()
            End If
            _targetAssembly = sourceAssembly
            ' The flag is module-wide, so the handler is attached at most once. A later call that
            ' names a different AppDomain attaches nothing to that domain.
            If Not _resolverHooked Then
                _resolverHooked = True
                AddHandler domain.AssemblyResolve, AddressOf ResolveAssembly
            End If
        End Sub

        Private Function GetProgramFilesFolder() As String
            Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            ' When the path matches the Like pattern in entry 41, the method cuts off as many
            ' trailing characters as entry 42 holds. The two entries must agree for the cut to
            ' land in the right place.
            If folder Like StringTable.GetString41() Then
                folder = folder.Substring(0, folder.Length - StringTable.GetString42().Length)
            End If
            Return folder
        End Function

        Private Function ResolveAssembly(sender As Object, args As ResolveEventArgs) As Assembly
            Dim result As Assembly
            ' The simple name is the text of args.Name before the first occurrence of entry 43, or
            ' all of it when entry 43 does not occur. Nothing after it plays any part in the search.
            Dim separatorIndex As Integer = args.Name.IndexOf(StringTable.GetString43())
            Dim assemblyName As String = If(separatorIndex < 0, args.Name, args.Name.Substring(0, separatorIndex))
            ' Names ending in entry 44 or entry 45 are declined at once with Nothing, so no disk
            ' search is made for them.
            If assemblyName.EndsWith(StringTable.GetString44()) Then
                result = Nothing
            ElseIf assemblyName.EndsWith(StringTable.GetString45()) Then
                result = Nothing
            Else
                ' The folder always comes from the assembly that holds this module, whatever
                ' assembly was passed to RegisterResolver.
                Dim assemblyFolder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                Dim commonDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                Dim appDataFolder As String
                Dim programFilesFolder As String = GetProgramFilesFolder()
                appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                ' Each later fallback runs only while the current candidate does not exist, so the
                ' first place that holds the file wins.
                Dim candidate As String = Path.Combine(assemblyFolder, assemblyName & StringTable.GetString46())
                If Not File.Exists(candidate) Then
                    Dim searchListFile As String = Path.Combine(assemblyFolder, StringTable.GetString47())
                    If File.Exists(searchListFile) Then
                        Try
                            Using reader As New StreamReader(New FileStream(searchListFile, FileMode.Open, FileAccess.Read))
                                Do Until reader.EndOfStream
                                    Dim line As String = reader.ReadLine().Trim()
                                    ' Each line is lowercased before entries 48 to 50 are
                                    ' replaced. A placeholder is therefore found only if its table
                                    ' text is itself lowercase.
                                    line = line.ToLower()
                                    line = line.Replace(StringTable.GetString48(), commonDataFolder)
                                    line = line.Replace(StringTable.GetString49(), programFilesFolder)
                                    line = line.Replace(StringTable.GetString50(), appDataFolder)
                                    ' Errors from one bad line are swallowed, so the remaining
                                    ' lines are still tried. The outer Try likewise drops errors
                                    ' from opening or reading the file.
                                    Try
                                        If Directory.Exists(line) Then
                                            candidate = Path.Combine(line, assemblyName & StringTable.GetString46())
                                            If File.Exists(candidate) Then
                                                ' If no listed folder holds the file, candidate
                                                ' keeps the last path tried. That path fails the
                                                ' check below, so the next fallback runs.
                                                Exit Do
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Loop
                            End Using
                        Catch ex As Exception
                        End Try
                    End If
                End If
                If Not File.Exists(candidate) Then
                    candidate = Path.Combine(commonDataFolder, StringTable.GetString51(), StringTable.GetString52(), assemblyName & StringTable.GetString46())
                End If
                If Not File.Exists(candidate) Then
                    candidate = Path.Combine(GetProgramFilesFolder(), StringTable.GetString51(), StringTable.GetString52(), assemblyName & StringTable.GetString46())
                End If
                If Not File.Exists(candidate) Then
                    ' Path.GetDirectoryName of the plug-in folder gives its parent, so this step
                    ' looks in a sibling folder named by entry 52.
                    candidate = Path.Combine(Path.GetDirectoryName(assemblyFolder), StringTable.GetString52(), assemblyName & StringTable.GetString46())
                End If
                If Not File.Exists(candidate) Then
                    candidate = Path.Combine(assemblyFolder, StringTable.GetString52(), assemblyName & StringTable.GetString46())
                End If
                If Not File.Exists(candidate) Then
                    ' Extra folders are tried in enumeration order. A miss leaves the last path
                    ' tried in candidate, so the check below returns Nothing.
                    For Each extraFolder As String In FENROTOR_Batch_Publish_0.LoadSharedDlls.ExtraFolders
                        candidate = Path.Combine(extraFolder, assemblyName & StringTable.GetString46())
                        If File.Exists(candidate) Then
                            Exit For
                        End If
                    Next
                End If
                If File.Exists(candidate) Then
                    result = Assembly.LoadFrom(candidate)
                Else
                    ' Returning Nothing tells the runtime that this handler did not resolve the
                    ' name. The load then fails as usual unless another handler supplies the
                    ' assembly.
                    result = Nothing
                End If
            End If
            Return result
        End Function

    End Module

End Namespace
