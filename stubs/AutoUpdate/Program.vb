' Stand-in for the maker's updater program, which is not rebuilt: it only says what it is and
' downloads nothing.
Module Program

    Sub Main()
        Console.WriteLine("BRAVETIXAutoUpdate stand-in: the maker's updater is not rebuilt, nothing is downloaded.")
    End Sub

End Module
