#Region "--- Imports ---"
Imports System, System.IO
Imports Ionic.Zip
#End Region

Namespace Compression.Zip

''' <summary>
''' Declares shared enumerations for picking a zip compression level and an archive's open mode; it
''' holds no logic.
''' </summary>
Public Module ZipCommons

    Public Enum CompressionLevel
        Fastest
        NoCompression
        Optimal
    End Enum

    Public Enum ZipArchiveMode
        Read
        Create
        Update
    End Enum

End Module

End Namespace
