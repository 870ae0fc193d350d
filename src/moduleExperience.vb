Module moduleExperience

    ' Les "longueur" premiers caractères du texte, comme Left : un texte plus court, ou vide,
    ' est rendu tel quel.
    Function gauche(ByVal texte As String, ByVal longueur As Integer) As String
        Return Left(texte, longueur)
    End Function

    ' Le nom du fichier sans son dossier : "c.pgn" pour "/tmp/games/c.pgn".
    Function nomFichier(ByVal chemin As String) As String
        Return System.IO.Path.GetFileName(chemin)
    End Function

End Module
