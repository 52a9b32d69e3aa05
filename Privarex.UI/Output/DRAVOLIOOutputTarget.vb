Option Strict On
Option Explicit On

Namespace Output

    ''' <summary>
    ''' Where an Output artifact goes: kept in memory, written to one file, or written into a
    ''' directory under the artifact's default file name.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputTarget

        Private ReadOnly _kind As DRAVOLIOOutputTargetKind
        Private ReadOnly _filePath As String
        Private ReadOnly _directoryPath As String

        Private Sub New(kind As DRAVOLIOOutputTargetKind, filePath As String, directoryPath As String)
            _kind = kind
            _filePath = If(filePath, String.Empty).Trim()
            _directoryPath = If(directoryPath, String.Empty).Trim()
        End Sub

        Public ReadOnly Property Kind As DRAVOLIOOutputTargetKind
            Get
                Return _kind
            End Get
        End Property

        ''' <summary>The trimmed file path; empty for other kinds.</summary>
        Public ReadOnly Property FilePath As String
            Get
                Return _filePath
            End Get
        End Property

        ''' <summary>The trimmed directory path; empty for other kinds.</summary>
        Public ReadOnly Property DirectoryPath As String
            Get
                Return _directoryPath
            End Get
        End Property

        Public Shared Function Memory() As DRAVOLIOOutputTarget
            Return New DRAVOLIOOutputTarget(DRAVOLIOOutputTargetKind.Memory, String.Empty, String.Empty)
        End Function

        Public Shared Function File(path As String) As DRAVOLIOOutputTarget
            Return New DRAVOLIOOutputTarget(DRAVOLIOOutputTargetKind.File, path, String.Empty)
        End Function

        Public Shared Function Directory(path As String) As DRAVOLIOOutputTarget
            Return New DRAVOLIOOutputTarget(DRAVOLIOOutputTargetKind.Directory, String.Empty, path)
        End Function

    End Class

End Namespace
