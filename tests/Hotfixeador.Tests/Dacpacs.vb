Imports System.IO
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Dac.Model

''' <summary>
''' Builds the small DACPACs the tests need, from T-SQL, with no server.
''' </summary>
Public Module Dacpacs

    Public Function Construir(ruta As String, ParamArray scripts As String()) As String
        ' The parent folder is created first, so callers can pass a path in a subfolder such as
        ' estandar.
        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        Using modelo As New TSqlModel(SqlServerVersion.Sql150, New TSqlModelOptions())
            For Each script As String In scripts
                modelo.AddObjects(script)
            Next
            ' The package takes its name from the file name, for example origen for origen.dacpac.
            DacPackageExtensions.BuildPackage(ruta, modelo, New PackageMetadata With {.Name = Path.GetFileNameWithoutExtension(ruta), .Version = "1.0.0.0"})
        End Using
        Return ruta
    End Function

    Public Function CarpetaTemporal() As String
        ' The "N" format gives 32 hex digits with no hyphens, and each call gets a new, empty
        ' folder, so no two tests share files.
        Dim ruta As String = Path.Combine(Path.GetTempPath(), "hfx_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

End Module
