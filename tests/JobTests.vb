' One test for each job of the game, through Form1's own code.
Public Class JobTests
    Inherits GameTest

    <Fact>
    Public Sub StartShowsTheLogoThenTheTitle()
        Using game As New Form1, watch As New Windows.Forms.Timer With {.Interval = 20}
            ' Load runs the frame loop; once the title is up, a focus loss ends the loop.
            Dim clock = Stopwatch.StartNew()
            AddHandler watch.Tick, Sub()
                                       ' The watcher fires once Count passes 1024, when the title
                                       ' is up, or after 20 seconds, so a stalled start still ends
                                       ' the loop and the asserts below then fail.
                                       If Field(game, "Count") <= 1024 And clock.ElapsedMilliseconds < 20000 Then Exit Sub
                                       watch.Stop()
                                       Run(game, "Form1_Deactivate", game, EventArgs.Empty)
                                   End Sub
            watch.Start()
            ' Show returns only after Load, and so the frame loop, has ended, which is why the
            ' surfaces can be checked right after it.
            game.Show()
            For Each surface In {"PrimDD", "SecDD", "RecDD", "ChipDD", "BackDD", "TimebarDD", "MoziDD", "Mozi2DD", "BreakDD", "ResultDD"}
                Assert.NotNull(Field(game, surface))
            Next
            Dim sounds = CType(Field(game, "DS_Buffer"), DxVBLib.DirectSoundBuffer())
            For buffer = 0 To 5
                Assert.NotNull(sounds(buffer))
            Next
            Assert.True(Field(sounds(0), "playing"))
            Assert.Equal(4, Field(game, "playfg"))
            ' playfg 4 with Count at 1032 is the settled title state that the other job tests set
            ' directly.
            Assert.Equal(1032, Field(game, "Count"))
        End Using
    End Sub

    <Fact>
    Public Sub TitleMarksTheItemUnderTheMouse()
        ' The placeholder art is one colour, so the backdrop is darkened to tell the marks from it.
        Dim back = CType(Item("BackDD"), DxVBLib.DirectDrawSurface7)
        ' Fore colour 0 from OLE is black. With a pen 640 wide, a line down x = 320 covers x from
        ' 0 to 640 on every row up to 1440.
        back.SetForeColor(0)
        back.SetDrawWidth(640)
        back.DrawLine(320, 0, 320, 1440)
        SetField(f, "playfg", 4)
        SetField(f, "Count", 1032)
        Run(f, "Table_MouseMove", f, New MouseEventArgs(MouseButtons.None, 0, 300, 250, 0))
        f.blt()
        ' The composed frame is read straight from the stub surface's private bitmap.
        Dim frame = CType(Field(Item("SecDD"), "image"), Drawing.Bitmap)
        ' (232,258) lies inside the mark drawn for the hovered item at (300,250), so it is not
        ' black. (216,322) is outside the mark and stays black.
        Assert.NotEqual(Drawing.Color.Black.ToArgb(), frame.GetPixel(232, 258).ToArgb())
        Assert.Equal(Drawing.Color.Black.ToArgb(), frame.GetPixel(216, 322).ToArgb())
    End Sub

    <Fact>
    Public Sub StartLeadsThroughTheBannersIntoPlay()
        SetField(f, "playfg", 4)
        SetField(f, "Count", 1032)
        ' A click at (300,250) on the title starts a game: playfg becomes 1, and frames then run
        ' until it reaches 0.
        Click(300, 250)
        Assert.Equal(1, Item("playfg"))
        FramesUntil(Function() Item("playfg") = 0)
        ' Buffer 5 looping with both timers enabled is the same play state that
        ' SpacePausesAndResumes checks.
        Assert.True(Playing(5) And Looping(5))
        Assert.True(TimerOf("ProTimer").Enabled And TimerOf("ProTimer2").Enabled)
    End Sub

    <Fact>
    Public Sub LeftAndRightClicksTurnTheGroupBothWays()
        Dim b = Board()
        SetBoard(f, b)
        ' (140,190) picks the 2×2 group at first indices 2 to 3 and second indices 3 to 4, and
        ' buffer 1 starts playing at once.
        Click(140, 190)
        Assert.True(Playing(1))
        ' ClickMouse stays nonzero while the turn is drawn, so frames run until it drops back to
        ' 0.
        FramesUntil(Function() Item("ClickMouse") = 0)
        Dim h = CType(Item("haiti"), Integer(,))
        ' A left click moves each value one step round the group: from (3,3) to (2,3), (2,3) to
        ' (2,4), (2,4) to (3,4) and (3,4) to (3,3).
        Assert.Equal({b(3, 3), b(2, 3), b(2, 4), b(3, 4)}, {h(2, 3), h(2, 4), h(3, 4), h(3, 3)})
        Click(140, 190, MouseButtons.Right)
        FramesUntil(Function() Item("ClickMouse") = 0)
        ' A right click on the same group undoes the turn, so the whole board matches the start
        ' again.
        Assert.Equal(b, Item("haiti"))
    End Sub

    <Fact>
    Public Sub RunOfThreeClearsScoresAndRefills()
        Dim b = Board()
        ' Three 7s at second index 7 form a run along the last line. Since the board otherwise
        ' holds no run, only these three cells can clear.
        b(0, 7) = 7 : b(1, 7) = 7 : b(2, 7) = 7
        SetBoard(f, b)
        Dim refills = CType(Item("FollBall"), Integer(,))
        ' FollBall at second index 7 gives each column its next ball. After the clear, these
        ' values enter at index 0 as 7, 8, 7.
        refills(0, 7) = 7 : refills(1, 7) = 8 : refills(2, 7) = 7
        SetField(f, "ClickMouse", 1)
        f.Check()
        Assert.Equal(1, Item("delfg"))
        FramesUntil(Function() Item("delfg") = 0)
        Dim h = CType(Item("haiti"), Integer(,))
        Assert.Equal({7, 8, 7}, {h(0, 0), h(1, 0), h(2, 0)})
        For i = 0 To 2
            For j = 1 To 7
                ' Every value above the cleared cell drops by one, from j - 1 to j.
                Assert.Equal(b(i, j - 1), h(i, j))
            Next
        Next
        Assert.Equal(10, Item("score"))
        ' The bar starts at 150 (one ProTimer tick leaves 149), so the clear adds 5. That amount
        ' may still be banked in T_up_Count, which is why the two are summed.
        Assert.Equal(155, Item("T_Count") + Item("T_up_Count"))
        ' The chain of one is kept in Max_rensa and d_rensa, while rensa is back to 0 once the
        ' clear has ended.
        Assert.Equal({1, 1, 0}, {Item("Max_rensa"), Item("d_rensa"), Item("rensa")})
    End Sub

    <Fact>
    Public Sub TimeBarDrainsFasterAndAFullBarRaisesTheLevel()
        Run(f, "ProTimer_Tick", Nothing, Nothing)
        Assert.Equal(149, Item("T_Count"))
        ' With Keika at 89, this ProTimer2 tick slows ProTimer to 400 ms.
        SetField(f, "Keika", 89)
        Run(f, "ProTimer2_Tick", Nothing, Nothing)
        Assert.Equal(400.0, TimerOf("ProTimer").Interval)
        ' With Keika at 359, the next tick makes each ProTimer tick drain 2, taking the bar from
        ' 149 to 147.
        SetField(f, "Keika", 359)
        Run(f, "ProTimer2_Tick", Nothing, Nothing)
        Run(f, "ProTimer_Tick", Nothing, Nothing)
        Assert.Equal(147, Item("T_Count"))
        ' A full bar of 400 raises Level from 1 to 2 on the next frame, restarts the bar at 3 and
        ' banks 150.
        SetField(f, "T_Count", 400)
        f.blt()
        Assert.Equal({2, 3, 150}, {Item("Level"), Item("T_Count"), Item("T_up_Count")})
    End Sub

    <Fact>
    Public Sub BombEarnedAt10000ClearsCellsWhenClicked()
        ' After Reset, 9990 plus the 10 points a three-cell clear at chain 1 earns reaches exactly
        ' 10000, the first bomb threshold.
        Run(f, "Reset")
        SetField(f, "score", 9990)
        SetField(f, "els_Count", 3)
        SetField(f, "rensa", 1)
        f.Up()
        Assert.Equal(1, Item("Bomb"))
        ' A click at (500,400) with a bomb in hand spends it: 8 cells are marked and deletion
        ' starts, delfg 1.
        Click(500, 400)
        Assert.Equal({0, 1, 8}, {Item("Bomb"), Item("delfg"), Item("els_Count")})
    End Sub

    <Fact>
    Public Sub SpacePausesAndResumes()
        ' playfg 2 is the paused state. The first Space resumes play, and the second pauses again,
        ' stopping buffer 5 and both timers.
        SetField(f, "playfg", 2)
        Key(Keys.Space)
        Assert.Equal(0, Item("playfg"))
        Assert.True(Playing(5) And Looping(5) And TimerOf("ProTimer").Enabled And TimerOf("ProTimer2").Enabled)
        Key(Keys.Space)
        Assert.Equal(2, Item("playfg"))
        Assert.False(Playing(5) Or TimerOf("ProTimer").Enabled Or TimerOf("ProTimer2").Enabled)
        ' A frame drawn while paused must run without error.
        f.blt()
    End Sub

    <Fact>
    Public Sub EmptyBarEndsTheGameAndRanksTheScore()
        ' Only row 0 holds a score, 1000, so 500 ranks into row 1. HS_check counts rows from 0,
        ' and 10 means unranked.
        CType(Item("hiscore"), String(,))(0, 0) = "1000"
        Sound(5).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
        SetField(f, "score", 500)
        SetField(f, "T_Count", 1)
        ' T_Count 1 lets this tick empty the bar, which ends the game with playfg 3.
        Run(f, "ProTimer_Tick", Nothing, Nothing)
        Assert.Equal({3, 1}, {Item("playfg"), Item("HS_check")})
        ' Frames run until count2 passes 3720. By then buffer 3 has replaced buffer 5 and
        ' ProTimer3, the timer the name-entry tests tick, is running.
        FramesUntil(Function() Item("count2") > 3720)
        Assert.True(Playing(3) And Not Playing(5) And TimerOf("ProTimer3").Enabled)
    End Sub

    <Fact>
    Public Sub EnterSavesTheNameAndUnrankedGamesReturnToTheTitle()
        SetField(f, "playfg", 3)
        ' count2 3728 is past the 3720 that the game-over test waits for, so the name entry takes
        ' keys.
        SetField(f, "count2", 3728)
        SetField(f, "score", 1234)
        SetField(f, "Level", 2)
        SetField(f, "Max_rensa", 3)
        Type("Ab" & ControlChars.Cr)
        ' The saved line is score, name, level and longest chain, separated by commas, in the row
        ' HS_check names, here row 0.
        Assert.Equal("1234,Ab,2,3", IO.File.ReadAllLines("hiscore.txt")(0))
        Assert.True(Item("playfg") = 4 And Playing(4) And Looping(4))
        ' A name erased, or saved, while the cursor blinks on leaves no cursor for the next Enter.
        SetField(f, "playfg", 3)
        Type("a")
        Run(f, "ProTimer3_Tick", Nothing, Nothing)
        Type(ControlChars.Back & ControlChars.Cr)
        ' The name field is empty because Back erased the a typed after the tick.
        Assert.Equal("1234,,2,3", IO.File.ReadAllLines("hiscore.txt")(0))
        SetField(f, "playfg", 3)
        Type("a")
        Run(f, "ProTimer3_Tick", Nothing, Nothing)
        Type(ControlChars.Cr)
        ' That Enter saved while the cursor was showing. The empty name in 0,,1,0 after Reset,
        ' with score 0, level 1 and chain 0, shows no cursor mark was left in the buffer.
        Run(f, "Reset")
        SetField(f, "playfg", 3)
        SetField(f, "count2", 3728)
        Type(ControlChars.Cr)
        Assert.Equal("0,,1,0", IO.File.ReadAllLines("hiscore.txt")(0))
        SetField(f, "playfg", 3)
        ' HS_check 10 means unranked, so the next frame goes straight back to the title.
        SetField(f, "HS_check", 10)
        f.blt()
        Assert.Equal(4, Item("playfg"))
    End Sub

    <Fact>
    Public Sub RankingShowsTheSavedTable()
        ' The second line is empty, so row 1 stays blank while row 2 holds Bob's entry.
        IO.File.WriteAllLines("hiscore.txt", {"900,Ann,3,2", "", "500,Bob,2,1"})
        Run(f, "LoadFile")
        Dim table = CType(Item("hiscore"), String(,))
        Assert.Equal({"900", "Ann", "3", "2", "", "500", "Bob"}, {table(0, 0), table(0, 1), table(0, 2), table(0, 3), table(1, 0), table(2, 0), table(2, 1)})
        SetField(f, "playfg", 4)
        SetField(f, "Count", 1032)
        ' On the title, (300,320) opens the ranking, playfg 5. There, (300,440) returns to the
        ' title with Count back at 1024, eight short of the settled 1032.
        Click(300, 320)
        Assert.Equal(5, Item("playfg"))
        f.blt()
        Click(300, 440)
        Assert.Equal({4, 1024}, {Item("playfg"), Item("Count")})
    End Sub

    <Fact>
    Public Sub EscapeEndsTheProgram()
        ' The test runs the built program under mono and drives it with xdotool, so it needs both
        ' tools and an X display.
        Dim start As New ProcessStartInfo("mono", "forDirectX.exe") With {.UseShellExecute = False, .RedirectStandardError = True}
        ' xdotool waits for a visible window named BBalls, moves the pointer into it, sleeps 3
        ' seconds and then sends Escape.
        Using game = Process.Start(start), keys = Process.Start("xdotool", "search --sync --onlyvisible --name BBalls mousemove --window %1 100 100 sleep 3 key Escape")
            ' Under an X server with no window manager the keys go to the window under the pointer.
            Dim ended = keys.WaitForExit(20000) AndAlso game.WaitForExit(20000)
            For Each p In {game, keys}
                If Not p.HasExited Then p.Kill()
            Next
            Assert.True(ended)
            ' Mono's own X input-method setup prints this line at start now and then, whatever follows.
            Assert.Equal("", game.StandardError.ReadToEnd().Replace("Could not set X locale modifiers" & vbLf, ""))
            ' Escape must close the program normally, with exit code 0 and nothing else on
            ' standard error.
            Assert.Equal(0, game.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub FocusLossSuspendsAndALaterReturnResumes()
        ' The old ChipDD is kept so the test can check that a resumed game holds a new surface
        ' object.
        Dim chips = Item("ChipDD")
        SetField(f, "playfg", 4)
        Sound(4).Play(DxVBLib.CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING)
        ' Losing focus sets dxfg to 1 and stops buffer 4.
        Run(f, "Form1_Deactivate", f, EventArgs.Empty)
        Assert.True(Item("dxfg") = 1 And Not Playing(4))
        ' Posted now, this runs in the frame loop of the first return that is let through.
        Dim resumed As Boolean
        f.BeginInvoke(Sub()
                          resumed = Item("bInit") And Playing(4)
                          ' The second focus loss is what ends the frame loop that the accepted
                          ' return starts, as in the first start test.
                          Run(f, "Form1_Deactivate", f, EventArgs.Empty)
                      End Sub)
        ' This return comes too soon after the focus loss, so it is refused: bInit stays false and
        ' the posted call does not run.
        Run(f, "Form1_Activated", f, EventArgs.Empty)
        Assert.False(resumed Or Item("bInit"))
        ' Moving actime 1000 back makes the last loss look long enough ago for the next return to
        ' be let through.
        SetField(f, "actime", Item("actime") - 1000)
        Run(f, "Form1_Activated", f, EventArgs.Empty)
        Assert.True(resumed)
        Assert.NotSame(chips, Item("ChipDD"))
    End Sub

    <Fact>
    Public Sub TestKeysActOnlyWithSoundstopIni()
        ' Without soundstop.ini in the working directory, Right has no effect.
        Key(Keys.Right)
        Assert.Equal(0, Item("Bomb"))
        IO.File.WriteAllText("soundstop.ini", "")
        Try
            Key(Keys.Right)
            Key(Keys.Up)
            ' With the file present, the Right and Up keys together give a bomb and set ProTimer
            ' to 50 ms.
            Assert.Equal(1, Item("Bomb"))
            Assert.Equal(50.0, TimerOf("ProTimer").Interval)
        Finally
            ' The file is deleted even when an assert fails, so later tests run with the keys off.
            IO.File.Delete("soundstop.ini")
        End Try
    End Sub

    <Fact>
    Public Sub ImeKeyTurnsTheImeOff()
        f.ImeMode = ImeMode.On
        ' Keys.ProcessKey is the code Windows reports for a key that an IME is handling.
        Key(Keys.ProcessKey)
        Assert.Equal(ImeMode.Off, f.ImeMode)
    End Sub
End Class
