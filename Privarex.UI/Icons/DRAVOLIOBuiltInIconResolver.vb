Option Strict On
Option Explicit On

Namespace Icons

    ''' <summary>
    ''' The last resolver of the chain: maps the object kind to a built-in vector icon, so every
    ''' request of a known kind gets an icon without the shell.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBuiltInIconResolver
        Implements IMASIconResolver

        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            If request Is Nothing Then Return DRAVOLIOIconResult.None()

            Select Case request.Kind
                Case DRAVOLIOIconObjectKind.File
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
                Case DRAVOLIOIconObjectKind.Drive
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Drive)
                Case DRAVOLIOIconObjectKind.Computer, DRAVOLIOIconObjectKind.ThisPc, DRAVOLIOIconObjectKind.Network, DRAVOLIOIconObjectKind.ControlPanel
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Computer)
                Case DRAVOLIOIconObjectKind.RecycleBin
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Delete)
                Case DRAVOLIOIconObjectKind.UserProfile
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Home)
                Case DRAVOLIOIconObjectKind.Unknown
                    Return DRAVOLIOIconResult.None()
                Case Else
                    ' Folder, Special, Desktop, Documents, Downloads, CloudDrive.
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)
            End Select
        End Function

    End Class

End Namespace
