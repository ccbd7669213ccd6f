' A caller's use of BExThemes: dotnet run --project example -- NAME1 NAME2
Module Program
    ''' <summary>
    ''' Prints the theme names, the default theme and Authorized after the named step, so the
    ''' console shows how each call changed the state BExThemes keeps.
    ''' </summary>
    Sub Show(ByVal iStep As String)
        Console.WriteLine("{0}: themes [{1}], default '{2}', authorized {3}", iStep,
            String.Join(", ", BExThemes.Themes.Cast(Of String)), BExThemes.DefaultTheme, BExThemes.Authorized)
    End Sub

    Sub Main(ByVal iArgs As String())
        Dim folder As String = IO.Path.GetTempPath()
        ' The True grants the right to change themes, so GET_THEMES answers AUTHORIZED "X" and the
        ' SaveToBackend below may go through.
        CommunicationFactory.Connect("7.0", True)
        BExThemes.LoadFromBackend()
        Show("LoadFromBackend")
        ' Needs two command-line arguments; with fewer, iArgs(0) or iArgs(1) throws
        ' IndexOutOfRangeException.
        BExThemes.Add(iArgs(0))
        BExThemes.Add(iArgs(1))
        Show("Add " & iArgs(0) & " and " & iArgs(1))
        BExThemes.SaveToBackend()
        Show("SaveToBackend")
        Console.WriteLine("CheckName FREE: '{0}'", BExThemes.CheckName("FREE"))
        Console.WriteLine("CheckName {0}: '{1}'", iArgs(0), BExThemes.CheckName(iArgs(0)))
        Console.WriteLine("SaveToFile {0}: {1}", folder, BExThemes.SaveToFile(folder))
        ' A second Connect is a new logon, so LoadFromFile must refill the themes from the folder
        ' SaveToFile wrote.
        CommunicationFactory.Connect("7.0", True)
        Show("Connect again")
        Console.WriteLine("LoadFromFile: {0}", BExThemes.LoadFromFile(folder))
        Show("LoadFromFile")
    End Sub
End Module
