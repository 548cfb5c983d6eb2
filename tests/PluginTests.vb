' Tests of the plug-in as the start runs it: each HostSession loads src's Plugin through the Decal
' stand-in's loading step and drives it only by host events and view controls, given as lines.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test, so New and Dispose bracket every test. Every test
''' shares one HKCU key with the plug-in, and parallel runs are turned off for the assembly, so no
''' other test can create or delete that key while a test runs.
''' </summary>
Public Class PluginTests
    Implements IDisposable

    ' A character with a trained bow, logged in with leading and fast missiles, in missile combat.
    Private Shared ReadOnly LoggedIn As String() = {"skill Bow Trained", "login 64 98304", "materialize", "combat 4", "region 0 0 800 600"}

    ''' <summary>
    ''' One writer per test collects what every HostSession of that test prints: the load line, chat
    ''' lines, "bad line" and "ate the mouse message". A second session in the same test writes into
    ''' the same writer.
    ''' </summary>
    Private ReadOnly mOutput As New IO.StringWriter

    ' Each test starts and ends without the settings key.
    Public Sub New()
        ' With False, DeleteSubKeyTree does nothing when the key is absent, so a clean start needs
        ' no check.
        Registry.CurrentUser.DeleteSubKeyTree(HostSession.SettingsKey, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(HostSession.SettingsKey, False)
    End Sub

    ''' <summary>
    ''' Execute catches any exception and prints "bad line", so a failing line does not fail the
    ''' test; only the asserts or the output can show it. Its return value is ignored, so a "quit"
    ''' line does not stop the lines after it. The session stays loaded until a test calls Unload.
    ''' </summary>
    Private Function Run(ParamArray lines As String()) As HostSession
        Dim session As New HostSession(mOutput)
        For Each line In lines
            session.Execute(line)
        Next
        Return session
    End Function

    Private Function Login(ParamArray lines As String()) As HostSession
        ' The LoggedIn lines run first, so the extra lines come after combat 4 and the first
        ' region.
        Return Run(LoggedIn.Concat(lines).ToArray())
    End Function

    ' A first load with the key present, as after the plug-in's installer.
    Private Function InstalledLogin(ParamArray lines As String()) As HostSession
        ' The key is created before HostSession is constructed, so it exists from the plug-in's
        ' load onward.
        Registry.CurrentUser.CreateSubKey(HostSession.SettingsKey).Close()
        Return Login(lines)
    End Function

    Private Shared Function Hud(session As HostSession) As Hud
        ' CreateHud appends to the list, so Last is the newest HUD, which is the replacement once
        ' a lost HUD has been recreated.
        Return session.Host.Render.Huds.Last()
    End Function

    ' The two labels; their outline copies come first and carry the same text.
    Private Shared Function Labels(session As HostSession) As String()
        Return Hud(session).Texts.Select(Function(written) written.Text).Distinct().ToArray()
    End Function

    Private Shared Function Chat(session As HostSession) As String()
        ' Colours are dropped here; only the text of each chat line is compared.
        Return session.Host.Actions.ChatLines.Select(Function(line) line.Text).ToArray()
    End Function

    <Fact>
    Public Sub LoginShowsTheInstallNoticeTheLabelsAndTheSettingsInTheView()
        Dim session = InstalledLogin()
        Assert.Contains(Chat(session), Function(line) line.Contains("detected a new install"))
        Assert.Equal({"Fast Missiles", "Leading Missiles"}, Labels(session))
        ' Control returns Object, so Text, Selected and Checked are reached by late binding, and a
        ' wrong control type fails only at run time.
        Assert.Equal("14", session.Control("txtFontSize").Text)
        Assert.Equal("80", session.Control("txtSpacing").Text)
        Assert.Equal(0, session.Control("cboFontColor").Selected)
        Assert.Equal(0, session.Control("cboFontName").Selected)
        Assert.True(session.Control("chkDoubleOutline").Checked)
        Assert.True(session.Control("chkAlwaysVisible").Checked)
    End Sub

    <Fact>
    Public Sub OnlyATrainedOrSpecializedBowOrCrossbowWakesThePlugin()
        Dim untrained = Run("skill Bow Untrained", "login 64 98304", "materialize", "combat 4", "region 0 0 800 600", "say /archery")
        Assert.Empty(untrained.Host.Render.Huds)
        Assert.Empty(Chat(untrained))
        Dim crossbow = Run("skill Crossbow Specialized", "login 64 98304", "materialize", "combat 4", "region 0 0 800 600")
        Assert.Equal({"Fast Missiles", "Leading Missiles"}, Labels(crossbow))
    End Sub

    <Fact>
    Public Sub MissileOptionTogglesFlipTheLabelsAndTellTheChatWhenTextOutIsOn()
        ' Without the install key, toggles add no chat lines. With it, the first four chat lines
        ' come from the login, so Skip(4) leaves the toggle lines: option 42 gives "Non Leading
        ' Missiles" and option 43 gives "Arcing Missiles".
        Assert.Empty(Chat(Login("option 42")))
        Dim session = InstalledLogin("option 42", "option 43")
        Assert.Equal({"Arcing Missiles", "Non Leading Missiles"}, Labels(session))
        Assert.Equal({"Non Leading Missiles", "Arcing Missiles"}, Chat(session).Skip(4))
    End Sub

    <Fact>
    Public Sub MultipleOptionsSetBothFlagsOnlyWhenFlagBit64IsSet()
        ' Flags 0 lacks bit 64, so the labels keep the login's state. With 64 set, optionFlags
        ' 32768 (0x8000) replaces the login's 98304 (0x18000), and only the "Fast" label changes
        ' to "Arcing".
        Dim session = Login("options 0 0", "region 0 0 800 600")
        Assert.Equal({"Fast Missiles", "Leading Missiles"}, Labels(session))
        session.Execute("options 64 32768")
        session.Execute("region 0 0 800 600")
        Assert.Equal({"Arcing Missiles", "Leading Missiles"}, Labels(session))
    End Sub

    <Fact>
    Public Sub TheChatCommandAnswersWithTheVersion()
        ' Only "/archery" and "@ArcheryMode" get an answer; "/other" and bare "archery" do not.
        Dim session = Run("say /archery", "say @ArcheryMode", "say /other", "say archery")
        Dim answer = "Archery Mode version " & GetType(ArcheryMode.Plugin).Assembly.GetName().Version.ToString()
        Assert.Equal({answer, answer}, Chat(session))
    End Sub

    <Fact>
    Public Sub TheHudSitsAtTheOffsetsAndShowsOnlyInMissileCombatUnlessAlwaysVisible()
        Dim session = Login("region 0 20 800 500")
        Assert.Equal(New Rectangle(100, 520, 260, 40), Hud(session).Region)
        ' The combat line only sets the mode, so each check is preceded by a region line to make
        ' the plug-in redraw.
        session.Execute("combat 1")
        session.Execute("region 0 20 800 500")
        Assert.False(Hud(session).Enabled)
        Assert.Empty(Hud(session).Texts)
        session.Execute("check chkAlwaysVisible 1")
        session.Execute("region 0 20 800 500")
        Assert.True(Hud(session).Enabled)
        Assert.Equal(2, Labels(session).Length)
    End Sub

    <Fact>
    Public Sub DraggingWithTheRightButtonMovesTheHudAndShutdownSavesWhereItWasDropped()
        ' 0x200, 0x204 and 0x205 are the Windows mouse-move, right-down and right-up messages.
        ' Dropping 50 left and 50 up moves the HUD from x 100, y 600 to x 50, y 550.
        Dim session = InstalledLogin("mouse 0x200 110 610", "mouse 0x204 110 610", "mouse 0x200 60 560", "mouse 0x205 60 560")
        Assert.Equal(New Rectangle(50, 550, 340, 40), Hud(session).Region)
        session.Unload()
        ' The key still exists here because Dispose has not run, so this second load reads the
        ' saved position.
        Assert.Equal(New Rectangle(50, 550, 340, 40), Hud(Login()).Region)
    End Sub

    <Fact>
    Public Sub ARightPressStartsADragOnlyOverTheHud()
        ' The press at (10, 10) lies outside the HUD at (100, 600, 260, 40), so no drag starts and
        ' nothing is eaten.
        Dim session = Login("mouse 0x200 10 10", "mouse 0x204 10 10", "mouse 0x200 60 560", "mouse 0x205 60 560")
        Assert.Equal(New Rectangle(100, 600, 260, 40), Hud(session).Region)
        Assert.DoesNotContain("ate the mouse message", mOutput.ToString())
    End Sub

    <Fact>
    Public Sub TheTimerRedrawsAHudThatShouldShowOrWasLost()
        ' Setting combat 4 raises no event, so the HUD can only turn back on through a timer tick
        ' during the 1300 ms of pumped messages.
        Dim session = Login("combat 1", "region 0 0 800 600", "combat 4", "wait 1300")
        Assert.True(Hud(session).Enabled)
        Assert.Equal(2, Labels(session).Length)
        session.Execute("lose")
        session.Execute("wait 1300")
        Assert.Equal(2, session.Host.Render.Huds.Count)
        Assert.Equal(2, Labels(session).Length)
    End Sub

    <Fact>
    Public Sub EachSettingInTheViewReachesTheHudText()
        ' Font size goes 20, up to 21, then down twice to 19; spacing goes 120, up to 121, then
        ' down twice to 119. With the double outline off, each label is written once, giving two
        ' texts.
        Dim session = Login("choose cboFontColor 1", "type txtFontSize 20", "click btnFontSizeUp", "click btnFontSizeDown",
                            "click btnFontSizeDown", "choose cboFontWeight 2", "choose cboFontName 1", "check chkDoubleOutline 0",
                            "type txtSpacing 120", "click btnSpacingUp", "click btnSpacingDown", "click btnSpacingDown")
        Assert.Equal(("Arial", 19, FontWeight.Bold, False), Hud(session).Font)
        Assert.Equal(2, Hud(session).Texts.Count)
        Assert.Equal(Color.FromArgb(255, 255, 255, 0), Hud(session).Texts(0).Color)
        Assert.Equal(2 + 119, Hud(session).Texts(1).Rectangle.X)
    End Sub

    <Fact>
    Public Sub ShutdownSavesTheSettingsAndTheNextLoadReadsThemBack()
        InstalledLogin("choose cboFontColor 2", "type txtFontSize 18", "choose cboFontWeight 2", "choose cboFontName 3",
                       "check chkDoubleOutline 0", "check chkAlwaysVisible 0", "type txtSpacing 150").Unload()
        ' This load has no install key, so it must read the saved settings, and no install notice
        ' appears.
        Dim session = Login("combat 1", "region 0 0 800 600")
        Assert.False(Hud(session).Enabled)
        session.Execute("combat 4")
        session.Execute("region 0 0 800 600")
        Assert.Equal(("Courier New", 18, FontWeight.Bold, False), Hud(session).Font)
        Assert.Equal(Color.FromArgb(255, 255, 0, 0), Hud(session).Texts(0).Color)
        Assert.Equal(2 + 150, Hud(session).Texts(1).Rectangle.X)
        Assert.Equal({2, 3}, {session.Control("cboFontColor").Selected, session.Control("cboFontName").Selected})
        Assert.False(session.Control("chkDoubleOutline").Checked)
        Assert.DoesNotContain(Chat(session), Function(line) line.Contains("detected a new install"))
    End Sub

    <Fact>
    Public Sub BoxesTakeOnlyNumbersAndResetValuesOutOfRange()
        ' Text that is not a number leaves the last value (20, 200) in effect. Sizes 25 and
        ' spacing 401 fall out of range and reset to 14 and 80.
        Dim session = Login("type txtFontSize 20", "type txtFontSize big", "type txtSpacing 200", "type txtSpacing wide")
        Assert.Equal(20, Hud(session).Font.Size)
        Assert.DoesNotContain("bad line", mOutput.ToString())
        Assert.Equal(2 + 200, Hud(session).Texts.Last().Rectangle.X)
        session.Execute("type txtFontSize 25")
        session.Execute("type txtSpacing 401")
        Assert.Equal(14, Hud(session).Font.Size)
        Assert.Equal("14", session.Control("txtFontSize").Text)
        Assert.Equal(2 + 80, Hud(session).Texts.Last().Rectangle.X)
    End Sub

    <Fact>
    Public Sub ACaughtErrorIsWrittenToErrorsTxtBesideTheAssembly()
        ' A session that never logged in is unloaded. The test expects the plug-in to record an
        ' error from Shutdown in Errors.txt.
        Run().Unload()
        Dim log = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ArcheryMode.Plugin).Assembly.Location), "Errors.txt")
        Assert.Contains("Shutdown", IO.File.ReadAllText(log))
    End Sub
End Class
