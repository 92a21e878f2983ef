''' <summary>
''' Opens a file, folder or link with the system, in place of Process.Start on the
''' ProcessStartInfo a screen builds for the Windows shell.
''' </summary>
Public Module OuvertureSysteme
    ''' <summary>
    ''' On Windows, starts info as given. Elsewhere Mono's shell execute never reaches the desktop's
    ''' opener, so xdg-open receives the file, folder or link as its one argument: the verb "print"
    ''' opens the file, since printing is the viewer's work, and Explorer's /select opens the file's
    ''' folder. The argument is quoted as Mono splits a command line.
    ''' </summary>
    Public Sub Ouvrir(info As ProcessStartInfo)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(info)
            Return
        End If
        Dim cible = info.FileName
        If cible = "explorer.exe" Then cible = IO.Path.GetDirectoryName(info.Arguments.Substring("/select,".Length).Trim(""""c))
        Process.Start(New ProcessStartInfo("xdg-open", """" & cible.Replace("\", "\\").Replace("""", "\""") & """") With {.UseShellExecute = False})
    End Sub
End Module
