' Stand-in for outside code: Microsoft.VisualBasic's Shell, which throws PlatformNotSupportedException on this
' platform. Being in the project's namespace, this Shell is the one the entity's unqualified calls reach.
Public Module STUBSHELL

    ''' <summary>
    ''' Starts the command line strComando, a program followed by its arguments (the program in double quotes
    ''' when it holds blanks), without waiting for it; returns the process id. nStile, a window style, means
    ''' nothing where there are no windows.
    ''' </summary>
    Public Function Shell(ByVal strComando As String, ByVal nStile As AppWinStyle) As Integer
        Dim strProgramma As String
        Dim strArgomenti As String = ""
        Dim nFine As Integer
        strComando = strComando.Trim
        If strComando.StartsWith("""") Then
            nFine = strComando.IndexOf(""""c, 1)
            If nFine < 0 Then nFine = strComando.Length
            strProgramma = strComando.Substring(1, nFine - 1)
            If nFine < strComando.Length Then strArgomenti = strComando.Substring(nFine + 1).Trim
        Else
            nFine = strComando.IndexOf(" "c)
            If nFine < 0 Then nFine = strComando.Length
            strProgramma = strComando.Substring(0, nFine)
            strArgomenti = strComando.Substring(nFine).Trim
        End If
        ' A bare program name is looked for first next to the program, in the application's folder where the build
        ' copies the stand-ins: started as "dotnet host.dll", the running executable's folder is the dotnet program's
        If IO.Path.GetFileName(strProgramma) = strProgramma AndAlso IO.File.Exists(IO.Path.Combine(AppContext.BaseDirectory, strProgramma)) Then
            strProgramma = IO.Path.Combine(AppContext.BaseDirectory, strProgramma)
        End If
        Using oProc As Process = Process.Start(New ProcessStartInfo(strProgramma, strArgomenti) With {.UseShellExecute = False})
            Return oProc.Id
        End Using
    End Function

End Module
