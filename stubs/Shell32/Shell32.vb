' Stand-in for the Windows shell's FindExecutable (shell32.dll, declared in the program's module),
' which gives the program that opens a document. Here the answer comes from this system's file
' associations: xdg-mime gives the file's type and the .desktop file that opens it, whose Exec
' line names the program. Where there is none, the answer is "".
Imports System.IO

Module Shell32

    ''' <summary>
    ''' Puts in lpResult the full path of the program associated with lpFile ("" when there is
    ''' none); returns 42 when one is found, 31 (no association) or 2 (file not found) otherwise.
    ''' </summary>
    Public Function FindExecutable(ByVal lpFile As String, ByVal lpDirectory As String, ByRef lpResult As String) As Integer
        lpResult = ""
        Dim NomeFile As String = Replace(lpFile, "\", "/")
        If Not File.Exists(NomeFile) Then Return 2
        Dim Desktop As String = XdgMime("default " & XdgMime("filetype """ & NomeFile & """"))
        If Desktop = "" Then Return 31
        Dim Cartelle As New List(Of String)
        Cartelle.Add(If(Environment.GetEnvironmentVariable("XDG_DATA_HOME"), Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".local/share")))
        Cartelle.AddRange(If(Environment.GetEnvironmentVariable("XDG_DATA_DIRS"), "/usr/local/share:/usr/share").Split(":"c))
        For Each Cartella As String In Cartelle
            Dim Voce As String = Path.Combine(Cartella, "applications", Desktop)
            If File.Exists(Voce) Then
                For Each Riga As String In File.ReadAllLines(Voce)
                    If Riga.StartsWith("Exec=") Then
                        Dim Programma As String = Riga.Substring(5).Trim().Split(" "c)(0).Trim(""""c)
                        If Not Programma.Contains("/") Then
                            For Each Dir As String In Environment.GetEnvironmentVariable("PATH").Split(":"c)
                                If File.Exists(Path.Combine(Dir, Programma)) Then Programma = Path.Combine(Dir, Programma) : Exit For
                            Next
                        End If
                        lpResult = Programma
                        Return 42
                    End If
                Next
            End If
        Next
        Return 31
    End Function

    ' The answer of "xdg-mime query <domanda>", "" when it fails.
    Private Function XdgMime(ByVal Domanda As String) As String
        Try
            Dim Comando As New ProcessStartInfo("xdg-mime", "query " & Domanda) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using Processo As Process = Process.Start(Comando)
                Dim Risposta As String = Processo.StandardOutput.ReadToEnd().Trim()
                Processo.WaitForExit()
                Return Risposta
            End Using
        Catch
            Return ""
        End Try
    End Function

End Module
