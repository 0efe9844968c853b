' Stand-in for the game Wuppo (see Wuppo.vbproj): it only says what it is.
Module Game
    Sub Main()
        Console.WriteLine("Wuppo: заглушка игры для проверки русификатора")
    End Sub
End Module
