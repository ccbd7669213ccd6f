' BExThemes and the backend stand-in keep their state in Shared fields: no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class BExThemesTests
    ''' <summary>
    ''' The outer THEMES holds DEFAULTTHEME and an inner THEMES list; BLUE carries one style,
    ''' STYLENM 3 with BOLD "X", and RED has none, which AssertStored checks after each load.
    ''' </summary>
    Private Shared ReadOnly Stored As XElement =
        <THEMES><DEFAULTTHEME>BLUE</DEFAULTTHEME><THEMES>
            <RSR_SX_THEME><THEMENM>BLUE</THEMENM><STYLES><RSR_S_STYLE><STYLENM>3</STYLENM><BOLD>X</BOLD></RSR_S_STYLE></STYLES></RSR_SX_THEME>
            <RSR_SX_THEME><THEMENM>RED</THEMENM></RSR_SX_THEME>
        </THEMES></THEMES>

    ' Another client's SET_THEMES puts Stored into the backend; then a new logon loads it.
    Private Shared Sub LoadStored(ByVal iServerVersion As String, ByVal iMayChangeThemes As Boolean)
        ' SET_THEMES goes straight to RSR_NET_INTERFACE, not through BExThemes, so the backend
        ' holds Stored whatever the connection's right; SET_THEMES writes no reply, so the Nothing
        ' arguments are unused.
        Dim ls As New BExParameter
        ls.Add("APPLICATION", "THEMES")
        ls.Add("CMD", "SET_THEMES")
        ls.Add("THEMES", Stored.ToString())
        CommunicationFactory.RSR_XLS_RFC.RSR_NET_INTERFACE(ls.ToString, Nothing, Nothing, Nothing)
        ' The logon comes first because GET_THEMES reads MayChangeThemes from the current
        ' connection.
        CommunicationFactory.Connect(iServerVersion, iMayChangeThemes)
        BExThemes.LoadFromBackend()
    End Sub

    Private Shared Sub AssertStored()
        ' OrderBy makes the check independent of the order in which Themes lists the names.
        Assert.Equal({"BLUE", "RED"}, BExThemes.Themes.Cast(Of String).OrderBy(Function(n) n))
        ' Single throws unless exactly one style has STYLENM 3.
        Assert.Equal("X", BExThemes.Theme("BLUE").Serialize.Styles.Single(Function(s) s.STYLENM = 3).BOLD)
        Assert.Equal("BLUE", BExThemes.DefaultTheme)
    End Sub

    <Fact>
    Public Sub LoadFromBackendFillsThemesAndLooksThemUp()
        LoadStored("7.0", True)
        AssertStored()
        Assert.True(BExThemes.Authorized)
        Assert.Null(BExThemes.Theme("GREEN"))
    End Sub

    <Fact>
    Public Sub BelowServerVersion4NothingIsLoaded()
        ' Version 3.1 is below 4, so the test expects nothing loaded and no authorization, even
        ' with the right granted and Stored in the backend.
        LoadStored("3.1", True)
        Assert.Empty(BExThemes.Themes)
        Assert.False(BExThemes.Authorized)
    End Sub

    <Fact>
    Public Sub SaveToBackendIsLoadedByANewConnection()
        LoadStored("7.0", True)
        BExThemes.Add("GREEN")
        BExThemes.SaveToBackend()
        ' After a new logon, GREEN can only come from the document SaveToBackend sent, and BLUE's
        ' style shows that styles were sent too.
        CommunicationFactory.Connect("7.0", True)
        BExThemes.LoadFromBackend()
        Assert.Equal("GREEN", BExThemes.Theme("GREEN").Name)
        Assert.Equal("BLUE", BExThemes.DefaultTheme)
        Assert.Equal("X", BExThemes.Theme("BLUE").Serialize.Styles(0).BOLD)
    End Sub

    <Fact>
    Public Sub SaveToBackendAndDeleteNeedAuthorization()
        LoadStored("7.0", False)
        ' With MayChangeThemes False, both calls throw, and RED still being found shows the failed
        ' Delete removed nothing.
        Assert.Throws(Of BExThemes.NotAuthorized)(Sub() BExThemes.SaveToBackend())
        Assert.Throws(Of BExThemes.NotAuthorized)(Sub() BExThemes.Delete("RED"))
        Assert.NotNull(BExThemes.Theme("RED"))
    End Sub

    <Fact>
    Public Sub FileRoundTripKeepsThemesStylesAndDefaultButNotAuthorization()
        ' The trailing slash lets folder & "BExThemesOffline.xml" below name the file inside this
        ' folder.
        Dim folder As String = IO.Directory.CreateTempSubdirectory().FullName & "/"
        LoadStored("7.0", True)
        Assert.True(BExThemes.SaveToFile(folder))
        ' The logon between save and load means every value checked next can only come from the
        ' file.
        CommunicationFactory.Connect("7.0", True)
        Assert.True(BExThemes.LoadFromFile(folder))
        AssertStored()
        Assert.False(BExThemes.Authorized)
        ' A name XML can't hold fails the save after the file is opened; the file is closed.
        BExThemes.Add(ChrW(1))
        ' ChrW(1) is a character XML 1.0 cannot hold, so the save returns False instead of
        ' throwing.
        Assert.False(BExThemes.SaveToFile(folder))
        ' FileShare.None makes Open throw IOException while any handle is still open, so this line
        ' proves the failed save released the file.
        IO.File.Open(folder & "BExThemesOffline.xml", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Close()
    End Sub

    <Fact>
    Public Sub FileInAMissingFolderGivesFalse()
        ' The Guid names a folder that doesn't exist; both calls are expected to return False, not
        ' throw.
        Dim folder As String = IO.Path.GetTempPath() & Guid.NewGuid().ToString() & "/"
        LoadStored("7.0", True)
        Assert.False(BExThemes.SaveToFile(folder))
        CommunicationFactory.Connect("7.0", True)
        Assert.False(BExThemes.LoadFromFile(folder))
    End Sub

    <Fact>
    Public Sub AddFindsTheNewThemeAndThrowsOnAHeldName()
        LoadStored("7.0", False)
        BExThemes.Add("GREEN")
        Assert.Equal("GREEN", BExThemes.Theme("GREEN").Name)
        Assert.Throws(Of ArgumentException)(Sub() BExThemes.Add("BLUE"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheThemeAndClearsTheDefault()
        LoadStored("7.0", True)
        BExThemes.Delete("RED")
        Assert.Null(BExThemes.Theme("RED"))
        Assert.Equal("BLUE", BExThemes.DefaultTheme)
        ' Deleting RED left the default alone, while deleting BLUE, the default, leaves "" and not
        ' the Nothing that a new logon leaves.
        BExThemes.Delete("BLUE")
        Assert.Empty(BExThemes.Themes)
        Assert.Equal("", BExThemes.DefaultTheme)
    End Sub

    <Fact>
    Public Sub CheckNameGivesTheBackendsReply()
        LoadStored("7.0", False)
        ' CheckName passes the backend's reply through unchanged, with "" meaning free, and works
        ' without the right to change themes.
        Assert.Equal("", BExThemes.CheckName("GREEN"))
        Assert.Equal("The theme BLUE already exists", BExThemes.CheckName("BLUE"))
        Assert.Equal("The name is empty", BExThemes.CheckName(""))
    End Sub

    <Fact>
    Public Sub ANewConnectionForgetsAndTheNextLoadLoadsAgain()
        LoadStored("7.0", True)
        ' The test expects the new logon alone to clear the themes, leave the default as Nothing
        ' and drop the authorization.
        CommunicationFactory.Connect("7.0", False)
        Assert.Empty(BExThemes.Themes)
        Assert.Null(BExThemes.DefaultTheme)
        Assert.False(BExThemes.Authorized)
        BExThemes.LoadFromBackend()
        AssertStored()
    End Sub
End Class
