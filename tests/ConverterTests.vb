' Runs the built program as a user does, on files written into a temp folder.
Public Class ConverterTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder named by a GUID without hyphens, so tests never read
    ''' each other's files.
    ''' </summary>
    Private ReadOnly dossier As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dossier)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dossier, True)
    End Sub

    ' Starts the program under Mono on one path, answers its final "Press Enter" and gives
    ' back what it printed.
    Private Shared Function Lancer(ByVal chemin As String) As String
        Dim programme As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ChessbasePGN_converter.exe")
        ' Both paths are wrapped in double quotes (Chr(34)) so a temp path containing spaces stays
        ' a single argument.
        Dim info As New ProcessStartInfo("mono", Chr(34) & programme & Chr(34) & " " & Chr(34) & chemin & Chr(34))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        ' Lets Mono map Windows-style paths and letter case when the program opens files.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' The blank line answers the final prompt up front, so the program can exit and
            ' ReadToEnd returns instead of waiting.
            p.StandardInput.WriteLine()
            Dim sortie As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sortie
        End Using
    End Function

    <Fact>
    Public Sub ConvertsEachGameAndReplacesTheOldOutput()
        Dim fichier As String = Path.Combine(dossier, "c.pgn")
        File.WriteAllText(fichier, String.Join(vbCrLf, {
            "[Event ""One""]", "[White ""A""]", "[Result ""1-0""]", "",
            "{Intro text} 1. e4 {[%eval 35,21] [%emt 0:01:05]} e5 {[%eval -120,18]} 2. Nf3 {+0.12/20 1:05m} (2. f4 exf4) Nc6 {[%eval 0,20]} 3. Bb5 {a plain note} a6 (3... Nf6 {[%eval 10,5]}) {1:05m} 1-0",
            "",
            "[Event ""Two""]", "[Result ""1/2-1/2""]", "",
            "{[%evp 0,20,35,40,", "38,42,50,", "61]}",
            "1. d4 d5 {draw accepted} 1/2-1/2", "",
            "[Event ""Three""]", "", "1. e4 e5 2. Nf3 Nc6", "3. Bb5 a6 *", ""}))
        ' A stale output exists first, so the assertion shows the run replaces it rather than
        ' appending or skipping.
        File.WriteAllText(Path.Combine(dossier, "c_converted.pgn"), "old output" & vbCrLf)

        Dim sortie As String = Lancer(fichier)

        ' Comments become eval and time: "[%eval 35,21] [%emt 0:01:05]" gives "+0.35/21 65", since
        ' 35/100 = 0.35 at depth 21 and 1:05 is 65 seconds. Zero prints as "0.00" with no sign.
        ' Variations, plain notes and the multi-line %evp block vanish, and the trailing "" ends
        ' the file with a line break.
        Dim attendu As String = String.Join(vbCrLf, {
            "[Event ""One""]", "[White ""A""]", "[Result ""1-0""]", "",
            "1. e4 {+0.35/21 65} e5 {-1.20/18} 2. Nf3 {+0.12/20 65} Nc6 {0.00/20} 3. Bb5 a6 {65} 1-0", "",
            "[Event ""Two""]", "[Result ""1/2-1/2""]", "",
            "1. d4 d5 1/2-1/2", "",
            "[Event ""Three""]", "", "1. e4 e5 2. Nf3 Nc6 3. Bb5 a6 *", "", ""})
        Assert.Equal(attendu, File.ReadAllText(Path.Combine(dossier, "c_converted.pgn")))
        ' The third game's moves, split over two lines, are joined into one line.
        Assert.Contains("Converted games : 3", sortie)

        ' Another extension: the input stays and the output is still <name>_converted.pgn.
        File.Copy(fichier, Path.Combine(dossier, "d.txt"))
        Lancer(Path.Combine(dossier, "d.txt"))
        Assert.True(File.Exists(Path.Combine(dossier, "d.txt")))
        Assert.Equal(attendu, File.ReadAllText(Path.Combine(dossier, "d_converted.pgn")))
    End Sub

    <Fact>
    Public Sub MissingFilePrintsUsageAndWritesNothing()
        Dim sortie As String = Lancer(Path.Combine(dossier, "absent.pgn"))

        Assert.Contains("ChessbasePGN_converter.exe ""path_to_file.pgn""", sortie)
        ' The folder stays empty because a missing input produces no output file.
        Assert.Empty(Directory.GetFiles(dossier))
    End Sub

End Class
