Imports System.Reflection.Emit
Imports ResourceStrings

''' <summary>Assemblies that the runtime cannot find, made at test time for the resolver to look for.</summary>
Public Class EmittedAssembly

    ''' <summary>Saves an empty assembly of that name in each folder, as the resolver names its file.</summary>
    Friend Shared Function Save(name As String, ParamArray folders As String()) As String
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

End Class
