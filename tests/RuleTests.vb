' The rules that the jobs rest on, related cases grouped.
Public Class RuleTests
    Inherits GameTest

    <Fact>
    Public Sub CheckFindsRunsFromEveryWindowAndNoneFromTheCorner()
        ' Down from column 6, across row 6, a run of four, and the 2×2 corner.
        Dim cases = {({6, 0, 6, 1, 6, 2}, True), ({5, 6, 6, 6, 7, 6}, True), ({0, 0, 1, 0, 2, 0, 3, 0}, True), ({6, 6, 7, 6, 6, 7, 7, 7}, False)}
        For Each c In cases
            Using game = NewGame()
                Dim b = Board()
                ' Each case lists cells as pairs of indices set to 7, together with whether Check
                ' must mark them.
                For k = 0 To c.Item1.Length - 1 Step 2
                    b(c.Item1(k), c.Item1(k + 1)) = 7
                Next
                SetBoard(game, b)
                game.Check()
                Dim marks = CType(Field(game, "els"), Integer(,))
                For k = 0 To c.Item1.Length - 1 Step 2
                    Assert.Equal(If(c.Item2, 1, 0), marks(c.Item1(k), c.Item1(k + 1)))
                Next
                ' For the run of four, 8 numbers give 4 pairs, so els_Count is 4. The 2×2 corner
                ' at (6,6) to (7,7) has no three in a line, so nothing is marked and the count is
                ' 0.
                Assert.Equal(If(c.Item2, c.Item1.Length \ 2, 0), Field(game, "els_Count"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub NewBoardsHoldNoRun()
        For k = 1 To 20
            ' Each call deals a fresh board, and twenty deals in a row must leave Check with
            ' nothing to clear.
            Run(f, "Ball_Set")
            f.Check()
            Assert.Equal(0, Item("delfg"))
        Next
    End Sub

    <Fact>
    Public Sub UpScoresChainsAndRaisesTheBombThreshold()
        Run(f, "Reset")
        SetField(f, "els_Count", 3)
        SetField(f, "rensa", 2)
        SetField(f, "Level", 3)
        f.Up()
        ' Three cells at chain 2 and level 3 give 160 points and bank 14 for the bar, against 10
        ' and 5 at chain 1 and level 1 in the job test.
        Assert.Equal({160, 14}, {Item("score"), Item("T_up_Count")})
        ' Passing 10000 and 30000 at once earns one bomb; the next call earns the second.
        SetField(f, "score", 29990)
        f.Up()
        Assert.Equal(1, Item("Bomb"))
        f.Up()
        f.Up()
        Assert.Equal(2, Item("Bomb"))
    End Sub

    <Fact>
    Public Sub RankingKeepsTiesAboveOverwritesTheLastSlotAndSkipsZero()
        ' Scores 1000, 900, ... 100; each case is the player's score and the rank it gets.
        For Each c In {(500, 6), (150, 9), (50, 10), (0, 10)}
            Using game = NewGame()
                Dim table = CType(Field(game, "hiscore"), String(,))
                For row = 0 To 9
                    ' Row r gets 1000 - 100r, from 1000 in row 0 down to 100 in row 9.
                    table(row, 0) = CStr(1000 - row * 100)
                Next
                SetField(game, "score", c.Item1)
                SetField(game, "T_Count", 1)
                ' 500 ties row 5 and stays below it, so it ranks row 6 and 200 is pushed down into
                ' row 9. 150 ranks row 9, where nothing shifts, so row 9 keeps 100. 50 and 0 both
                ' give 10, unranked.
                Run(game, "ProTimer_Tick", Nothing, Nothing)
                Dim last = If(c.Item2 = 6, "200", "100")
                Assert.Equal(last, table(9, 0))
                ' A second tick of the same game ranks nothing again.
                Run(game, "ProTimer_Tick", Nothing, Nothing)
                Assert.Equal(c.Item2, Field(game, "HS_check"))
                Assert.Equal(last, table(9, 0))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub NameEntryLimitsTheWidthDropsCommasAndErases()
        SetField(f, "playfg", 3)
        SetField(f, "count2", 3728)
        ' The comma is dropped and Back erases b, leaving a.
        Type("a,b" & ControlChars.Back)
        Assert.Equal("a", Item("KeyBuf"))
        Type(New String("x"c, 20))
        ' Twenty x's stop at 14 characters.
        Assert.Equal(14, CStr(Item("KeyBuf")).Length)
        ' Under the Japanese code page the game was written for, kana take two bytes and count 2.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
        Try
            ' Fourteen Backs empty the name. Then a counts 1 and each kana counts 2, so six kana
            ' reach 13, and a seventh would make 15, which is over 14 and is dropped.
            Type(New String(ControlChars.Back, 14) & "a" & New String("あ"c, 7))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("a" & New String("あ"c, 6), Item("KeyBuf"))
    End Sub

    <Fact>
    Public Sub BankedBonusFillsTheBarAFrameAtATimeAndWaitsForTheClear()
        SetField(f, "T_Count", 100)
        SetField(f, "T_up_Count", 2)
        For frame = 1 To 3
            f.blt()
        Next
        ' The banked 2 moves into the bar one unit a frame, giving 100 + 2 = 102 with nothing left
        ' banked after three frames.
        Assert.Equal({102, 0}, {Item("T_Count"), Item("T_up_Count")})
        SetField(f, "T_Count", 400)
        SetField(f, "T_up_Count", 5)
        SetField(f, "delfg", 1)
        ' With delfg 1, the full bar does not raise the level, and the banked 5 empties without
        ' taking the bar past 400.
        f.blt()
        Assert.Equal({1, 400, 0}, {Item("Level"), Item("T_Count"), Item("T_up_Count")})
    End Sub
End Class
