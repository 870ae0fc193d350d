''' <summary>
''' Converts a PGN file of chess games into a new file beside it whose name ends in
''' "_converted.pgn", cleaning up each game's movetext. Main reads the input line by line,
''' collecting header lines into one buffer and movetext into another until a result token appears.
''' It then splits the movetext after each closing brace, strips plain comments and parenthesised
''' variations, and rewrites engine evaluation and clock annotations as short numbers. Each cleaned
''' game is appended to the output with its header, and progress is shown every 50 games; before any
''' of this, Main stops if the executable at a fixed path under the user profile is newer than the
''' running one.
''' </summary>
Module modMain

    Sub Main()
        ' est-ce que la version est à jour ?
        If My.Computer.FileSystem.GetFileInfo(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Documents\Visual Studio 2013\Projects\ChessbasePGN_converter\ChessbasePGN_converter\bin\Debug\ChessbasePGN_converter.exe").LastWriteTime > My.Computer.FileSystem.GetFileInfo(My.Application.Info.AssemblyName & ".exe").LastWriteTime Then
            ' The executable at the fixed path was written later than this one, so the user is
            ' told and the program ends without reading any input.
            MsgBox("Il existe une version plus récente de ce programme !", MsgBoxStyle.Information)
            End
        End If
        ' on lit le fichier pgn
        Dim file As String = Replace(Command(), Chr(34), "")
        ' Command() returns the whole argument text, so a path containing spaces works once its
        ' quotes are removed; if the file is missing, the usage line is printed and the program
        ' ends.
        If My.Computer.FileSystem.FileExists(file) = False Then
            Console.WriteLine("ChessbasePGN_converter.exe " & Chr(34) & "path_to_file.pgn" & Chr(34))
            End
        End If
        ' The input's length is the denominator of the progress percentage shown in the console
        ' title.
        Dim FileSize As Long = FileLen(file)
        Dim NomDuFichier As String = nomFichier(file)
        ' The file's extension is replaced, so the output never stands in the input's place.
        Dim FichierConverti As String = moduleExperience.gauche(file, Len(file) - Len(System.IO.Path.GetExtension(file))) & "_converted.pgn"
        ' An older output is deleted because each game is later appended to the file, not written
        ' over it.
        If My.Computer.FileSystem.FileExists(FichierConverti) Then
            My.Computer.FileSystem.DeleteFile(FichierConverti)
        End If
        Dim curSize As Long = 0
        Dim CurLine As String
        Dim CurrentGame As String = ""
        Dim Entete As String = ""
        Dim i As Integer
        Dim d As Integer
        Dim CurStr As String
        Dim CurEval As String
        Dim CurDepth As Integer
        Dim CurEvalFloat As Single
        Dim CurLines() As String
        Dim ReadFile As New System.IO.StreamReader(file)
        Dim bEstDansVar As Boolean
        Do
            Do
                CurLine = ReadFile.ReadLine()
                ' Two is added for the line break that ReadLine drops, so curSize estimates the
                ' read position for the progress display.
                curSize += Len(CurLine) + 2
                ' An "[Event " line starts a new game: the movetext buffer and variation flag are
                ' reset and the header begins with this line.
                If InStr(CurLine, "[Event ") > 0 Then
                    CurrentGame = ""
                    bEstDansVar = False
                    Entete = CurLine & vbNewLine
                Else
                    ' Header tags contain quotes, so only quote-free lines can be movetext; one
                    ' that doesn't start with "[" is movetext even if it holds moves alone.
                    If CurLine <> "" And InStr(CurLine, Chr(34)) = 0 And (moduleExperience.gauche(CurLine, 1) <> "[" Or InStr(CurLine, "{", CompareMethod.Text) > 0 Or InStr(CurLine, "}", CompareMethod.Text) > 0 Or InStr(CurLine, "%eval", CompareMethod.Text) > 0 Or InStr(CurLine, "%emt", CompareMethod.Text) > 0 Or CurLine = "1/2-1/2" Or CurLine = "1-0" Or CurLine = "0-1" Or bEstDansVar = True) Then
                        ' Once a line contains "%evp", lines count as movetext until one starts
                        ' with "1." or contains " 1.", so lines in between are kept even when they
                        ' begin with "[".
                        If bEstDansVar = True Or InStr(CurLine, "%evp", CompareMethod.Text) > 0 Then
                            If moduleExperience.gauche(CurLine, 2) = "1." Or moduleExperience.gauche(CurLine, 3) = "1. " Or InStr(CurLine, " 1.", CompareMethod.Text) > 0 Then
                                bEstDansVar = False
                            Else
                                bEstDansVar = True
                            End If
                        End If
                        CurrentGame = CurrentGame & CurLine & " "
                    Else
                        ' Other lines join the header only while no movetext has been collected
                        ' for the current game.
                        If CurrentGame = "" And Entete <> "" Then
                            Entete = Entete & CurLine & vbNewLine
                        End If
                    End If
                End If
            Loop Until ReadFile.EndOfStream Or InStr(CurrentGame, "1/2-1/2", CompareMethod.Text) > 0 Or InStr(CurrentGame, "1-0", CompareMethod.Text) > 0 Or InStr(CurrentGame, "0-1", CompareMethod.Text) > 0 Or InStr(CurrentGame, "*", CompareMethod.Text) > 0
            ' An empty buffer means no game remained before the end of the stream.
            If CurrentGame = "" Then Exit Do
            If InStr(CurrentGame, "} 1.", CompareMethod.Text) > 0 Then
                ' Text before the first move is dropped: "{intro} 1. e4" becomes "1. e4", because
                ' the cut starts two characters past the brace.
                CurrentGame = CurrentGame.Substring(CurrentGame.IndexOf("} 1.") + 2)
            ElseIf InStr(CurrentGame, "}  1.", CompareMethod.Text) > 0 Then
                CurrentGame = CurrentGame.Substring(CurrentGame.IndexOf("}  1.") + 3)
            End If
            ' split sur le texte
            CurrentGame = Replace(Trim(CurrentGame), "} ", "}" & vbNewLine)
            CurLines = Split(CurrentGame, vbNewLine)
            For d = 0 To UBound(CurLines)
                ' on supprime les commentaires
                While InStr(CurLines(d), "{") > 0 And InStr(CurLines(d), "}") > 0 And InStr(CurLines(d), "[") = 0 And InStr(CurLines(d), "]") = 0 And InStr(CurLines(d), "/") = 0
                    CurStr = CurLines(d).Substring(CurLines(d).IndexOf("{"))
                    CurStr = CurStr.Substring(0, CurStr.IndexOf("}") + 1)
                    CurLines(d) = Trim(Replace(CurLines(d), CurStr, ""))
                End While
                ' on supprime les variantes
                While InStr(CurLines(d), "(") > 0 And InStr(CurLines(d), ")") > 0 And CurLines(d).IndexOf("(") < CurLines(d).IndexOf(")")
                    ' The innermost variation goes first, so a nested one is cut out whole.
                    CurStr = CurLines(d).Substring(CurLines(d).LastIndexOf("(", CurLines(d).IndexOf(")")))
                    ' The cut ends at the first ")" after the chosen "(", which is that
                    ' variation's own closing parenthesis.
                    CurStr = CurStr.Substring(0, CurStr.IndexOf(")") + 1)
                    CurLines(d) = Trim(Replace(CurLines(d), CurStr, ""))
                End While
                ' Spaces just inside braces are removed so the clock test on "m}" and the brace
                ' search below see a uniform shape.
                While InStr(CurLines(d), "{ ") > 0 Or InStr(CurLines(d), " }") > 0
                    CurLines(d) = Replace(CurLines(d), "{ ", "{")
                    CurLines(d) = Replace(CurLines(d), " }", "}")
                End While
                If InStr(CurLines(d), "{") > 0 And InStr(CurLines(d), "}") > 0 Then
                    If InStr(CurLines(d), "[%eval ") > 0 And InStr(CurLines(d), "]") > 0 Then
                        CurStr = CurLines(d).Substring(CurLines(d).IndexOf("[%eval "))
                        CurStr = CurStr.Substring(0, CurStr.IndexOf("]") + 1)
                        CurEval = Replace(CurStr, "[%eval ", "")
                        CurEval = Replace(CurEval, "]", "")
                        ' The tag holds centipawns then depth: "[%eval 35,20]" gives depth 20 and
                        ' 0.35, which becomes "+0.35/20"; "-120,18" becomes "-1.20/18", and zero
                        ' gets no sign.
                        CurDepth = CInt(CurEval.Substring(CurEval.IndexOf(",") + 1))
                        CurEvalFloat = CInt(CurEval.Substring(0, CurEval.IndexOf(","))) / 100
                        If CurEvalFloat > 0 Then CurEval = "+" & Format(CurEvalFloat, "0.00") & "/" & Format(CurDepth, "0") Else CurEval = Format(CurEvalFloat, "0.00") & "/" & Format(CurDepth, "0")
                        ' Format follows the current culture, so a decimal comma is turned into a
                        ' period.
                        CurEval = Replace(CurEval, ",", ".")
                        CurLines(d) = Trim(Replace(CurLines(d), CurStr, CurEval))
                    End If
                    If InStr(CurLines(d), "[%emt") > 0 And InStr(CurLines(d), "]") > 0 Then
                        CurStr = CurLines(d).Substring(CurLines(d).IndexOf("[%emt "))
                        CurStr = CurStr.Substring(0, CurStr.IndexOf("]") + 1)
                        CurEval = Replace(CurStr, "[%emt ", "")
                        CurEval = Replace(CurEval, "]", "")
                        ' "[%emt 0:00:05]" is read as a time of day and turned into seconds since
                        ' midnight, giving "5".
                        CurEval = CStr(DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(CurEval)))
                        CurLines(d) = Trim(Replace(CurLines(d), CurStr, CurEval))
                    ElseIf InStr(CurLines(d), ":") > 0 And InStr(CurLines(d), "m}") > 0 Then
                        ' The last word of the segment, after its space or brace, is taken, so
                        ' "{1:05m}" gives "1:05m", which becomes "00:1:05" and then 65 seconds.
                        CurStr = Replace(CurLines(d).Substring(CurLines(d).LastIndexOfAny({" "c, "{"c}) + 1), "}", "")
                        ' Any other shape of segment only shows a message box, and the segment is
                        ' left as it is.
                        If InStr(CurStr, "m", CompareMethod.Text) > 0 Then
                            CurEval = "00:" & Replace(CurStr, "m", "")
                            CurEval = CStr(DateDiff(DateInterval.Second, CDate("00:00:00"), CDate(CurEval)))
                            CurLines(d) = Trim(Replace(CurLines(d), CurStr, CurEval))
                        Else
                            MsgBox("non géré")
                        End If
                    End If
                    ' A bracketed tag still present after the handled ones only raises a message
                    ' box; conversion goes on.
                    If InStr(CurLines(d), "[%") > 0 And InStr(CurLines(d), "]") > 0 Then
                        MsgBox("en travaux")
                    End If
                    ' The words "draw" and "accepted" are removed in any letter case from segments
                    ' that still hold braces.
                    CurLines(d) = Replace(CurLines(d), "draw", "", , , CompareMethod.Text)
                    CurLines(d) = Replace(CurLines(d), "accepted", "", , , CompareMethod.Text)
                End If
                ' The removals above can leave spaces inside braces again, so they are tightened
                ' once more.
                While InStr(CurLines(d), "{ ") > 0 Or InStr(CurLines(d), " }") > 0
                    CurLines(d) = Replace(CurLines(d), "{ ", "{")
                    CurLines(d) = Replace(CurLines(d), " }", "}")
                End While
                ' Collapsing doubled spaces repeats until none are left, since one pass turns four
                ' spaces into two.
                While InStr(CurLines(d), "  ") > 0
                    CurLines(d) = Replace(CurLines(d), "  ", " ")
                End While
                CurLines(d) = Trim(CurLines(d))
            Next
            ' on ajoute le coup à la chaîne d'arrivée
            If Entete <> "" And CurrentGame <> "" Then
                ' The header keeps its own line breaks and the segments are joined with single
                ' spaces; a blank line separates games in the output.
                My.Computer.FileSystem.WriteAllText(FichierConverti, Entete & String.Join(" ", CurLines) & vbNewLine & vbNewLine, True)
                Entete = "" : CurrentGame = ""
            End If
            ' The counter rises once for every pass of the outer loop, whether or not a game was
            ' written.
            i += 1
            If i Mod 50 = 0 Then
                Console.Clear()
                ' The title shows the computer name, the value from nomFichier and curSize as a
                ' share of the file length.
                Console.Title = My.Computer.Name & " : " & NomDuFichier & " @ " & Format(curSize / FileSize, "0.00%")
                Console.WriteLine("Converted games : " & Trim(Format(i, "### ### ##0")))

            End If
        Loop While ReadFile.EndOfStream = False
        ' After the stream ends, the final count is shown at 100% and the window waits for Enter.
        ReadFile.Close()
        Console.Clear()
        Console.Title = My.Computer.Name & " : " & NomDuFichier & " @ 100%"
        Console.WriteLine("Converted games : " & Trim(Format(i, "### ### ##0")))
        Console.WriteLine("Press Enter to close the window.")
        Console.ReadLine()
    End Sub

End Module
